' Runs a one-time data patch against a local PostgreSQL database from a Windows Forms status
' window. When the form loads, it starts a background thread (RunProgress). That thread disables
' closing, calls InsertData and then shows the returned message list on the UI thread. InsertData
' checks whether group '37' of mst_b_cd already holds the target row; if not, it inserts the row
' with the next code and sort number inside one transaction. Progress text reaches the label
' through LblProcessTextDelegate via Invoke, because the worker thread must not touch controls
' directly.
Imports System.Text
Imports System.Threading
Imports Npgsql

Public Class alert

    Public Sub New()
        MyBase.New()

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

    End Sub

    ''スレッドオブジェクトの変数を設定
    Private elrovexThread As Thread

    '' SetLblProcessTextメソッドのデリゲートを定義
    Public Delegate Sub SetLblProcessTextDelegate(ByVal Value As String)
    ''' <summary>
    ''' Bound once per instance to SetLblProcessText; callers pass Invoke a one-element Object array
    ''' that holds the new label text.
    ''' </summary>
    Public LblProcessTextDelegate As New SetLblProcessTextDelegate(AddressOf Me.SetLblProcessText)

    <STAThread()> Public Shared Sub Main()
        System.Windows.Forms.Application.Run(New alert)
    End Sub

    Private Sub SetLblProcessText(ByVal Value As String)
        Me.labemsg.Text = Value
        ' Update repaints the label at once, so each progress message is visible before the
        ' following Sleep holds the thread.
        Me.labemsg.Update()
    End Sub
    ''' ---------------------------------------------
    ''' <summary>
    ''' 終了押下時処理
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' コピー押下時イベント
    ''' </summary>
    Private Sub btnCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy.Click
        ' Passing True keeps the text on the clipboard after this process exits.
        Clipboard.SetDataObject(Me.TextBox1.Text, True)
    End Sub

    ''' <summary>
    ''' 起動時イベント
    ''' </summary>
    Private Sub alert_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            ' The worker starts before the first label update, so RunProgress may already be
            ' hiding controls while the UI thread shows the start message and sleeps.
            elrovexThread = New Thread(New ThreadStart(AddressOf RunProgress))
            elrovexThread.Start()
            ' Load runs on the UI thread, so this Invoke calls SetLblProcessText synchronously;
            ' the Sleep then blocks the window for two seconds.
            Me.Invoke(Me.LblProcessTextDelegate, New Object() {"処理を開始しました・・・"})
            System.Threading.Thread.Sleep(2000)
        Catch ex As Exception
            ' The list has the same shape InsertData returns: the label text first, then the error
            ' detail.
            Dim aMessages As New ArrayList
            aMessages.Add("エラーが発生しました。" & vbCrLf & "お手数をおかけいたしますが、ヘルプデスク" & vbCrLf & "https://www.helpdesk.example" & vbCrLf & "にお問合せください。" & vbCrLf & "お問合せの際は、以下のテキスト（コピー可能）を付記してください。")
            aMessages.Add(ex.Message)
            Call OutputLog.OutputLogNoFile(ex.Message)
            Me.labemsg.Text = aMessages(0)
            ' The list built above always has two entries, so the error detail and the copy button
            ' are always shown here.
            If aMessages.Count > 1 Then
                Me.TextBox1.Text = aMessages(1)
                Me.TextBox1.Visible = True
                Me.btnCopy.Visible = True
            End If

        End Try

    End Sub
    Private Sub RunProgress()

        ' Closing stays disabled while the install runs and is enabled again only after InsertData
        ' returns.
        Me.Invoke(New MethodInvoker(Sub()
            Me.btnClose.Enabled = False
            '各エリアを非表示に
            Me.TextBox1.Visible = False
            Me.btnCopy.Visible = False
        End Sub))

        ' InsertData runs on this worker thread, so its blocking database calls and Sleeps do not
        ' freeze the window. Element 0 becomes the label text and element 1, when present, goes to
        ' the copyable text box; later elements are not shown.
        Dim aMsg As ArrayList = Me.InsertData()
        Me.Invoke(New MethodInvoker(Sub()
            Me.labemsg.Text = aMsg(0)
            If aMsg.Count > 1 Then
                Me.TextBox1.Text = aMsg(1)
                Me.TextBox1.Visible = True
                Me.btnCopy.Visible = True
            End If
            Me.btnClose.Enabled = True
        End Sub))


        elrovexThread.Abort()
        elrovexThread.Join()
    End Sub

    Private Function InsertData() As ArrayList
        Dim aLogList As New ArrayList

        Dim aConn As NpgsqlConnection
        Dim oTran As NpgsqlTransaction
        Try

            'DB接続
            aConn = Me.GetNpgsqlConn()
            ' Open comes before BeginTransaction; any failure from here on goes to the Catch,
            ' which rolls back if a transaction exists, and Finally then closes the connection.
            aConn.Open()
            'トランザクションの開始 
            oTran = aConn.BeginTransaction()
            oTran.InitializeLifetimeService()
            'Commandオブジェクトの生成 
            Dim aComm As New NpgsqlCommand()
            aComm.Connection = aConn
            aComm.Transaction = oTran

            Me.Invoke(Me.LblProcessTextDelegate, New Object() {"データベース接続を開始しました・・・"})
            System.Threading.Thread.Sleep(2000)

            Dim strbuilder As New StringBuilder
            ' Existence check: a nonzero count for this fixed row in group '37' means the patch
            ' was applied before, and nothing is written.
            strbuilder.Append("select count(*) from mst_b_cd where mst_grp_cd='37' and mst_b_nm='2014'")
            aComm.CommandText = strbuilder.ToString()
            Dim reader As NpgsqlDataReader = aComm.ExecuteReader()

            If reader.Read Then
                ' In this branch only a message is added; the transaction is neither committed nor
                ' rolled back before Finally closes the connection.
                If reader.Item(0) > 0 Then
                    aLogList.Add("本パッチは、既にインストール済みです。" & vbCrLf & "このためインストールは行われませんでした。")
                Else
                    ' The first reader must be closed before the same command runs another query
                    ' on this connection.
                    reader.Close()
                    Me.Invoke(Me.LblProcessTextDelegate, New Object() {"環境が確認できました。インストールを実行中です・・・"})
                    System.Threading.Thread.Sleep(3000)

                    Dim strbuilder0 As New StringBuilder
                    ' mst_b_cd is cast to integer so the maximum is numeric rather than textual;
                    ' for example, codes '9' and '10' give 10, where a text max would give '9'.
                    strbuilder0.Append("select max(cast(mst_b_cd as integer)) , max(sort_no) from mst_b_cd where mst_grp_cd='37'")
                    aComm.CommandText = strbuilder0.ToString()
                    Dim reader0 As NpgsqlDataReader = aComm.ExecuteReader()

                    If reader0.Read Then
                        Dim max_cd As Integer = 1
                        Dim max_no As Integer = 10

                        ' The starting values 1 and 10 stay when group '37' has no rows yet.
                        If Not IsDBNull(reader0.Item(0)) Then max_cd = reader0.Item(0) + 1
                        If Not IsDBNull(reader0.Item(1)) Then max_no = reader0.Item(1) + 10
                        reader0.Close()


                        Dim strbuilder1 As New StringBuilder
                        strbuilder1.Append("insert into mst_b_cd (mst_grp_cd, mst_b_cd, mst_b_nm, sort_no, cre_tm,  upd_tm)")
                        strbuilder1.Append(" values ('37', :max_cd, '" & "2014" & "', :max_no, now(),  now() );")

                        aComm.CommandText = strbuilder1.ToString()
                        ' max_cd is sent as a string to match the code column that the earlier
                        ' query casts to integer, while max_no goes as an integer for sort_no.
                        aComm.Parameters.Add(New NpgsqlParameter("max_cd", CStr(max_cd)))
                        aComm.Parameters.Add(New NpgsqlParameter("max_no", max_no))

                        aComm.ExecuteNonQuery()

                        ' Commit runs only after the insert succeeds; an exception before it
                        ' reaches the Catch, which rolls the insert back.
                        oTran.Commit()
                        ' Success returns three strings: the label text, the detail shown in the
                        ' text box, and a third that RunProgress does not display.
                        aLogList.Add("インストールが正常に終了しました。" & vbCrLf & vbCrLf)
                        aLogList.Add("これにより2014年1月～12月分の学会提出ファイル（2015年2月ごろ提出予定）が作成できます。" & vbCrLf & vbCrLf)
                        aLogList.Add("画面でご確認いただくには、ELROVEX PIMSにログイン後、【学会提出】-【作成】メニューを選択していただくと、集計年に「2014年」が選択できるようになっています。")
                    End If
                End If
            End If

        Catch ex As Exception
            ' oTran is still Nothing when the failure happened while connecting or opening, so
            ' there is nothing to roll back.
            If Not oTran Is Nothing Then
                oTran.Rollback()
            End If
            aLogList.Add("エラーが発生しました。" & vbCrLf & "お手数をおかけいたしますが、ヘルプデスク" & vbCrLf & "https://www.helpdesk.example" & vbCrLf & "にお問合せください。" & vbCrLf & "お問合せの際は、以下のテキスト（コピー可能）を付記してください。")
            aLogList.Add(ex.Message)
            Call OutputLog.OutputLogNoFile(ex.Message)
        Finally
            If Not aConn Is Nothing Then
                ' With Pooling=true from GetNpgsqlConn, Close returns the connection to the Npgsql
                ' pool.
                aConn.Close()
            End If
        End Try

        Return aLogList
    End Function

    Private Function GetNpgsqlConn() As NpgsqlConnection
        Dim aConn As NpgsqlConnection

        Dim stbServer As String = "127.0.0.1"
        Dim stbPort As String = "5432"
        Dim stbDbname As String = "elrovex"
        Dim stbUid As String = "postgres"
        Dim stbPwd As String = "YOUR_DB_PASSWORD"
        Dim stbOption As String = "UTF8"
        Dim stbPool As String = "true"

        ' A Connection Lifetime of 0 sets no lifetime limit on pooled connections; the pool keeps
        ' between 1 and 100 connections.
        Dim iptConLifetime As String = "0"
        Dim iptMaxPool As String = "100"
        Dim iptMinPool As String = "1"

        Dim sContext As StringBuilder = New StringBuilder
        sContext.Append("Server=")
        sContext.Append(stbServer)
        sContext.Append(";Port=")
        sContext.Append(stbPort)
        sContext.Append(";User ID=")
        sContext.Append(stbUid)
        sContext.Append(";Password=")
        sContext.Append(stbPwd)
        sContext.Append(";Database=")
        sContext.Append(stbDbname)
        sContext.Append(";ENCODING=")
        sContext.Append(stbOption)
        sContext.Append(";Pooling=")
        sContext.Append(stbPool)
        sContext.Append(";Connection Lifetime=")
        sContext.Append(iptConLifetime)
        sContext.Append(";Maximum Pool Size=")
        sContext.Append(iptMaxPool)
        sContext.Append(";Minimum Pool Size=")
        sContext.Append(iptMinPool)
        sContext.Append(";")

        Try

            ' The constructor only takes the connection string; no server contact happens until
            ' Open in InsertData. Any exception is logged and then rethrown to the caller.
            aConn = New NpgsqlConnection(sContext.ToString())

        Catch ex As Exception
            Call OutputLog.OutputLogNoFile(ex.Message)
            Throw
        Finally

        End Try

        Return aConn
    End Function
End Class
