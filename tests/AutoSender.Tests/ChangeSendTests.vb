' 変更送信 (categories 1 成約済, 2 商談中, 3 部屋止め, 4 賃料変更).
Public Class ChangeSendTests

    ''' <summary>
    ''' Only categories 1 and 4 are switched on for this account. The test checks the mails and what
    ''' the run writes back: the sent list, the customer's history line and the summary counts.
    ''' </summary>
    <Fact>
    Public Sub ChangeSend_MailsCategoriesOneAndFourAndMarksTheSentList()
        ResetData()
        WriteAccount("T14", "SendCategory1=1", "SendCategory4=1")
        Using server As New MailServer
            Assert.Equal(0, RunMain("T14"))

            ' The PC body shows the property with its code in full-width brackets. For the mobile
            ' body of the same customer only the name and room are checked.
            Assert.Equal("山田太郎様　ご案内物件の状況変更のお知らせ", server.MessageTo("yamada@example.com", "状況変更").Subject)
            Assert.Contains("■サンハイツ 301（B201）", server.MessageTo("yamada@example.com", "状況変更").TextBody)
            Assert.Contains("■サンハイツ 301", server.MessageTo("yamada@mobile.example", "状況変更").TextBody)
            Assert.Contains("■グランハイツ 202（B102）", server.MessageTo("sato@example.com", "状況変更").TextBody)
            Assert.Contains("■ヴィラ中野 402", server.MessageTo("takahashi@mobile.example", "状況変更").TextBody)
            ' category 2 is set to 0 and category 0 is not set: nothing else goes out
            Assert.Equal(4, server.Messages().Count)
            Assert.DoesNotContain(server.Messages(), Function(m) m.TextBody.Contains("パークサイド"))
        End Using

        ' The sent list stores its date with a two-digit year (yy/MM/dd), while the history line
        ' checked below uses a four-digit year.
        Dim today As String = Format(Now, "yy/MM/dd")
        Dim sent As DataTable = Query("Data", "SELECT 顧客番号, 物件番号, 帯送信, 成約済送信, 商談中送信, 賃料変更送信回数, 賃料変更Flg FROM 送信済みリスト ORDER BY 顧客番号, 物件番号")
        ' Each row is joined with '|', so a null column shows as an empty field. Customer 2's
        ' category 4 send gives a count of 1, while the category 1 rows leave that count empty and
        ' 成約済送信 True.
        Assert.Equal({"1|201|" & today & "|True|False||False", "2|102|" & today & "|False|False|1|False", "4|203|" & today & "|True|False||False"},
                     sent.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray)))
        Assert.Contains(Format(Now, "yyyy/MM/dd") & " 自動変更送信 102", Query("Data", "SELECT 接客履歴 FROM 顧客マスタ WHERE 顧客番号 = 2").Rows(0)(0).ToString())
        Dim simple As String = ReadResult("SendResultSimple.txt")
        Assert.Contains("[変更送信成功(PC)　　：2]", simple)
        Assert.Contains("[変更送信成功(携帯)　：2]", simple)
    End Sub

    <Fact>
    Public Sub EstateOfCustomer_ComesFromTheTableOfItsCategory()
        ResetData()
        ' 賃料変更 of a property that is no longer handled
        Execute("Data", "INSERT INTO 選択送信リスト VALUES (4, 203, 1, 4)")
        Dim data As clsSendData = Prepare("A01").cSendData
        Dim Numbers = Function(customer As Integer, category As Integer) As Integer()
                          Dim cn = clsDB.OpenDB(False)
                          Try
                              ' The ORDER BY text goes in as the last argument, so the arrays
                              ' below can be compared in property-number order.
                              Return data.GetEstateFromCust(cn, customer, 1, category, 5, " ORDER BY 選択送信リスト.物件番号").Rows.Cast(Of DataRow)().
                                  Select(Function(r) CInt(r("物件番号"))).ToArray()
                          Finally
                              clsDB.CloseDB(cn)
                          End Try
                      End Function

        ' Category 0 gives customer 1 two properties and each other category one. Customer 4 has a
        ' category 4 row but nothing in category 0.
        Assert.Equal({101, 102}, Numbers(1, 0))
        Assert.Equal({201}, Numbers(1, 1))
        Assert.Equal({202}, Numbers(1, 2))
        Assert.Equal({102}, Numbers(2, 4))
        Assert.Equal({203}, Numbers(4, 4))
        Assert.Empty(Numbers(4, 0))
    End Sub

End Class
