' Adds a customer to a step-mail scenario in an OleDb database, builds that customer's send
' schedule, and records the scenario start in the customer's schedule memo. SaveCustomer inserts
' the customer-list row and reads its new ID with @@IDENTITY on the same connection. It passes
' that ID to SaveSchedule, which writes one planned-send row per active step, each date counted
' from the previous one by GetStepIntervalDate. SaveSchedule hands back the step count and the
' first and last send dates through ByRef arguments, and SaveCustomer passes them to
' UpdateCustScheduleMemo, which inserts or replaces a summary line in the memo. SQL is built by
' replacing %name% placeholders in text, and only the updater name and the memo are bound as
' positional ? parameters.
Imports System.Data.OleDb
Imports System.Text.RegularExpressions

Partial Public Class clsMailCreate

#Region "メンバー定義"
    Public Enum ZERO_NOTATION_TYPE
        ZERO_SHIKIKIN = 0
        ZERO_REIKIN = 1
        ZERO_HOSYOUKIN = 2
        ZERO_SHIKIBIKI = 3
        ZERO_TYUUKAI = 4
        ZERO_KOUKOKU = 5
        ZERO_TYUUSYA = 6
        ZERO_KANRIHI = 7
        ZERO_TSUBOKANRIHI = 8
        ZERO_SYOHIYOU = 9
        ZERO_CHINRYOU = 10
        ZERO_TSUBOCHINRYOU = 11
        ZERO_ELSE = 12
    End Enum

    Public Enum ErrLevel
        NoErr = 0
        DataErr = 1
        ServerErr = 2
        NoSend = 3
        PcOnly = 4
        PhOnly = 5
        ErrCellular = 6
    End Enum

    ''' <summary>
    ''' Members take consecutive values from -1, so ENUM_KEY_TITLE is 0, KEY_INDEX_MIDDLE is 25 and
    ''' KEY_INDEX_END is 43. The keys strictly between KEY_INDEX_START and KEY_INDEX_MIDDLE are 0 to
    ''' 24, and those between KEY_INDEX_MIDDLE and KEY_INDEX_END are 26 to 42.
    ''' </summary>
    Private Enum FIXED_KEY_INDEX
        KEY_INDEX_START = -1
        ENUM_KEY_TITLE
        ENUM_KEY_REQEST
        ENUM_KEY_PARTS
        ENUM_KEY_PARTS_HEADBACK_COLOR
        ENUM_KEY_PARTS_BACK_COLOR
        ENUM_KEY_REQ_HEADBACK_COLOR
        ENUM_KEY_REQ_BACK_COLOR
        ENUM_KEY_PARTS_HEADFONT_COLOR
        ENUM_KEY_PARTS_FONT_COLOR
        ENUM_KEY_REQ_HEADFONT_COLOR
        ENUM_KEY_REQ_FONT_COLOR
        ENUM_KEY_MAIL
        ENUM_KEY_BUKKENNO
        ENUM_KEY_SEND
        ENUM_KEY_SEND_FORM
        ENUM_KEY_ENSEN_HEADER
        ENUM_KEY_EKI_HEADER
        ENUM_KEY_NUM_HEADER
        ENUM_KEY_NEAR_HEADER
        ENUM_KEY_SYOUSAI_HEADER
        ENUM_KEY_SYOUSAI_LINK
        ENUM_KEY_DYN_HEADER
        ENUM_KEY_DYN_LINK
        ENUM_KEY_SMF_HEADER
        ENUM_KEY_SMF_LINK
        KEY_INDEX_MIDDLE
        ENUM_KEY_REQ_ITEM
        ENUM_KEY_REQ_RAILWAY
        ENUM_KEY_REQ_STATION
        ENUM_KEY_REQ_BUS
        ENUM_KEY_REQ_WALK
        ENUM_KEY_REQ_ADDRESS
        ENUM_KEY_REQ_PAY
        ENUM_KEY_REQ_TUBOPAY
        ENUM_KEY_REQ_KAI
        ENUM_KEY_REQ_TYPE
        ENUM_KEY_REQ_MADORI
        ENUM_KEY_REQ_AREA
        ENUM_KEY_REQ_YEARSOFOLD
        ENUM_KEY_REQ_SYOUGAKU
        ENUM_KEY_REQ_CHUUGAKU
        ENUM_KEY_REQ_WALK_HEADER
        ENUM_KEY_REQ_RANK
        KEY_INDEX_END
    End Enum

    Public Delegate Sub CustSendChangeEventHandler(ByVal CustName As String)
    Public Delegate Sub ProgressChangeEventHandler(ByVal min As Integer, ByVal max As Integer, ByVal value As Integer)
    Public Delegate Sub ProgressZeroEventHandler(ByVal CustCnt As Integer)
    Public Delegate Sub OneMailProgressChangeEventHandler(ByVal min As Integer, ByVal max As Integer, ByVal value As Integer)
    Public Delegate Sub OneMailProgressZeroEventHandler()

    Private Structure MATCH_KIBOUHTML_STRUCT
        Public lngSyubetu As Long
        Public strSyumoku As String
        Public strTrainName As String
        Public strStationName As String
        Public strPay As String
        Public strTuboPay As String
        Public strMadori As String
        Public strType As String
        Public strMenseki As String
        Public strkai As String
        Public strTikuDate As String
        Public strBusChk As String
        Public strWalk As String
        Public strDistance As String
        Public strAddress As String
        Public strRank As String
        Public strSyougaku As String
        Public strChuugaku As String
    End Structure

#End Region

    ''' <summary>
    ''' When scenarioflg is False the start date stays Nothing, so 開始日時 and every step's 送信日時 are
    ''' written as NULL and the memo is not touched. When it is True, startTrigger 0 starts on
    ''' scheduleDate and any other value starts today. Failures are logged and rethrown, and rows
    ''' already inserted are not rolled back here.
    ''' </summary>
    Private Function SaveCustomer(ByVal Cn As System.Data.OleDb.OleDbConnection, ByVal ruleNo As Integer, ByVal customerNo As Integer, ByVal scheduleNo As Integer,
                               ByVal scenarioId As Integer, ByVal scenarioflg As Boolean, ByVal scenarioName As String,
                               ByVal startTrigger As Integer, ByVal scheduleDate As Date) As Boolean

        cLog.WriteLog("【SaveCustomer】")
        Dim tempCmd As OleDbCommand = Nothing
        Dim insertsql As String = String.Empty
        Dim ret As Boolean
        Dim custlistId As Integer = 0
        Dim startdate As Date = Nothing
        Dim isstartdate As Boolean = False
        Dim tempCmd2 As OleDbCommand = Nothing
        Dim maxCnt As Integer
        Dim firstDate As Date
        Dim lastDate As Date

        Try

            If scenarioflg = True Then
                If startTrigger = 0 Then
                    startdate = scheduleDate
                Else
                    startdate = Date.Today
                End If
                isstartdate = True
            End If
            tempCmd = Cn.CreateCommand
            tempCmd.CommandType = CommandType.Text
            ' Placeholders wrapped in # form date literals. For a missing start date, the
            ' replacement below removes the # marks together with the placeholder, so the SQL
            ' reads NULL rather than #NULL#.
            insertsql = "INSERT INTO 配信顧客リスト (顧客番号,シナリオID,登録日時,開始日時,登録フラグ,ルールNo,配信フラグ,削除フラグ,メモ,分割番号,更新日時,更新者) VALUES (%顧客番号%,%シナリオID%,#%登録日時%#,#%開始日時%#,%登録フラグ%,%ルールNo%,%配信フラグ%,%削除フラグ%,'%メモ%',%分割番号%,#%更新日時%#,'%更新者%')"
            insertsql = Replace(insertsql, "%顧客番号%", customerNo.ToString)
            insertsql = Replace(insertsql, "%シナリオID%", scenarioId.ToString)
            ' Registration keeps only the day, while 更新日時 keeps the time. The invariant format
            ' info keeps the slashes whatever the machine's date settings are.
            insertsql = Replace(insertsql, "%登録日時%", Date.Now.ToString("yyyy/MM/dd", System.Globalization.DateTimeFormatInfo.InvariantInfo))
            If isstartdate = True Then
                insertsql = Replace(insertsql, "%開始日時%", startdate.ToString("yyyy/MM/dd", System.Globalization.DateTimeFormatInfo.InvariantInfo))
            Else
                insertsql = Replace(insertsql, "#%開始日時%#", "NULL")
            End If
            insertsql = Replace(insertsql, "%登録フラグ%", "1")
            insertsql = Replace(insertsql, "%ルールNo%", ruleNo.ToString)
            insertsql = Replace(insertsql, "%配信フラグ%", "1")
            insertsql = Replace(insertsql, "%削除フラグ%", "False")
            insertsql = Replace(insertsql, "%メモ%", String.Empty)
            insertsql = Replace(insertsql, "%分割番号%", cIniString.SelectNum.ToString)
            insertsql = Replace(insertsql, "%更新日時%", Date.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo))
            ' The quotes go with the placeholder, leaving one positional ? that OleDb binds by
            ' order to the parameter added below; the parameter's name plays no part in the
            ' binding.
            insertsql = Replace(insertsql, "'%更新者%'", "?")

            tempCmd.CommandText = insertsql
            tempCmd.Parameters.AddWithValue("@更新者", cIniString.UniqueName)
            tempCmd.ExecuteNonQuery()

            tempCmd2 = Cn.CreateCommand
            tempCmd2.CommandType = CommandType.Text
            ' @@IDENTITY gives the last autonumber created on this connection, so it must run on
            ' Cn right after the insert to return the new customer-list ID.
            tempCmd2.CommandText = "SELECT @@IDENTITY"
            custlistId = tempCmd2.ExecuteScalar()
            ' maxCnt, firstDate and lastDate start at their defaults, and SaveSchedule fills them
            ' only when a real start date was passed.
            Call SaveSchedule(Cn, scenarioId, custlistId, startdate, maxCnt, firstDate, lastDate)

            'メモ更新
            If IsDate(startdate) = True AndAlso startdate > Nothing Then
                ' Reached only when a start date exists, that is when scenarioflg was True. If the
                ' scenario has no active steps, maxCnt is still 0 and both dates keep their
                ' default values in the memo text.
                Call UpdateCustScheduleMemo(Cn, ruleNo, customerNo, scheduleNo, scenarioName, maxCnt, firstDate, lastDate)
            End If

            ret = True
        Catch ex As Exception
            cLog.WriteLog("【SaveCustomer】" & ex.Message)
            Throw ex
        Finally
            If tempCmd IsNot Nothing Then
                tempCmd.Dispose()
            End If
            If tempCmd2 IsNot Nothing Then
                tempCmd2.Dispose()
            End If
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Writes one 配信予定リスト row per undeleted step, in ステップNo order, with シリアルNo counting 1, 2, 3
    ''' along that order. Intervals accumulate because each one is measured from the previous step's
    ''' date. Example: start day D, step 1 at interval 1 day and hour 10 gives D+1 10:00; step 2 at
    ''' interval 3 days and hour 9 gives D+4 09:00, since the time is dropped before adding.
    ''' </summary>
    Private Function SaveSchedule(ByVal Cn As System.Data.OleDb.OleDbConnection, ByVal scenarioId As Integer, ByVal custlistId As Integer, ByVal srcDate As Date, ByRef maxCnt As Integer, ByRef firstDate As Date, ByRef lastDate As Date) As Boolean

        cLog.WriteLog("【SaveSchedule】")
        Dim tempCmd As OleDbCommand = Nothing
        Dim tempTable As DataTable = Nothing
        Dim ret As Boolean
        Dim sql As String = String.Empty
        Dim serialNo As Integer = 1
        Dim sendDate As Date
        Dim rsRecord As DataRow
        Dim stepNo As Integer = 0
        Dim stepInterval As Integer = 0
        Dim stepUnit As Integer = 0
        Dim sendHour As Integer = 0
        Dim isfirstcheck As Boolean = False
        Try
            isfirstcheck = False
            ' A Date equal to Nothing is the minimum value, so this is True only for a real start
            ' date; otherwise every send date is written as NULL.
            If IsDate(srcDate) = True And srcDate > Nothing Then
                isfirstcheck = True
            End If
            serialNo = 1
            sql = "SELECT * FROM ステップマスタ WHERE 削除フラグ = False AND シナリオID=" & scenarioId.ToString & " ORDER BY ステップNo"
            tempTable = clsDB.GetDataFromSql(Cn, sql)
            If tempTable IsNot Nothing AndAlso tempTable.Rows.Count > 0 Then
                tempCmd = Cn.CreateCommand
                tempCmd.CommandType = CommandType.Text
                For Each rsRecord In tempTable.Rows
                    stepNo = rsRecord("ステップNo")
                    stepInterval = rsRecord("間隔")
                    stepUnit = rsRecord("間隔単位")
                    sendHour = rsRecord("配信時間")
                    '間隔から日付を計算
                    sendDate = GetStepIntervalDate(srcDate, stepInterval, stepUnit, sendHour)
                    sql = "INSERT INTO 配信予定リスト (顧客リストID,シリアルNo,ステップNo,送信日時,送信済フラグ,分割番号,更新日時,更新者) VALUES (%顧客リストID%,%シリアルNo%,%ステップNo%,#%送信日時%#,FALSE,%分割番号%,#%更新日時%#,'%更新者%')"
                    sql = Replace(sql, "%顧客リストID%", custlistId.ToString)
                    sql = Replace(sql, "%シリアルNo%", serialNo.ToString)
                    sql = Replace(sql, "%ステップNo%", stepNo.ToString)
                    If isfirstcheck = True Then
                        sql = Replace(sql, "%送信日時%", sendDate.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo))
                    Else
                        sql = Replace(sql, "#%送信日時%#", "NULL")
                    End If
                    sql = Replace(sql, "%分割番号%", cIniString.SelectNum.ToString)
                    sql = Replace(sql, "%更新日時%", Date.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo))
                    sql = Replace(sql, "'%更新者%'", "?")

                    tempCmd.CommandText = sql
                    ' The command is reused for every step, so the previous row's parameter is
                    ' cleared; otherwise one more parameter would be added on each row.
                    tempCmd.Parameters.Clear()
                    tempCmd.Parameters.AddWithValue("@更新者", cIniString.UniqueName)
                    tempCmd.ExecuteNonQuery()

                    'メモ用
                    If isfirstcheck = True Then
                        ' firstDate comes from the first inserted row only, while lastDate is
                        ' overwritten on every row and ends at the last step's date.
                        If serialNo = 1 Then
                            firstDate = sendDate
                        End If
                        lastDate = sendDate
                        ' The number of step rows inserted so far, shown in the memo as the step
                        ' total.
                        maxCnt = serialNo
                    End If

                    ' Chains the steps: the next interval is measured from this step's send date.
                    srcDate = sendDate
                    serialNo = serialNo + 1
                Next
            End If
            ret = True
        Catch ex As Exception
            cLog.WriteLog("【SaveSchedule】" & ex.Message)
            Throw ex
        Finally
            If tempCmd IsNot Nothing Then
                tempCmd.Dispose()
            End If
            If tempTable IsNot Nothing Then
                tempTable.Dispose()
                tempTable = Nothing
            End If
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' stepUnit is the unit code of the interval: 0 day, 1 week, 2 month, 3 year.
    ''' </summary>
    Public Function GetStepIntervalDate(ByVal srcDate As Date, ByVal stepInterval As Integer, ByVal stepUnit As Integer, ByVal sendHour As Integer) As Date
        ' Only the codes 0 to 3 set an interval string; any other code leaves it empty.
        Dim unitVal As String
        unitVal = String.Empty

        Select Case stepUnit
            Case 0
                '日
                unitVal = "d"
            Case 1
                '週
                unitVal = "ww"
            Case 2
                '月
                unitVal = "m"
            Case 3
                '年
                unitVal = "yyyy"
        End Select
        ' Formatting srcDate as a date-only string drops its time. DateAdd turns the string back
        ' into a Date, adds the interval, and then adds sendHour hours from midnight. Example: day
        ' D at 15:30 with interval 2, unit 1 and sendHour 8 gives D+14 at 08:00. Adding months
        ' moves to the month's last day when the target month is shorter.
        Return DateAdd("h", sendHour, DateAdd(unitVal, stepInterval, Format(srcDate, "yyyy/MM/dd")))
    End Function
    ''' <summary>
    ''' Puts a one-line summary of the started scenario into one schedule row's memo. With
    ''' scheduleNo above 0 that exact schedule is used; with 0 the rows come back highest スケジュールNo
    ''' first, and the first row's number is taken. If no row matches, nothing is written and the
    ''' function still returns True.
    ''' </summary>
    Public Function UpdateCustScheduleMemo(ByVal Cn As System.Data.OleDb.OleDbConnection, ByVal ruleNo As Integer, ByVal customerNo As Integer, ByVal scheduleNo As Integer, ByVal scenarioName As String, ByVal maxCnt As Integer, ByVal firstDate As Date, ByVal lastDate As Date) As Boolean

        cLog.WriteLog("【UpdateCustScheduleMemo】")
        Dim tempTable As DataTable = Nothing
        Dim tempCmd2 As OleDbCommand = Nothing
        Dim sdlsql As String = String.Empty
        Dim ret As Boolean
        Dim updsql As String = String.Empty
        Dim changestring As String = String.Empty
        Dim addstring As String = String.Empty
        Dim reg As Regex
        Dim strTemp As String = String.Empty

        changestring = "ステップメール「" & scenarioName & "」の配信を開始"
        strTemp = String.Empty
        addstring = String.Empty
        Try
            addstring = changestring & "（計 " & maxCnt & "回 " & Format(firstDate, "yyyy/MM/dd") & "～" & Format(lastDate, "yyyy/MM/dd") & "）"
            sdlsql = "SELECT スケジュールNo,メモ FROM スケジュールマスタ%num% WHERE ルールNo=" & ruleNo & " AND 顧客番号=" & customerNo
            If scheduleNo > 0 Then
                sdlsql = sdlsql & " AND スケジュールNo=" & scheduleNo
            Else
                sdlsql = sdlsql & " ORDER BY スケジュールNo DESC"
            End If

            ' The table name is completed with cIniString.SelectNumString, the same way as in the
            ' update below, so both statements reach the same table.
            sdlsql = Replace(sdlsql, "%num%", cIniString.SelectNumString)

            tempTable = clsDB.GetDataFromSql(Cn, sdlsql)
            If tempTable IsNot Nothing AndAlso tempTable.Rows.Count > 0 Then
                If scheduleNo = 0 Then
                    scheduleNo = tempTable.Rows(0)("スケジュールNo")
                End If
                strTemp = Trim(tempTable.Rows(0)("メモ").ToString)
                If strTemp <> "" Then
                    ' Matches an earlier summary line for this scenario, from an optional
                    ' preceding line break to the end of the line, so a repeated start replaces
                    ' that line instead of adding another. Regex.Escape keeps characters such as
                    ' parentheses in the scenario name literal. Example: "A" + CRLF + old summary
                    ' becomes "A" + CRLF + new summary + CRLF.
                    reg = New Regex("(\r?\n?" & Regex.Escape(changestring) & ".*\n?)", RegexOptions.IgnoreCase)
                    If reg.IsMatch(strTemp) = True Then
                        strTemp = reg.Replace(strTemp, vbCrLf & addstring & vbCrLf)
                    Else
                        ' With no earlier line for this scenario, the summary is appended on its
                        ' own line after the existing memo text.
                        strTemp = strTemp & vbCrLf & addstring & vbCrLf
                    End If
                Else
                    strTemp = addstring & vbCrLf
                End If
                tempCmd2 = Cn.CreateCommand
                tempCmd2.CommandType = CommandType.Text
                updsql = "UPDATE スケジュールマスタ%num% SET メモ=? WHERE ルールNo=" & ruleNo & " AND 顧客番号=" & customerNo & " AND スケジュールNo=" & scheduleNo
                updsql = Replace(updsql, "%num%", cIniString.SelectNumString)
                tempCmd2.CommandText = updsql
                ' The whole memo goes in as the single ? parameter, so quotes in the scenario name
                ' or memo text need no doubling in the SQL.
                tempCmd2.Parameters.AddWithValue("@メモ", strTemp)
                tempCmd2.ExecuteNonQuery()
            End If
            ret = True
        Catch ex As Exception
            cLog.WriteLog("【UpdateCustScheduleMemo】" & ex.Message)
            Throw ex
        Finally
            If tempCmd2 IsNot Nothing Then
                tempCmd2.Dispose()
            End If
            If tempTable IsNot Nothing Then
                tempTable.Dispose()
                tempTable = Nothing
            End If
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Formats a date as a Japanese era name, a two-digit year within the era, and 年. For example,
    ''' the third year of an era comes out as the era name followed by 03年.
    ''' </summary>
    Private Function ConvWareki(ByVal arg As Date) As String

        Dim culture As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("ja-JP", True)

        ' Needed because ja-JP uses the Gregorian calendar by default, and under that calendar gg
        ' would not give the era name.
        culture.DateTimeFormat.Calendar = New System.Globalization.JapaneseCalendar()
        ' 和暦年
        Return arg.ToString("ggyy年", culture)
    End Function

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only sets disposedValue; the disposing branch is empty, so later calls change nothing.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Visual Basic によるこのコードは、破棄可能なパターンを正しく実装するために追加されました。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを修正するには、Dispose(ByVal disposing As Boolean) を上に記述します。
        Me.Dispose(True)
        ' Skips finalization for this object, since Dispose has already run.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
