' Builds customer schedule rows from a rule row and registers step-mail scenarios for date-driven
' rules. MakeCustSchedul opens one connection and runs the rule's target SQL. For each matching
' customer it works out candidate dates and passes each one to SaveSchedul on that same
' connection. SaveSchedul inserts or updates a スケジュールマスタ row. For 種別 2 it then calls
' SaveRuleStepmailRequest, which checks each linked scenario with MustSkipRuleStepmailData and
' hands the rest to SaveRuleStepmailData. Table names get cIniString.SelectNumString appended, and
' scenario lookups filter on cIniString.SelectNum, so all the work stays inside the current 分割番号.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Partial Public Class clsMailCreate

    ''' <summary>
    ''' strMonth must be "yyyy/MM", because the first four characters are read as the year and the
    ''' last two as the month, and dates are built as strMonth &amp; "/dd". With blnMode False,
    ''' pending future rows for the rule are removed first and rebuilt. Exceptions are only logged,
    ''' so a failure for one rule does not reach the caller.
    ''' </summary>
    Public Sub MakeCustSchedul(ByVal rsRule As DataRow, ByVal strMonth As String, Optional ByVal blnMode As Boolean = False, Optional ByVal strSelectCustNo As String = "", Optional ByVal strBukkenNo As String = "")
        ' ルールから顧客スケジュールへ

        Dim Cn As OleDbConnection
        Dim SearchRs As DataTable

        Dim lngRow As Integer
        Dim datInterval As DateInterval
        Dim wk As Integer
        Dim intPos As Integer
        Dim intWeek As Integer
        Dim N As Integer

        Dim blnWrite As Boolean
        Dim strDates As String
        Dim strRuleDate As String
        Dim strScheduldate As String
        Dim strOffset As String
        Dim strRuleSQL As String
        Dim strTarget As String
        Dim strDay As String
        Dim strGetData As String
        Dim vDates() As String
        Dim strCustNo As String

        strCustNo = ""
        strRuleSQL = ""
        strDates = ""
        strRuleDate = ""
        strScheduldate = ""
        strOffset = ""
        strTarget = ""
        strDay = ""
        strGetData = ""

        Cn = Nothing
        SearchRs = Nothing
        ' thisDate is read once, so the delete and the lower bound of the date filter use the same
        ' "today".
        Dim thisDate As DateTime = Now()

        Try
            If strSelectCustNo <> "" Then
                ' Parsing normalises the customer number, so "007" becomes "7" in the SQL.
                ' Non-numeric text throws and ends up in the log.
                strCustNo = Integer.Parse(strSelectCustNo).ToString()
            End If

            Cn = clsDB.OpenDB(False)

            If Not rsRule Is Nothing Then

                If blnMode = False Then
                    ' Only rows dated today or later that have no 対応日 are deleted, so handled or
                    ' past schedule entries survive a rebuild.
                    blnWrite = clsDB.UpdateData(Cn, "DELETE FROM スケジュールマスタ" & cIniString.SelectNumString & " WHERE ルールNo = " & rsRule.Item("ルールNo").ToString _
                                            & " AND 予定日 >= '" & Format(thisDate, "yyyy/MM/dd") & "' AND (対応日 = '' OR 対応日 is NULL)" _
                                             & IIf(strSelectCustNo = "", "", " AND 顧客番号=" & strCustNo).ToString)

                End If

                ' A rule with an empty 対象SQL produces no schedules; only the delete above takes
                ' effect.
                If rsRule.Item("対象SQL").ToString <> "" Then

                    ' The customer filter is appended with AND, so 対象SQL must already end in a
                    ' WHERE clause.
                    strRuleSQL = rsRule.Item("対象SQL").ToString _
                              & IIf(strSelectCustNo <> "", " AND 顧客番号=" & strCustNo, "").ToString

                    ' Turns wildcards written as '*abc*' inside quoted literals into '%abc%' for
                    ' LIKE; a * that is not next to a quote is left alone.
                    strRuleSQL = strRuleSQL.Replace("'*", "'%")
                    strRuleSQL = strRuleSQL.Replace("*'", "%'")
                    SearchRs = clsDB.GetDataFromSql(Cn, strRuleSQL)

                    If Not SearchRs Is Nothing AndAlso SearchRs.Rows.Count > 0 Then

                        ' strDates is rebuilt for every customer row. For 種別 0 and 1 the dates are
                        ' the same for every customer; only 種別 2 reads values from the row.
                        For lngRow = 0 To SearchRs.Rows.Count - 1
                            ' ルールに合う月日の配列を作る

                            strDates = ""

                            '当月の末日の日を取得する
                            strDay = GetMonthMax(strMonth.Substring(0, 4), strMonth.Substring(strMonth.Length - 2)).ToString()

                            ' 種別 selects how dates are generated: 0 uses weekdays across the
                            ' month, 1 uses one fixed day of the month, and 2 adds an offset to a
                            ' date column of the customer row.
                            Select Case CInt(rsRule.Item("種別"))

                                Case 0 ' 週指定

                                    ' Starts at the 1st and walks forward to the first Sunday, so
                                    ' the weekday loop below begins on a known weekday.
                                    strRuleDate = strMonth & "/01"

                                    Do Until Weekday(CDate(strRuleDate)) = vbSunday

                                        strRuleDate = Format(DateAdd("D", 1, strRuleDate), "yyyy/MM/dd")
                                        wk = wk + 1

                                    Loop

                                    'rsRule.Item("指定曜日")に指定した曜日の日を求める
                                    For wk = 0 To 6

                                        ' Because strRuleDate starts on a Sunday and moves one day
                                        ' per wk, character 0 of 指定曜日 means Sunday and character 6
                                        ' means Saturday. The field needs at least seven
                                        ' characters.
                                        If rsRule.Item("指定曜日").ToString.Substring(wk, 1) = "1" Then ' 1:指定日なら

                                            ' 第何週指定を曜日指定から求める
                                            If Val(strRuleDate.Substring(strRuleDate.Length - 2)) > 7 Then

                                                ' Pulls the date back into the first seven days of
                                                ' the month. For 2024/05 the first Sunday is 05/05,
                                                ' and Wednesday (wk=3) is 05/08, which is moved back
                                                ' to 05/01.
                                                strRuleDate = Format(DateAdd("D", -7, strRuleDate), "yyyy/MM/dd")

                                            End If

                                            '当月指定スケジュールを配列に追加
                                            For intWeek = 0 To 4

                                                ' Five weekly steps cover every occurrence of a
                                                ' weekday in any month. From 2024/05/01 this gives
                                                ' 05/01, 05/08, 05/15, 05/22 and 05/29.
                                                strScheduldate = Format(DateAdd("d", 7 * intWeek, strRuleDate), "yyyy/MM/dd")

                                                ' This compares two-digit day strings. A step that
                                                ' rolls into the next month, such as 06/05, passes
                                                ' here because "05" <= "31". The later range test
                                                ' against the month's last date drops it.
                                                If Format(CDate(strScheduldate), "dd") <= strDay Then

                                                    ' Builds a comma-separated list that is split again
                                                    ' after the Select Case.
                                                    strDates = IIf(strDates = "", "", strDates & ",").ToString & strScheduldate

                                                End If

                                            Next

                                            ' Moves to the next weekday. A date pulled back by 7
                                            ' days stays on the same weekday, so the walk stays in
                                            ' step with the flag positions.
                                            strRuleDate = Format(DateAdd("D", 1, strRuleDate), "yyyy/MM/dd")

                                        Else

                                            strRuleDate = Format(DateAdd("D", 1, strRuleDate), "yyyy/MM/dd")

                                        End If

                                    Next

                                Case 1 ' 日付指定
                                    ' For example, 指定日 5 in 2024/05 gives "2024/05/05". 指定日 31 in
                                    ' 2024/06 gives "2024/06/31", which is not a real date and is
                                    ' dropped by the later string range test against "2024/06/30".
                                    strDates = strMonth & "/" & Format(CInt(rsRule.Item("指定日").ToString), "00")

                                Case 2 ' 項目指定

                                    ' 固定条件 has the form "column ==> N unit", for example "登録日 ==>
                                    ' 3 ヶ月後". Without the separator, or when it is at position 0,
                                    ' strDates stays empty.
                                    intPos = rsRule.Item("固定条件").ToString.IndexOf(" ==> ")

                                    If intPos > 0 Then

                                        strTarget = rsRule.Item("固定条件").ToString.Substring(0, intPos)
                                        ' " ==> " is five characters long, so the offset text
                                        ' starts right after it. For the example above this gives
                                        ' "3 ヶ月後".
                                        strOffset = rsRule.Item("固定条件").ToString.Substring(intPos + 5)

                                        ' Only the listed column names are read. With any other
                                        ' name, strGetData keeps its value from an earlier row.
                                        Select Case strTarget
                                            Case "登録日"
                                                strGetData = SearchRs.Rows(lngRow)("登録日").ToString & ""
                                            Case "売約日"
                                                strGetData = SearchRs.Rows(lngRow)("売約日").ToString & ""
                                            Case "成約日"
                                                strGetData = SearchRs.Rows(lngRow)("成約日").ToString & ""
                                            Case "最終メール送信日"
                                                strGetData = SearchRs.Rows(lngRow)("最終メール送信日").ToString & ""
                                            Case "最終帯送信日"
                                                strGetData = SearchRs.Rows(lngRow)("最終帯送信日").ToString & ""
                                            Case "最終図面送信日"
                                                strGetData = SearchRs.Rows(lngRow)("最終図面送信日").ToString & ""
                                            Case "最終原紙送信日"
                                                strGetData = SearchRs.Rows(lngRow)("最終原紙送信日").ToString & ""
                                            Case "最終間取送信日"
                                                strGetData = SearchRs.Rows(lngRow)("最終間取送信日").ToString & ""
                                            Case "最終写真送信日"
                                                strGetData = SearchRs.Rows(lngRow)("最終写真送信日").ToString & ""
                                            Case "最終地図送信日"
                                                strGetData = SearchRs.Rows(lngRow)("最終地図送信日").ToString & ""
                                            Case "最終FAX送信日"
                                                strGetData = SearchRs.Rows(lngRow)("最終FAX送信日").ToString & ""
                                        End Select

                                        intPos = strOffset.IndexOf(" ")
                                        ' The number before the first space is N and the text
                                        ' after it is the unit. "3 ヶ月後" gives N=3 and the Month
                                        ' interval.
                                        N = CInt(strOffset.Substring(0, intPos))
                                        Select Case strOffset.Substring(intPos + 1)

                                            Case "日後"
                                                datInterval = DateInterval.Day

                                            Case "週間後"
                                                datInterval = DateInterval.WeekOfYear

                                            Case "ヶ月後"
                                                datInterval = DateInterval.Month

                                            Case "年後"
                                                datInterval = DateInterval.Year

                                        End Select

                                        If Not strGetData = "" Then

                                            ' For example, 登録日 2024/01/31 with "1 ヶ月後" gives
                                            ' DateAdd Month = 2024/02/29, written as "2024/02/29".
                                            strDates = Format(DateAdd(datInterval, N, CDate(strGetData)), "yyyy/MM/dd")

                                        Else

                                            ' An empty source date leaves strDates empty. Split
                                            ' then returns one empty element, and that empty
                                            ' string is what reaches SaveSchedul.
                                            strDates = strGetData

                                        End If

                                    End If


                            End Select


                            vDates = Split(strDates, ",")

                            For wk = 0 To UBound(vDates)
                                ' The dates are "yyyy/MM/dd" strings, so string order is date
                                ' order. 種別 0 and 1 keep only dates from today to the month's last
                                ' day. 種別 2 skips the range test, so its date is saved even if it
                                ' is past or in another month.
                                If (vDates(wk) >= Format(thisDate, "yyyy/MM/dd") And vDates(wk) <= strMonth & "/" & strDay) Or CInt(rsRule.Item("種別")) = 2 Then
                                    '予定日の書き込み
                                    SaveSchedul(rsRule, Cn, CInt(SearchRs.Rows(lngRow)("顧客番号")), vDates(wk), strBukkenNo)
                                End If
                            Next

                        Next

                    End If

                End If

            End If

        Catch ex As Exception
            ' The error is logged and swallowed, and the Finally block still closes the connection
            ' and disposes the result table.
            cLog.WriteLog("【MakeCustSchedul】" & ex.Message)
        Finally
            If Not Cn Is Nothing Then
                clsDB.CloseDB(Cn)
            End If
            If Not SearchRs Is Nothing Then
                SearchRs.Dispose()
                SearchRs = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Expects a two-digit month. Any other text, such as "5", falls to Case Else and returns 30.
    ''' For February the year is divisible-by-4 tested, so ("2024","02") gives 29.
    ''' </summary>
    Public Function GetMonthMax(ByVal strYear As String, ByVal strMonth As String) As Integer
        ' 当月が何日で終わるか

        Select Case strMonth
            Case "01", "03", "05", "07", "08", "10", "12"
                GetMonthMax = 31
            Case "04", "06", "09", "11"
                GetMonthMax = 30
            Case "02"
                If Val(strYear) Mod 4 = 0 Then
                    GetMonthMax = 29
                Else
                    GetMonthMax = 28
                End If
            Case Else
                GetMonthMax = 30
        End Select

    End Function

    ''' <summary>
    ''' Uses the caller's open connection and does not close it. Errors are logged here and not
    ''' rethrown, so MakeCustSchedul moves on to the next date.
    ''' </summary>
    Private Sub SaveSchedul(ByVal uRule As DataRow, ByVal Cn As OleDbConnection, ByVal lngCustNo As Integer, ByVal strSchedul As String, ByVal strBukkenNo As String)
        'ルールに従ってスケジュールの書込み

        Dim GetRs As DataTable = Nothing
        Dim AllRs As DataTable = Nothing

        Dim ScheSql As String
        Dim strSql As String
        Dim strView As String
        Dim lngNo As Integer
        Dim blnWrite As Boolean

        Try

            ' 種別 0 and 1 match an existing row on customer, rule and date. 種別 2 matches on
            ' customer and rule alone, so a row with any date counts as a match.
            If CInt(uRule.Item("種別")) = 0 Or CInt(uRule.Item("種別")) = 1 Then

                ScheSql = " WHERE 顧客番号 = " & lngCustNo _
                        & " AND ルールNo = " & uRule.Item("ルールNo").ToString _
                        & " AND 予定日 = '" & strSchedul & "'"

                strView = "スケジュールマスタ" & cIniString.SelectNumString & ScheSql
            Else
                ScheSql = " WHERE 顧客番号 = " & lngCustNo _
                        & " AND ルールNo = " & uRule.Item("ルールNo").ToString

                strView = "スケジュールマスタ" & cIniString.SelectNumString & ScheSql

            End If

            ' strView is a table name followed by a WHERE clause, passed to clsDB.GetData.
            GetRs = clsDB.GetData(Cn, strView)


            ' The next schedule number is per customer. If the customer's highest スケジュールNo is 4,
            ' lngNo becomes 5. With no rows for the customer it starts at 1.
            strSql = "SELECT 顧客番号, max(スケジュールNo) as 新スケジュールNo FROM スケジュールマスタ" & cIniString.SelectNumString _
                    & " WHERE 顧客番号 = " & lngCustNo _
                    & " GROUP BY 顧客番号"

            AllRs = clsDB.GetDataFromSql(Cn, strSql)

            If Not AllRs Is Nothing AndAlso AllRs.Rows.Count > 0 Then

                lngNo = CInt(AllRs.Rows(0)("新スケジュールNo")) + 1
            Else
                lngNo = 1

            End If


            ' For 種別 0 or 1, a row whose 対応日 is already set is left untouched.
            If Not GetRs Is Nothing AndAlso GetRs.Rows.Count > 0 Then

                ' 該当スケジュール有り

                If (CInt(uRule.Item("種別")) = 0 Or CInt(uRule.Item("種別")) = 1) _
                    And GetRs.Rows(0)("対応日").ToString <> "" Then

                    ' 第1種 対応日に日付登録済み

                    'スケジュール種別対策
                Else
                    ' 種別 2 always inserts a new row, even when a row for this customer and rule
                    ' already exists. Its memo gets the "(自動帯送信)" suffix.
                    If CInt(uRule.Item("種別")) = 2 Then
                        '新規で登録
                        blnWrite = clsDB.UpdateData(Cn, "INSERT INTO スケジュールマスタ" & cIniString.SelectNumString & " (顧客番号, ルールNo, " _
                                                & "スケジュールNo, スケジュール名, 予定日, 対応日, 指定時間, アクションNo, メモ, 送信物件番号) VALUES (" & lngCustNo & ", " _
                                                & uRule.Item("ルールNo").ToString & ", " & lngNo & ", '" & uRule.Item("ルール名").ToString.Replace("'", "''") _
                                                & "', '" & strSchedul & "', '', '" & uRule.Item("指定時間").ToString & "', " & uRule.Item("アクションNo").ToString _
                                                & ", '" & uRule.Item("メモ").ToString.Replace("'", "''") & "(自動帯送信)', '" & strBukkenNo.Replace("'", "''") & "')")
                    Else
                        ' An unhandled 種別 0 or 1 row is overwritten in place. It gets the new
                        ' lngNo, 対応日 is cleared and the memo has no suffix. Single quotes in text
                        ' fields are doubled so the SQL literals stay intact.
                        blnWrite = clsDB.UpdateData(Cn, "UPDATE スケジュールマスタ" & cIniString.SelectNumString & " SET 顧客番号 = " & lngCustNo _
                                                & ", ルールNo = " & uRule.Item("ルールNo").ToString & ", スケジュールNo = " & lngNo _
                                                & ", スケジュール名 = '" & uRule.Item("ルール名").ToString.Replace("'", "''") & "', 予定日 = '" & strSchedul _
                                                & "', 対応日 = '', 指定時間 = '" & uRule.Item("指定時間").ToString & "', アクションNo = " & uRule.Item("アクションNo").ToString _
                                                & ", メモ = '" & uRule.Item("メモ").ToString.Replace("'", "''") & "', 送信物件番号 = '" & strBukkenNo.Replace("'", "''") & "'" & ScheSql)
                    End If
                End If
            Else
                ' 該当スケジュール無し
                blnWrite = clsDB.UpdateData(Cn, "INSERT INTO スケジュールマスタ" & cIniString.SelectNumString & " (顧客番号, ルールNo, " _
                                        & "スケジュールNo, スケジュール名, 予定日, 対応日, 指定時間, アクションNo, メモ, 送信物件番号) VALUES (" & lngCustNo & ", " _
                                        & uRule.Item("ルールNo").ToString & ", " & lngNo & ", '" & uRule.Item("ルール名").ToString.Replace("'", "''") _
                                        & "', '" & strSchedul & "', '', '" & uRule.Item("指定時間").ToString & "', " & uRule.Item("アクションNo").ToString _
                                        & ", '" & uRule.Item("メモ").ToString.Replace("'", "''") & "(自動帯送信)', '" & strBukkenNo.Replace("'", "''") & "')")

            End If

            ' Step-mail requests are registered only for 種別 2, using the schedule number just
            ' assigned.
            If CInt(uRule.Item("種別")) = 2 Then

                Dim processDate As Date = Nothing

                ' When strSchedul is not a date, such as an empty string, processDate keeps Date's
                ' default value.
                If IsDate(strSchedul) Then

                    processDate = CDate(strSchedul)

                End If

                ' This call rethrows its errors, so the Catch below logs a step-mail failure under
                ' SaveSchedul.
                SaveRuleStepmailRequest(Cn, CInt(uRule.Item("ルールNo")), lngCustNo, lngNo, processDate)

            End If

        Catch ex As Exception
            cLog.WriteLog("【SaveSchedul】" & ex.Message)
        Finally
            If Not GetRs Is Nothing Then
                GetRs.Dispose()
                GetRs = Nothing
            End If
            If Not AllRs Is Nothing Then
                AllRs.Dispose()
                AllRs = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Opens and closes its own connection. It returns the result of clsDB.UpdateData, or False if
    ''' an exception occurs.
    ''' </summary>
    Public Function UpCustHistory(ByVal CustRow As DataRow, _
                                  ByVal strHistory As String) As Boolean

        Dim Cn As OleDbConnection
        Dim strSql As String
        Dim blnWrite As Boolean

        Cn = Nothing

        Try

            Cn = clsDB.OpenDB(False)

            ' The new entry is put in front of the stored history with a CRLF, so the newest entry
            ' is first. Quotes are doubled after joining, so the whole text is escaped.
            strSql = "UPDATE 顧客マスタ" & cIniString.SelectNumString _
                    & " SET 接客履歴 = '" & (strHistory & vbCrLf & CustRow.Item("接客履歴").ToString).Replace("'", "''") _
                    & "' WHERE 顧客番号 = " & CustRow.Item("顧客番号").ToString

            blnWrite = clsDB.UpdateData(Cn, strSql)
            ' CustRow keeps the written history, so a second entry in the same run (帯送信, then
            ' 変更送信) goes on top of the first instead of replacing it.
            CustRow.Item("接客履歴") = strHistory & vbCrLf & CustRow.Item("接客履歴").ToString

            Return blnWrite

        Catch ex As Exception
            cLog.WriteLog("【UpCustHistory】" & ex.Message)
            Return False
        Finally
            If Not Cn Is Nothing Then
                clsDB.CloseDB(Cn)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's connection. It returns True or throws; there is no False path. Every
    ''' scenario linked to the rule, not deleted and in the current 分割番号, is checked and registered
    ''' one by one.
    ''' </summary>
    Public Function SaveRuleStepmailRequest(ByVal Cn As OleDbConnection, ByVal ruleNo As Integer, ByVal customerNo As Integer, ByVal scheduleNo As Integer, ByVal scheduleDate As Date) As Boolean
        Dim searchRs As DataTable = Nothing
        Dim rtnFlg As Boolean
        cLog.WriteLog("【SaveRuleStepmailRequest】")
        Dim searchStr As String = String.Empty
        Dim scenarioId As Integer = 0
        Dim scenarioName As String = String.Empty
        Dim scenarioflg As Boolean = False
        Dim duplicateFlg As Boolean = False
        Dim startTiming As Integer = 0

        Try

            ' シナリオ取得
            searchStr = "SELECT ルールシナリオ.ルールNo,ルールシナリオ.開始時期,シナリオマスタ.* " _
                      & "FROM ルールシナリオ INNER JOIN シナリオマスタ ON ルールシナリオ.シナリオID=シナリオマスタ.シナリオID " _
                      & "WHERE シナリオマスタ.削除フラグ=False AND シナリオマスタ.分割番号=" & cIniString.SelectNum.ToString _
                      & " AND ルールシナリオ.ルールNo=" & ruleNo.ToString

            ' ルールシナリオ supplies 開始時期 per rule. シナリオマスタ.* supplies シナリオID, 重複登録, シナリオ名 and 配信フラグ,
            ' which are read below.
            searchRs = clsDB.GetDataFromSql(Cn, searchStr)

            If Not searchRs Is Nothing Then

                'シナリオマスタ登録 
                For Each row As DataRow In searchRs.Rows

                    scenarioId = CInt(row("シナリオID"))
                    duplicateFlg = CBool(row("重複登録"))

                    ' A scenario the customer is already in is skipped, depending on its delivery
                    ' state and the scenario's 重複登録 setting.
                    If Not MustSkipRuleStepmailData(Cn, customerNo, scenarioId, duplicateFlg) Then

                        scenarioName = row("シナリオ名").ToString
                        scenarioflg = CBool(row("配信フラグ"))
                        startTiming = CInt(row("開始時期"))
                        ' startTiming comes from ルールシナリオ, so the same scenario can start at a
                        ' different time for each rule.
                        SaveRuleStepmailData(Cn, ruleNo, customerNo, scheduleNo, scenarioId, scenarioflg, scenarioName, startTiming, scheduleDate)
                    End If

                Next

            End If

            rtnFlg = True

        Catch ex As Exception
            cLog.WriteLog("【SaveRuleStepmailRequest】" & ex.Message)
            Throw ex
        Finally

            If Not searchRs Is Nothing Then
                searchRs.Dispose()
                searchRs = Nothing
            End If
        End Try

        Return rtnFlg

    End Function

    ''' <summary>
    ''' Returns False when the customer has no live entry for the scenario in the current 分割番号. Only
    ''' the first matching row is looked at.
    ''' </summary>
    Private Function MustSkipRuleStepmailData(ByVal Cn As OleDbConnection, ByVal customerNo As Integer, ByVal scenarioId As Integer, ByVal duplicateflg As Boolean) As Boolean
        Dim rtnflg As Boolean
        Dim searchRs As DataTable = Nothing
        cLog.WriteLog("【MustSkipRuleStepmailData】")
        Dim searchStr As String = String.Empty

        rtnflg = False

        Try

            searchStr = "SELECT 顧客リストID,シナリオID,登録日時,開始日時,登録フラグ,ルールNo,分割番号,配信フラグ,削除フラグ FROM 配信顧客リスト WHERE 削除フラグ=False AND 分割番号=" & cIniString.SelectNum.ToString _
                      & " AND シナリオID=" & scenarioId _
                      & " AND 顧客番号=" & customerNo.ToString
            searchRs = clsDB.GetDataFromSql(Cn, searchStr)

            If Not searchRs Is Nothing AndAlso searchRs.Rows.Count > 0 Then

                ' For 配信フラグ 2, the skip depends on duplicateflg: True allows another registration
                ' and False skips. Any other 配信フラグ value on an existing entry always skips.
                If CInt(searchRs.Rows(0)("配信フラグ")) = 2 Then
                    If duplicateflg Then
                        '配信中の時は、重複配信許可の場合メール作成を行う
                    Else
                        rtnflg = True
                    End If

                Else
                    rtnflg = True
                End If

            End If

        Catch ex As Exception
            cLog.WriteLog("【MustSkipRuleStepmailData】" & ex.Message)
            ' The error is rethrown, so SaveRuleStepmailRequest stops processing its remaining
            ' scenarios.
            Throw ex

        Finally
            If Not searchRs Is Nothing Then
                searchRs.Dispose()
                searchRs = Nothing
            End If
        End Try

        Return rtnflg

    End Function

    ''' <summary>
    ''' Passes every argument straight to SaveCustomer and returns its result. Exceptions are logged
    ''' and rethrown to SaveRuleStepmailRequest.
    ''' </summary>
    Private Function SaveRuleStepmailData(ByVal Cn As OleDbConnection, ByVal ruleNo As Integer, ByVal customerNo As Integer, ByVal scheduleNo As Integer, ByVal scenarioId As Integer, ByVal scenarioflg As Boolean, ByVal scenarioName As String, ByVal startTrigger As Integer, ByVal scheduleDate As Date) As Boolean
        cLog.WriteLog("【SaveRuleStepmailData】")

        Try

            '顧客Memo作成
            If Not SaveCustomer(Cn, ruleNo, customerNo, scheduleNo, scenarioId, scenarioflg, scenarioName, startTrigger, scheduleDate) Then
                Return False
            End If

            Return True

        Catch ex As Exception
            cLog.WriteLog("【SaveRuleStepmailData】" & ex.Message)
            Throw ex
        End Try

    End Function

End Class
