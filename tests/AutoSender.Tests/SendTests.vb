' 帯送信 (category 0) and the start of the program.
Public Class SendTests

    <Fact>
    Public Sub EmptySendList_StartsReadsSettingsAndReportsZero()
        ' Even with no sample data, the run reads the account settings, exits with 0 and reports
        ' zero target customers.
        ResetData(withSample:=False)
        Assert.Equal(1, Prepare("A01").cIniString.Config.SenderAccountNo)

        Assert.Equal(0, RunMain("A01"))
        Assert.Contains("[送信対象顧客数　　　：0]", ReadResult("SendResultSimple.txt"))
    End Sub

    <Fact>
    Public Sub MissingDatabase_EndsWithNonZeroCode()
        ResetData()
        File.Delete(Path.Combine(Folder, "Data.mdb"))

        Assert.Equal(1, RunMain("A01"))
    End Sub

    <Fact>
    Public Sub BandSend_DeliversMailsAndKeepsRecords()
        ResetData()
        Using server As New MailServer
            ' RunProgram is used here instead of RunMain. The test checks the whole band send:
            ' mail contents per address kind, stored copies, the sent list, the customer record
            ' and the result logs.
            Assert.Equal(0, RunProgram("A01"))

            ' PC: the letter with the hope conditions, the property list as text and as HTML, in ISO-2022-JP
            Dim pc = server.MessageTo("yamada@example.com", "新着物件")
            Assert.Equal("山田太郎様　新着物件のご案内", pc.Subject)
            Assert.Equal("青空不動産", pc.From.Mailboxes.Single().Name)
            Assert.Equal("iso-2022-jp", pc.BodyParts.OfType(Of MimeKit.TextPart)().First().ContentType.Charset)
            ' Wave dashes are normalised and line feeds removed before matching. The check then
            ' holds whichever tilde the encoding gives back and wherever the body wraps.
            Assert.Contains("賃料：\70,000～\130,000、間取：1K～2LDK", pc.TextBody.Replace("〜", "～").Replace(vbLf, ""))
            Assert.Contains("■グランハイツ 202（B102）", pc.TextBody)
            Assert.Contains("■メゾン桜 101（B101）", pc.TextBody)
            Assert.Contains("　賃料　　：85,000円", pc.TextBody)
            Assert.Contains("青空不動産 新宿店", pc.TextBody)
            Assert.Contains("<FONT color=""#000000"" size=""2"">B101</FONT>", pc.HtmlBody)
            Assert.Contains("charset=iso-2022-jp", pc.HtmlBody)
            ' mobile: text only, its own template; a second flagged PC address goes in To
            Dim mobile = server.MessageTo("yamada@mobile.example", "新着物件")
            Assert.Null(mobile.HtmlBody)
            Assert.Contains("85,000円 1LDK", mobile.TextBody)
            Assert.Equal(2, server.MessageTo("sato@example.com", "新着物件").To.Count)
            Assert.DoesNotContain(server.Messages(), Function(m) m.To.ToString().Contains("suzuki"))
        End Using

        ' each sent mail kept as .eml and as a mail folder row
        Dim folder As DataTable = Query("Mail", "SELECT GOID, 件名 FROM メールフォルダ WHERE 件名 LIKE '%新着物件%'")
        ' Three band mails went out (two PC, one mobile). Each has a row whose GOID names its .eml
        ' under mail/送信済フォルダ, with the same subject.
        Assert.Equal(3, folder.Rows.Count)
        For Each row As DataRow In folder.Rows
            Dim eml As String = Path.Combine(TestEnv.Folder, "mail", "送信済フォルダ", row("GOID").ToString() & ".eml")
            Assert.Equal(row("件名").ToString(), MimeKit.MimeMessage.Load(eml).Subject)
        Next
        ' sent properties, last 帯 date and history
        Assert.Equal(3, Query("Data", "SELECT * FROM 送信済みリスト WHERE 帯送信 = '" & Format(Now, "yy/MM/dd") & "' AND 業者名 IS NOT NULL AND 成約済送信 = 0 AND 物件番号 < 200").Rows.Count)
        ' 最終帯送信日 uses yyyy/MM/dd, while 帯送信 above uses yy/MM/dd. The history line lists the sent
        ' properties as 102 then 101.
        Dim cust As DataTable = Query("Data", "SELECT 最終帯送信日, 接客履歴 FROM 顧客マスタ WHERE 顧客番号 = 1")
        Assert.Equal(Format(Now, "yyyy/MM/dd"), cust.Rows(0)(0).ToString())
        Assert.Contains(Format(Now, "yyyy/MM/dd") & " 自動帯送信 102,101", cust.Rows(0)(1).ToString())
        ' result logs and the database log
        Dim simple As String = ReadResult("SendResultSimple.txt")
        Assert.Contains("[帯送信成功(PC)　　　：2]", simple)
        Assert.Contains("[帯送信成功(携帯)　　：1]", simple)
        Dim lists As String = ReadResult("SendResultCust.txt")
        ' Customers without an address and without band data are listed by number and name under
        ' their own headings.
        Assert.Contains("【メールアドレス無】" & vbCrLf & "顧客番号[3]氏名[鈴木一郎]", lists)
        Assert.Contains("【帯送信データ無】" & vbCrLf & "顧客番号[4]氏名[高橋美咲]", lists)
        Assert.Contains("[帯送信成功(PC)：2]", Query("Data", "SELECT 内容 FROM 送信ログ WHERE 名前 = 'A01'").Rows(0)(0).ToString())
    End Sub

    <Fact>
    Public Sub FailedSend_IsListedAndNothingIsRecorded()
        ResetData()
        WriteAccount("T0", "SendCategory0=1")
        ' SMTP points at a free port with nothing listening, so every send fails. The exit code is
        ' still 0, both customers are listed as failed, no copy or mail folder is made, the sent
        ' list stays at 3 rows and no customer gets a last band date.
        PointSmtpAt(FreePort())

        Assert.Equal(0, RunMain("T0"))

        Assert.Contains("【帯送信失敗】" & vbCrLf & "顧客番号[1]氏名[山田太郎]" & vbCrLf & "顧客番号[2]氏名[佐藤花子]", ReadResult("SendResultCust.txt"))
        Assert.Contains("[帯送信失敗　　　　　：2]", ReadResult("SendResultSimple.txt"))
        Assert.Equal(0, Query("Mail", "SELECT * FROM メールフォルダ").Rows.Count)
        Assert.False(Directory.Exists(Path.Combine(TestEnv.Folder, "mail")))
        Assert.Equal(3, Query("Data", "SELECT * FROM 送信済みリスト").Rows.Count)
        Assert.Equal(0, Query("Data", "SELECT * FROM 顧客マスタ WHERE 最終帯送信日 IS NOT NULL").Rows.Count)
    End Sub

    <Fact>
    Public Sub BandSend_WithoutHopeRow_LeavesHopeKeysEmpty()
        ResetData()
        ' With customer 2's hope row removed, every hope key in the letter is empty, yet the send
        ' still succeeds and is recorded.
        Execute("Data", "DELETE FROM 顧客希望管理 WHERE 顧客番号 = 2")
        Using server As New MailServer
            Assert.Equal(0, RunMain("A01"))

            Dim pc = server.MessageTo("sato@example.com", "新着物件")
            Assert.Contains("（種目：、沿線：、駅：、賃料：、間取：）", pc.TextBody.Replace(vbLf, ""))
        End Using

        Assert.Equal(1, Query("Data", "SELECT * FROM 送信済みリスト WHERE 顧客番号 = 2 AND 物件番号 = 103").Rows.Count)
        Assert.Equal(Format(Now, "yyyy/MM/dd"), Query("Data", "SELECT 最終帯送信日 FROM 顧客マスタ WHERE 顧客番号 = 2").Rows(0)(0).ToString())
        Assert.Contains("[帯送信成功(PC)　　　：2]", ReadResult("SendResultSimple.txt"))
        Assert.DoesNotContain("【帯送信失敗】", ReadResult("SendResultCust.txt"))
    End Sub

    <Fact>
    Public Sub PropertyFields_AreFormattedByTheirRules()
        ResetData()
        Dim mail As clsMailCreate = Prepare("A01")
        Dim keys As String = "[[ %Number% ]]|[[ %賃料% ]]|[[ %階/階迄/階建% ]]|[[ %西暦築年月(築年数)% ]]|[[ %築年数% ]]|[[ %最寄施設% ]]|[[ %礼金% ]]|[[ %HP公開% ]]|[[ %特色% ]]|[[ %面積(坪)% ]]"
        Dim Fill = Function(bukkenNo As String) As String
                       ' Fill runs the two private steps in order on the same key text, the fixed
                       ' keys first and then the property fields of bukkenNo.
                       CallPrivate(mail, "GetFixedKeyFromText", keys)
                       Return CStr(CallPrivate(mail, "GetBukkenFieldData", keys, bukkenNo, 1L, 0, 0, 0))
                   End Function
        ' Age counts full years from the build month, so 2015/04 gives one less before April; in
        ' March 2026 that is 2026 - 2015 - 1 = 10. Month 00 leaves only the year difference.
        Dim age2015 As Integer = Today.Year - 2015 - If(Today.Month < 4, 1, 0)
        Dim age1998 As Integer = Today.Year - 1998

        Assert.Equal("B101|85,000円|3／10|2015年04月 ( 築" & age2015 & "年 )|築" & age2015 & "年|西新宿駅より徒歩５分 400m|1ヶ月|公開|オートロック|7.71坪", Fill("101"))
        ' month 00 is the year only; no bus stop, no feature
        Assert.Equal("B102|120,000円|2／3|1998年 ( 築" & age1998 & "年 )|築" & age1998 & "年|---|0ヶ月|公開|---|12.1坪", Fill("102"))
        ' not handled any more: read from T_不要物件
        Assert.StartsWith("B201|98,000円|---|2008年07月", Fill("201"))
        ' no such property: the text stays as it was
        Assert.Equal(keys, Fill("999"))

        ' a basement floor; an expense group the property has no row in; a name that is no column,
        ' which goes with the other leftover keys
        Execute("Data", "UPDATE T_取扱物件 SET 階 = -2 WHERE 物件番号 = 103; INSERT INTO Q_諸費用1 VALUES (101, '清掃費', 15000)")
        keys = "[[ %Number% ]]|[[ %階/階迄/階建% ]]|[[ %諸費用名1% ]]|[[ %諸費用額1% ]]|[[ %未登録項目% ]]"
        ' Floor -2 shows as B2, and with no expense row both expense keys give ---. For 101 the
        ' added row fills the name and the amount, the amount followed by 円.
        Assert.Equal("B103|B2／2|---|---|", Fill("103"))
        Assert.Equal("B101|3／10|清掃費|15000円|", Fill("101"))
    End Sub

    <Fact>
    Public Sub HopeConditions_GiveOneDigitLayoutsAndTheCurrentEra()
        ResetData()
        Execute("Data", "INSERT INTO B_間取マスタ VALUES (1, 'R', 0); UPDATE 顧客希望管理 SET 間取min = 1, 築年月min = '2020/05', 築年月max = '2018/12' WHERE 顧客番号 = 1")
        Dim mail As clsMailCreate = Prepare("A01")
        Dim hope As Object = CallPrivate(mail, "KBreadSet", Query("Data", "SELECT * FROM 顧客マスタ WHERE 顧客番号 = 1").Rows(0))

        ' Layout 1 is added as R, so a minimum of 1 gives 1R. The build months 2020/05 and 2018/12
        ' become Reiwa 02 and Heisei 30, kept in the given order even though min is later than
        ' max.
        Assert.Equal("1R～2LDK|令和02年05月～平成30年12月", CallPrivate(mail, "GetKibouData", "[[ %希望間取% ]]|[[ %希望築年月% ]]", hope, 0))
    End Sub

    <Fact>
    Public Sub MailText_WrapsLongLinesAndWidensHalfWidthKana()
        ResetData()
        Dim mail As clsMailCreate = Prepare("A01")
        Dim config = mail.cIniString.Config
        config.AutoReturn = 10
        mail.cIniString.Config = config

        ' With AutoReturn at 10, the 25-character line splits into 10, 10 and 5 characters. The
        ' leading blank line is dropped and the short line stays whole.
        Assert.Equal("0123456789" & vbCrLf & "ABCDEFGHIJ" & vbCrLf & "abcde" & vbCrLf & "short",
                     CallPrivate(mail, "LineChangeSplit", vbCrLf & "0123456789ABCDEFGHIJabcde" & vbCrLf & "short"))
        ' Half-width katakana, with its voiced marks and middle dot, become full-width, while
        ' kanji, spaces and ASCII stay as they are.
        Assert.Equal("メゾン・ガーデン 桜 abc", CallPrivate(mail, "ReplacingProhibitionWord", "ﾒｿﾞﾝ･ｶﾞｰﾃﾞﾝ 桜 abc"))
    End Sub

End Class
