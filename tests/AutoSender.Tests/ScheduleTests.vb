' Rule schedules and step mail after a 帯送信, and the action look-up.
Public Class ScheduleTests

    ''' <summary>
    ''' With the schedule rule switched on, a band send to two customers adds a schedule three days
    ''' later for each. It also enrols customer 1 in a two-step scenario.
    ''' </summary>
    <Fact>
    Public Sub BandSend_MakesTheRuleScheduleAndEnrolsTheScenario()
        ResetData()
        WriteAccount("T0S", "SendCategory0=1", "ScheduleRule=1")
        Using server As New MailServer
            Assert.Equal(0, RunMain("T0S"))
        End Using

        ' rule 1: 最終帯送信日 ==> 3 日後, for the two customers who were sent mail
        Dim due As Date = Today.AddDays(3)
        Dim schedules As DataTable = Query("Data", "SELECT 顧客番号, スケジュールNo, 予定日, 指定時間, アクションNo, 送信物件番号, メモ FROM スケジュールマスタ ORDER BY 顧客番号")
        ' Only the first six columns are joined, and メモ is checked on its own below. The sent
        ' property numbers appear as a comma list, 102 before 101 for customer 1.
        Assert.Equal({"1|1|" & Format(due, "yyyy/MM/dd") & "|10:00|1|102,101", "2|1|" & Format(due, "yyyy/MM/dd") & "|10:00|1|103"},
                     schedules.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray.Take(6))))
        ' the scenario's steps chain: 1 day after the start at 9:00, then 1 week after that at 10:00
        Dim first As Date = due.AddDays(1).AddHours(9)
        Dim second As Date = due.AddDays(8).AddHours(10)
        Assert.Equal("フォロー連絡(自動帯送信)" & vbCrLf & "ステップメール「新着フォロー」の配信を開始（計 2回 " & Format(first, "yyyy/MM/dd") & "～" & Format(second, "yyyy/MM/dd") & "）" & vbCrLf,
                     schedules.Rows(0)("メモ").ToString())
        Dim enrolled As DataTable = Query("Data", "SELECT 顧客リストID, 開始日時, 配信フラグ, 更新者 FROM 配信顧客リスト WHERE 顧客番号 = 1")
        ' Skip(1) drops the generated 顧客リストID, which is then used to fetch that enrolment's steps.
        ' Its 配信フラグ is 1 after enrolling.
        Assert.Equal(Format(due, "yyyy/MM/dd") & "|1|T0S", String.Join("|", enrolled.Rows(0).ItemArray.Skip(1)))
        Dim steps As DataTable = Query("Data", "SELECT ステップNo, 送信日時 FROM 配信予定リスト WHERE 顧客リストID = " & enrolled.Rows(0)(0).ToString() & " ORDER BY シリアルNo")
        Assert.Equal({"1|" & Format(first, "yyyy/MM/dd HH:mm:ss"), "2|" & Format(second, "yyyy/MM/dd HH:mm:ss")},
                     steps.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray)))
    End Sub

    <Fact>
    Public Sub ActionInfo_GivesColourOrNameAndTheDefaultColourWhenMissing()
        ResetData()
        Dim mail As clsMailCreate = Prepare("A01")

        ' Without the True flag the action's colour comes back as a decimal string. An action
        ' number with no row gives the default colour &H80000005 in decimal and an empty name.
        Assert.Equal("255", mail.GetActionInfo(1))
        Assert.Equal("メール連絡", mail.GetActionInfo(1, True))
        Assert.Equal((&H80000005).ToString(), mail.GetActionInfo(9))
        Assert.Equal("", mail.GetActionInfo(9, True))
    End Sub

    ' A rule for customer 1 alone, as ルールマスタ holds it.
    Private Function Rule(ByVal kind As Integer, ByVal weekdays As String, ByVal day As Integer) As DataRow
        ' Any earlier rule 9 and its schedules are deleted first, so repeated calls in one test
        ' start clean. Only the kind, the weekday flags and the day vary between calls.
        Execute("Data", "DELETE FROM ルールマスタ WHERE ルールNo = 9; DELETE FROM スケジュールマスタ WHERE ルールNo = 9;" &
                "INSERT INTO ルールマスタ (ルールNo, ルール名, 種別, 固定条件, 対象SQL, 指定曜日, 指定日, 指定時間, アクションNo) VALUES (9, '定期連絡', " &
                kind & ", '', 'SELECT 顧客番号 FROM 顧客マスタ WHERE 1 = 1', '" & weekdays & "', " & day & ", '09:00', 1)")
        Return Query("Data", "SELECT * FROM ルールマスタ WHERE ルールNo = 9").Rows(0)
    End Function

    Private Function Dates() As String()
        Return Query("Data", "SELECT 予定日 FROM スケジュールマスタ WHERE ルールNo = 9 ORDER BY 予定日").Rows.Cast(Of DataRow)().
            Select(Function(r) r(0).ToString()).ToArray()
    End Function

    <Fact>
    Public Sub WeekRule_GivesItsWeekdaysFromTodayToTheMonthEnd()
        ResetData()
        Dim mail As clsMailCreate = Prepare("A01")
        Dim monthEnd As Integer = Date.DaysInMonth(Today.Year, Today.Month)

        ' flags from Sunday: Monday and Friday
        mail.MakeCustSchedul(Rule(0, "0100010", 1), Format(Today, "yyyy/MM"), False, "1")

        ' The expected dates are every Monday and Friday from today, included, to the month's last
        ' day, in ascending order to match Dates().
        Dim expected = Enumerable.Range(Today.Day, monthEnd - Today.Day + 1).Select(Function(d) New Date(Today.Year, Today.Month, d)).
            Where(Function(d) d.DayOfWeek = DayOfWeek.Monday Or d.DayOfWeek = DayOfWeek.Friday).Select(Function(d) Format(d, "yyyy/MM/dd"))
        Assert.Equal(expected, Dates())
    End Sub

    <Fact>
    Public Sub DayRule_SkipsADayPastTheMonthEnd()
        ResetData()
        Dim mail As clsMailCreate = Prepare("A01")
        Dim monthEnd As Integer = Date.DaysInMonth(Today.Year, Today.Month)

        mail.MakeCustSchedul(Rule(1, "0000000", monthEnd), Format(Today, "yyyy/MM"), False, "1")
        Assert.Equal({Format(Today, "yyyy/MM/") & monthEnd}, Dates())

        ' Day monthEnd + 1 does not exist in this month, so no date is made. The earlier date is
        ' gone too, because Rule deleted rule 9's schedules.
        mail.MakeCustSchedul(Rule(1, "0000000", monthEnd + 1), Format(Today, "yyyy/MM"), False, "1")
        Assert.Empty(Dates())
    End Sub

    <Fact>
    Public Sub Scenario_IsNotEnrolledTwiceUnlessDuplicatesAreAllowedAndItIsDelivering()
        ResetData()
        Dim mail As clsMailCreate = Prepare("A01")
        ' Each call enrols customer 3 once more and counts its rows. A second row appears only
        ' when duplicates are allowed and the existing enrolment's 配信フラグ has been set to 2; before
        ' that the count stays at 1.
        Dim Enrolments = Function() As Integer
                             Dim cn = clsDB.OpenDB(False)
                             Try
                                 mail.SaveRuleStepmailRequest(cn, 1, 3, 0, Today)
                             Finally
                                 clsDB.CloseDB(cn)
                             End Try
                             Return Query("Data", "SELECT * FROM 配信顧客リスト WHERE 顧客番号 = 3").Rows.Count
                         End Function

        Assert.Equal(1, Enrolments())
        Assert.Equal(1, Enrolments())
        Execute("Data", "UPDATE シナリオマスタ SET 重複登録 = 1")
        Assert.Equal(1, Enrolments())
        Execute("Data", "UPDATE 配信顧客リスト SET 配信フラグ = 2")
        Assert.Equal(2, Enrolments())
    End Sub

    <Fact>
    Public Sub ScheduleMemo_ReplacesTheScenarioLineInsteadOfAddingAnother()
        ResetData()
        Execute("Data", "INSERT INTO スケジュールマスタ (顧客番号, ルールNo, スケジュールNo, メモ) VALUES (1, 1, 1, '電話済み')")
        Dim mail As clsMailCreate = Prepare("A01")
        Dim cn = clsDB.OpenDB(False)
        Try
            ' Two calls go to the same customer, rule and schedule, with 2 steps and then 3. The
            ' memo must keep its earlier text and end up with only the second scenario line.
            mail.UpdateCustScheduleMemo(cn, 1, 1, 1, "新着フォロー", 2, #12/20/2026#, #12/27/2026#)
            mail.UpdateCustScheduleMemo(cn, 1, 1, 1, "新着フォロー", 3, #1/5/2027#, #1/19/2027#)
        Finally
            clsDB.CloseDB(cn)
        End Try

        Dim memo As String = Query("Data", "SELECT メモ FROM スケジュールマスタ").Rows(0)(0).ToString()
        Assert.StartsWith("電話済み", memo)
        ' Splitting on the scenario's marker and skipping the first piece counts its occurrences,
        ' which must be exactly one.
        Assert.Single(memo.Split({"ステップメール「新着フォロー」"}, StringSplitOptions.None).Skip(1))
        Assert.Contains("（計 3回 2027/01/05～2027/01/19）", memo)
    End Sub

End Class
