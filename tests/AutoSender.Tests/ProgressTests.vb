' The progress window and Cancel.
Public Class ProgressTests

    <Fact>
    Public Sub Cancel_AfterTheFirstCustomer_StopsTheRunAndStillWritesTheSummary()
        ResetData()
        WriteAccount("T0", "SendCategory0=1")
        Using server As New MailServer
            Dim mail As clsMailCreate = Prepare("T0")
            Using window As New frmProgress(mail)
                Dim cancel As Button = window.Controls.OfType(Of Button)().Single()
                Dim bars = window.Controls.OfType(Of ProgressBar)().ToArray()
                Dim shown As New List(Of String)
                ' Invoke runs the reads and the click on the window's thread. Cancel is clicked
                ' once value reaches 1, that is, after the first customer.
                AddHandler mail.ProgressChange, Sub(min, max, value)
                                                    window.Invoke(Sub() shown.Add(bars(0).Value & "/" & bars(0).Maximum & " " & window.Controls.OfType(Of Label)().Single().Text & " " & bars(1).Value & "/" & bars(1).Maximum))
                                                    If value = 1 Then window.Invoke(Sub() cancel.PerformClick())
                                                End Sub

                Application.Run(window)

                Assert.True(window.Result)
                ' Only one progress report is seen, so none follows the cancel. The pattern wants
                ' the first bar at 1 of 4 with the customer's name, and the second bar full, since
                ' the backreference makes its value equal its maximum.
                Assert.Single(shown)
                Assert.Matches("^1/4 山田太郎 (\d+)/\1$", shown(0))
            End Using
            ' The first customer's two addresses still got mail. The summary still counts all 4
            ' target customers, though only one PC send succeeded.
            Assert.Equal({"yamada@example.com", "yamada@mobile.example"}, server.Messages().Select(Function(m) m.To.ToString()).OrderBy(Function(a) a))
        End Using

        Assert.Contains("キャンセル要求がありました", ReadResult("SendResult.txt"))
        Dim simple As String = ReadResult("SendResultSimple.txt")
        Assert.Contains("[送信対象顧客数　　　：4]", simple)
        Assert.Contains("[帯送信成功(PC)　　　：1]", simple)
    End Sub

End Class
