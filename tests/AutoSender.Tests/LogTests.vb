' The program's log (AutoSender.log and the like).
Public Class LogTests

    <Fact>
    Public Sub Log_KeepsItsNewestThousandLinesAndWritesWhenTheFileCannotBeRead()
        Dim name As String = Path.Combine(Folder, "LogTest.log")
        File.WriteAllText(name, String.Concat(Enumerable.Range(0, 1200).Select(Function(i) "old " & i & vbCrLf)))
        Dim log As New clsLog("LogTest.log")
        log.WriteLog("first")
        log.WriteLog("second")

        Dim text As String = File.ReadAllText(name, ShiftJis)
        Assert.Equal(1000, text.Split({vbCrLf}, StringSplitOptions.None).Length - 1)
        Assert.Equal(1000, text.Split(CChar(vbLf)).Length - 1)
        Assert.EndsWith(" first" & vbCrLf & "old 0" & vbCrLf, text.Substring(0, text.IndexOf("old 1" & vbCrLf)))
        Assert.EndsWith("old 997" & vbCrLf, text)
        File.Delete(name)

        ' a folder where the file should be: nothing can be read or written, and logging goes on
        Directory.CreateDirectory(name)
        Try
            Dim unreadable As New clsLog("LogTest.log")
            unreadable.WriteLog("entry")
            Assert.EndsWith("entry" & vbCrLf, unreadable.LogText)
        Finally
            Directory.Delete(name)
        End Try
    End Sub

End Class
