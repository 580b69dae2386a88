' Entry point of the patch installer. A mutex named after the product allows only one running
' instance, and that instance asks the user for confirmation before opening the alert form that
' performs the database work. OutputLog appends error text to a log file and is shared with the
' alert form's error paths.
Imports System.Text
Imports System.IO
Imports Npgsql
Imports Microsoft.Win32
Imports System
Imports System.Threading

Public Class elrovex2010_batch
    Protected Shared Sub Main()
        'すでに起動していると、Mutex.WaitOneメソッドはfalseを返す
        Dim mutex As New Mutex(False, Application.ProductName)

        Dim result As Integer = 0

        ' WaitOne with a zero timeout returns at once, so a second instance logs a message and
        ' quits instead of waiting.
        Try
            'すでに起動していると、Mutex.WaitOneメソッドはfalseを返す
            If mutex.WaitOne(0, False) = True Then
                'インストーラを起動する
                branevex.main.RegistMain()
            Else
                'インストーラは二段起動できない
                Dim aMsg As String = "既にインストーラが実行されています。２重には実行できません。"
                OutputLog.OutputLogNoFile(aMsg)
            End If
        Finally
            'Mutexを開放する
            GC.KeepAlive(mutex)
            ' Finally always runs, so every path ends in Environment.Exit with result, which stays
            ' 0, as the exit code.
            mutex.Close()
            'インストーラを終了する
            Environment.Exit(result)
        End Try
    End Sub
End Class

Module main
    ''' <summary>
    '''メインルーチン
    ''' </summary>
    Public Function RegistMain() As Integer
        Dim frmAlert As New alert
        Dim iRet As System.Windows.Forms.DialogResult

        Dim aMsg As String
        aMsg = "このパッチをインストールすると、2014年1月～12月分の学会提出ファイル(2015年2月ごろ提出予定)が作成できるようになります。" & vbCrLf & vbCrLf

        aMsg = aMsg & "「OK」を押すとパッチのインストールを開始します。インストールは数十秒で完了します。" & vbCrLf
        aMsg = aMsg & "インストールを中止するには「キャンセル」を押してください。" & vbCrLf & vbCrLf
        aMsg = aMsg & "なお、このパッチはJSA PIMSがインストールされているコンピュータ上で実行してください。" & vbCrLf
        aMsg = aMsg & "(複数コンピュータのネットワークでご使用の場合は、サーバコンピュータ上で実行してください。)" & vbCrLf & vbCrLf

        iRet = MessageBox.Show(aMsg, "ELROVEX PIMS 2014年対応パッチ　インストール確認", MessageBoxButtons.OKCancel, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
        ' Cancel, or closing the box, skips the form entirely, and RegistMain still returns 0.
        If iRet = Windows.Forms.DialogResult.OK Then
            ' This label text shows only until the form's Load handler replaces it with its start
            ' message.
            frmAlert.labemsg.Text = "コンピュータの状態を確認しています。・・・"
            frmAlert.ShowDialog()
        End If

        Return (0)

    End Function

End Module
Public Class OutputLog

    '********************************************************************************
    '　機能：エラーログを出力
    '　引数：msg：メッセージ（文言）
    '********************************************************************************
    Public Shared Function OutputLogNoFile(ByVal msg As String) As Boolean
        Dim fileName As String
        Dim sw As StreamWriter
        ' The name is relative, so the log lands in the process's current working directory; the
        ' True argument below appends to an existing file.
        fileName = "elrovex2012_SystemError.log"
        'ファイルを開く
        sw = New StreamWriter(fileName, True, System.Text.Encoding.GetEncoding("UTF-8"))
        ' The timestamp from Now is followed directly by the message, one entry per line.
        sw.Write(Now.ToString() + msg + vbCrLf)

        'ファイルを閉じる
        sw.Close()
        Return (True)
    End Function

End Class
