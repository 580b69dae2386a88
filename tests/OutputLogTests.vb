''' <summary>
''' Checks that each logging call appends one line to a log file in the current directory, switching
''' to a fresh temporary folder and restoring the old directory afterwards.
''' </summary>
Public Class OutputLogTests

    <Fact>
    Public Sub OutputLogNoFileAppendsTimeAndMessageAsOneLine()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Dim before As String = Directory.GetCurrentDirectory()
        Directory.SetCurrentDirectory(folder)
        Try
            OutputLog.OutputLogNoFile("first")
            OutputLog.OutputLogNoFile("second")
            Dim lines As String() = File.ReadAllLines(Path.Combine(folder, "elrovex2012_SystemError.log"))
            Assert.Equal(2, lines.Length)
            Assert.EndsWith("first", lines(0))
            Assert.EndsWith("second", lines(1))
            ' Throws, failing the test, unless the text before the message parses as a date-time.
            DateTime.Parse(lines(0).Substring(0, lines(0).Length - "first".Length))
        Finally
            Directory.SetCurrentDirectory(before)
        End Try
    End Sub

End Class
