<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test runs the real install window against the local elrovex database, after setting the
''' rows of group '37' it needs.
''' </summary>
Public Class AlertTests

    ''' <summary>
    ''' Opens a fresh connection per call and binds the values in order to $1, $2 and so on. It
    ''' returns the first column of the first row, so count(*) comes back as a Long, hence the 3L
    ''' and 2L comparisons.
    ''' </summary>
    Private Shared Function Query(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using aConn As New NpgsqlConnection("Server=127.0.0.1;Port=5432;User ID=postgres;Password=YOUR_DB_PASSWORD;Database=elrovex")
            aConn.Open()
            Using aComm As New NpgsqlCommand(sql, aConn)
                For Each value As Object In values
                    aComm.Parameters.Add(New NpgsqlParameter With {.Value = value})
                Next
                Return aComm.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>Replaces group '37' with the given (code, name, sort_no) rows.</summary>
    Private Shared Sub SetGroup37(ByVal ParamArray rows()() As Object)
        ' Every test rewrites this same group, so the tests must not run in parallel.
        Query("delete from mst_b_cd where mst_grp_cd = $1", "37")
        For Each row As Object() In rows
            ' Relies on the table's column order: group, code, name, sort number, then two columns
            ' filled with now().
            Query("insert into mst_b_cd values ($1, $2, $3, $4, now(), now())", "37", row(0), row(1), row(2))
        Next
    End Sub

    ''' <summary>Shows the window and pumps its messages until the label reads as expected.</summary>
    Private Shared Function RunAlert(ByVal finalMessage As String) As alert
        Dim form As New alert
        form.Show()
        Dim timeOut As DateTime = DateTime.Now.AddSeconds(60)
        ' StartsWith is used because the success label ends with two line breaks. After 60 seconds
        ' the loop gives up and the caller's assertions report the failure.
        While Not form.Controls("labemsg").Text.StartsWith(finalMessage) AndAlso DateTime.Now < timeOut
            ' Lets the form process its queued messages while the test waits on the UI thread.
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return form
    End Function

    Private Const Installed As String = "インストールが正常に終了しました。"
    Private Const AlreadyInstalled As String = "本パッチは、既にインストール済みです。" & vbCrLf & "このためインストールは行われませんでした。"

    <Fact>
    Public Sub InstallAddsOneRowForTheYear2014()
        SetGroup37({"9", "2012", 90}, {"10", "2013", 100})
        Using form As alert = RunAlert(Installed)
            Assert.Equal(Installed & vbCrLf & vbCrLf, form.Controls("labemsg").Text)
            Assert.StartsWith("これにより2014年1月～12月分の学会提出ファイル", form.Controls("TextBox1").Text)
            Assert.True(form.Controls("TextBox1").Visible)
            Assert.True(form.Controls("btnCopy").Visible)
            Assert.True(form.Controls("btnClose").Enabled)
        End Using
        Assert.Equal(3L, Query("select count(*) from mst_b_cd where mst_grp_cd = $1", "37"))
        ' With codes 9 and 10 and sort numbers 90 and 100, the new 2014 row is expected as code 11
        ' and sort 110. That is one step past the numeric highest of each; as text, 9 would sort
        ' above 10.
        Assert.Equal("11,110", Query("select string_agg(mst_b_cd || ',' || sort_no, ';') from mst_b_cd where mst_grp_cd = $1 and mst_b_nm = $2", "37", "2014"))
    End Sub

    <Fact>
    Public Sub RerunSaysAlreadyInstalledAndWritesNothing()
        ' A 2014 row already exists, so the window reports the earlier install and the rows must
        ' come back unchanged.
        SetGroup37({"1", "2013", 10}, {"2", "2014", 20})
        Using form As alert = RunAlert(AlreadyInstalled)
            Assert.Equal(AlreadyInstalled, form.Controls("labemsg").Text)
        End Using
        Assert.Equal("1,2013,10;2,2014,20", Query("select string_agg(mst_b_cd || ',' || mst_b_nm || ',' || sort_no, ';' order by sort_no) from mst_b_cd where mst_grp_cd = $1", "37"))
    End Sub

    <Fact>
    Public Sub ErrorIsShownLoggedAndRolledBack()
        ' Code x is not an integer, which makes the install fail partway; the final count shows
        ' nothing was left behind.
        SetGroup37({"1", "2013", 10}, {"x", "2012", 20})
        Dim logFile As String = "elrovex2012_SystemError.log"
        ' The log is appended across runs, so only its growth by one line is checked.
        Dim linesBefore As Integer = If(File.Exists(logFile), File.ReadAllLines(logFile).Length, 0)
        Using form As alert = RunAlert("エラーが発生しました。")
            Assert.Contains("ヘルプデスク", form.Controls("labemsg").Text)
            Dim detail As String = form.Controls("TextBox1").Text
            Assert.Contains("invalid input syntax for type integer", detail)
            Dim lines As String() = File.ReadAllLines(logFile)
            Assert.Equal(linesBefore + 1, lines.Length)
            Assert.EndsWith(detail, lines(lines.Length - 1))
        End Using
        Assert.Equal(2L, Query("select count(*) from mst_b_cd where mst_grp_cd = $1", "37"))
    End Sub

    <Fact>
    Public Sub CopyPutsTheTextOnTheClipboard()
        SetGroup37({"1", "2013", 10})
        Using form As alert = RunAlert(Installed)
            CType(form.Controls("btnCopy"), Button).PerformClick()
            Assert.Equal(form.Controls("TextBox1").Text, Clipboard.GetText())
        End Using
    End Sub

    <Fact>
    Public Sub CloseClosesTheWindow()
        SetGroup37({"1", "2014", 10})
        ' No Using here, because the close button is expected to dispose the form itself.
        Dim form As alert = RunAlert(AlreadyInstalled)
        CType(form.Controls("btnClose"), Button).PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

End Class
