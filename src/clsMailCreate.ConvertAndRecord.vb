' Turns property, customer and rule records into display strings for outgoing mail, and records
' what was sent. Formatting helpers read lookup tables held by cSendData and settings from
' cIniString.Config. Database methods that open their own connection with OpenDB(False) close it
' with CloseDB in Finally. They run one statement per row through UpdateData or read rows through
' GetData or GetDataFromSql, and table names carry the cIniString.SelectNumString suffix.
' SchedulRequest expands matching rule-master rows into customer schedules through
' MakeCustSchedul.
Imports System.Data.OleDb
Imports Dart.PowerTCP.SecureMail

Partial Public Class clsMailCreate


    ''' <summary>
    ''' Builds one road description from the first row only, reading the columns whose names end in
    ''' No (No=1 reads 接道方向1, 幅員1 and so on). For example, direction 南, width 4, kind 公道, empty 位置指定
    ''' and frontage 10 give "南 4m(幅員) 公道 10m(接面)". It returns "---" when every part is empty.
    ''' </summary>
    Private Function GetRoad(ByRef Dt As DataTable, No As Integer) As String '道路関連文字列の作成

        Dim strTemp As String
        Dim strDirection As String = ""
        Dim strMenen As String = ""
        Dim strShubetu As String = ""
        Dim strIchiShitei As String = ""
        Dim strSessyu As String = ""

        With Dt.Rows(0)
            strDirection = IIf(.Item("接道方向" & No).ToString <> "", .Item("接道方向" & No).ToString & " ", "").ToString
            ' A width of zero or less leaves its part out. The same test applies to 接面 below.
            strMenen = IIf(CInt(.Item("幅員" & No)) > 0, .Item("幅員" & No).ToString & "m(幅員) ", "").ToString
            strShubetu = IIf(.Item("接道種別" & No).ToString <> "", .Item("接道種別" & No).ToString & " ", "").ToString
            ' 位置指定 is shown only after a road kind, so a designation with no kind is dropped.
            If strShubetu = "" Then
                strIchiShitei = ""
            Else
                strIchiShitei = IIf(.Item("位置指定" & No).ToString <> "", "位置指定" & .Item("位置指定" & No).ToString & " ", "").ToString
            End If
            strSessyu = IIf(CInt(.Item("接面" & No)) > 0, .Item("接面" & No).ToString & "m(接面)", "").ToString
        End With

        strTemp = strDirection & strMenen & strShubetu & strIchiShitei & strSessyu

        Return IIf(strTemp <> "", strTemp, "---").ToString

    End Function

    ''' <summary>
    ''' Reads the newest price history row for the property, ordering by ID descending, and formats
    ''' its 金額変更前 with thousands separators plus its unit. For example, 85000 with 円 becomes
    ''' "85,000円". It returns "---" when there are no rows or on any exception.
    ''' </summary>
    Private Function GetbeforePay(Cn As OleDbConnection, BukkenNo As String) As String
        '賃料変更前の文字列生成

        Dim Dt As DataTable = Nothing

        Try
            Dt = GetData(Cn, "価格履歴マスタ WHERE 物件No=" & BukkenNo & " ORDER BY ID DESC")
            If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then
                ' Val reads only the leading numeric part, so non-numeric text formats as "0"
                ' followed by the unit.
                Return Format(CInt(Val(Dt.Rows(0).Item("金額変更前").ToString)), "###,##0") & Dt.Rows(0).Item("単位").ToString
            Else
                Return "---"
            End If

        Catch ex As Exception
            cLog.WriteLog("【GetbeforeKakaku】" & ex.Message)
            Return "---"
        Finally
            ' Runs on every return path, so the table is disposed even after an early Return.
            If Dt IsNot Nothing Then
                Dt.Dispose()
                Dt = Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' Expects a four-digit year, then one separator, then the month, as in "2020/03" → "令和02年03月".
    ''' Empty input returns "". Input of four characters or fewer leaves the month at 0, so "1985"
    ''' gives "昭和60年" with no month part.
    ''' </summary>
    Private Function TikuADDateKanjiConv(ByVal strTikuDate As String) As String
        '西暦の築年月を変換する

        Dim strRet As String = ""
        Dim intYear As Integer
        Dim intNen As Integer
        Dim intGetu As Integer

        If strTikuDate <> "" Then
            intYear = Left(strTikuDate, 4)
            ' Years up to 1988 count from 1925, up to 2018 from 1988 and later years from 2018, so
            ' 1985 becomes 昭和60, 1995 平成07 and 2020 令和02; the "00" format pads to two digits.
            If intYear <= 1988 Then
                strRet = "昭和"
                intNen = intYear - 1925
            ElseIf intYear <= 2018 Then
                strRet = "平成"
                intNen = intYear - 1988
            Else
                strRet = "令和"
                intNen = intYear - 2018
            End If

            If Len(strTikuDate) >= 5 Then
                ' Takes every character after the fifth, so "2020/3" yields 3 and "1995/11" yields
                ' 11.
                intGetu = Right(strTikuDate, Len(strTikuDate) - 5)
            End If

            strRet = strRet & Format(intNen, "00") & "年" & IIf(intGetu > 0, Format(intGetu, "00") & "月", "").ToString

        End If

        Return strRet

    End Function

    ''' <summary>
    ''' Expects an era letter, a two-digit year in positions 2–3 and a month in positions 5–6, as in
    ''' "H07/04" → "平成07年04月". A month of "00" drops the month part. Only S and H map to an era
    ''' name; any other letter leaves the prefix empty.
    ''' </summary>
    Private Function TikuDateKanjiConv(ByVal strTikuDate As String) As String
        '漢字の築年月を変換する

        Dim strRet As String

        strRet = ""

        If strTikuDate <> "" Then
            Select Case Left(strTikuDate, 1)
                Case "S"
                    strRet = "昭和"
                Case "H"
                    strRet = "平成"
            End Select

            strRet = strRet & Format(Mid(strTikuDate, 2, 2), "") & "年" & IIf(Mid(strTikuDate, 5, 2) <> "00", Format(Mid(strTikuDate, 5, 2), "") & "月", "").ToString

        Else
            ' For an empty date, the text comes from the configured setting when intTikunenNoInput
            ' is 1, and is "---" otherwise.
            If cIniString.Config.intTikunenNoInput = 1 Then
                strRet = cIniString.Config.strTikunenNoInput    '未入力
            Else
                strRet = "---"  '未入力
            End If

        End If

        Return strRet

    End Function

    Private Function DetailPageFolder(ByVal BukkenNo As Long) As String

        ' Integer division groups properties into blocks of 5000, so 12345 gives "2" and 4999
        ' gives "0". The Long is converted implicitly to the String return.
        Return BukkenNo \ 5000

    End Function

    Private Function DaysGetSeason(ByVal strDay As String) As String

        Dim strRet As String

        ' Days 1–10 give 上旬, 11–20 give 中旬 and anything higher gives 下旬; for example, "15" gives
        ' 中旬. CInt throws on non-numeric text.
        If CInt(strDay) <= 10 Then
            strRet = "上旬"
        ElseIf CInt(strDay) <= 20 Then
            strRet = "中旬"
        Else
            strRet = "下旬"
        End If

        Return strRet

    End Function

    ''' <summary>
    ''' For a non-parking kind, the code is two flags: the first is land and the second is building.
    ''' So "11" gives "land･building", "10" gives land only, "01" gives building only, and "00" or
    ''' any other code gives "". For parking, it returns 駐車場 only when blnParking is set.
    ''' </summary>
    Private Function GetStrSyumoku(intSyubetu As Integer, strSyumokuCode As String, Optional blnParking As Boolean = False) As String
        Dim strTochi As String = ""
        Dim strTatemono As String = ""
        Dim strSyumoku As String = ""
        Dim drs As DataRow() = Nothing

        Select Case intSyubetu
            Case Is <> P_PARKING
                ' Sorting by 表示順 fixes the roles: the first row supplies the land name and the
                ' second the building name.
                drs = cSendData.DtSyumoku.Select("種別 = " & intSyubetu, "表示順 ASC")
                If drs IsNot Nothing AndAlso drs.Length > 0 Then
                    strTochi = drs(0).Item("名称").ToString
                    strTatemono = drs(1).Item("名称").ToString
                End If

                Select Case strSyumokuCode
                    Case "00"
                        strSyumoku = ""
                    Case "01"
                        strSyumoku = strTatemono
                    Case "10"
                        strSyumoku = strTochi
                    Case "11"
                        strSyumoku = strTochi & "･" & strTatemono
                End Select

            Case P_PARKING
                If blnParking Then
                    strSyumoku = "駐車場"
                End If

        End Select

        Return strSyumoku

    End Function


    Private Function ConvMadori(ByVal MadoriNum As Integer) As String
        Dim intRoom As Integer
        Dim intMadori As Integer
        Dim strRet As String = ""
        Dim drTemp As DataRow()

        drTemp = Nothing

        ' Digits above the last two give the room count plus one. For example, 305 gives 3+1=4
        ' rooms and layout number 5, so the result is "4" followed by the 間取 for 5. Values below
        ' 100 count as one room.
        If MadoriNum.ToString.Length > 2 Then
            intRoom = CInt(MadoriNum.ToString.Substring(0, MadoriNum.ToString.Length - 2)) + 1
        Else
            intRoom = 1
        End If

        intMadori = MadoriNum Mod 100

        drTemp = cSendData.DtMadori.Select("間取番号 = " & intMadori)

        ' An unknown layout number returns "".
        If drTemp IsNot Nothing AndAlso drTemp.Length > 0 Then
            strRet = intRoom & drTemp(0).Item("間取").ToString
        End If

        Return strRet

    End Function

    Private Function ConvTuboMenseki(ByVal strMenseki As String) As String '坪数に合わせたタグに変更する

        ' Converts square metres to tsubo by multiplying by FUJITUBO, then truncates to two
        ' decimals. Non-numeric input becomes 0 through Val.
        Return VBVarOmit(Val(strMenseki) * FUJITUBO, 2)

    End Function

    ''' <summary>
    ''' Truncates toward zero to nPos decimals rather than rounding, and returns whole numbers
    ''' unchanged. For example, 12.3456 with nPos 2 becomes 1234.56, Fix gives 1234, and dividing
    ''' gives 12.34. Likewise -1.239 gives -1.23.
    ''' </summary>
    Private Function VBVarOmit(vValue As Double, nPos As Int64) As String

        Dim fRet As String

        Try
            If IsNumeric(vValue) = True Then
                If Val(vValue) = Fix(Val(vValue)) Then
                    fRet = vValue.ToString
                Else
                    '小数点の場合、カットする桁より１つ上の桁があれば、変換を行う
                    fRet = (Convert.ToDouble(Fix(CDec(vValue * (10 ^ nPos)))) / (10 ^ nPos)).ToString
                End If
            Else
                fRet = vValue.ToString
            End If

            Return fRet


        Catch ex As Exception
            ' On any conversion error, the untruncated value is returned as text.
            cLog.WriteLog("【KBreadSet】" & ex.Message)
            Return vValue.ToString
        End Try

    End Function

    Private Function FuncSpace(arg As String) As String
        Dim strTemp As String
        strTemp = ""
        If Trim(arg) = "" Then
            ' Blank or whitespace-only input becomes a single full-width space (U+3000), so the
            ' output field is never empty.
            strTemp = ChrW(&H3000)
        Else
            strTemp = arg
        End If
        Return strTemp
    End Function

    ''' <summary>
    ''' Combines floor, upper floor and building height, where 0 means absent. For example: 3,0,0 →
    ''' "3階"; 3,5,0 → "3～5階"; 0,0,10 → "10階建"; 3,0,10 → "3／10"; 3,5,10 → "3～5／10". All zero gives a
    ''' full-width space, and 0,5,0 gives "～5階".
    ''' </summary>
    Public Function KaiStrMake(ByVal Kai As Integer, ByVal Kaimade As Integer, ByVal Kaidate As Integer) As String

        Dim strDetail As String
        Dim strKai As String
        Dim strKaimade As String
        Dim strKaidate As String

        strKai = FlrNumChng(Kai)
        strKaimade = FlrNumChng(Kaimade)
        strKaidate = FlrNumChng(Kaidate)
        strDetail = ChrW(&H3000)

        If strKai = "" And strKaimade = "" And strKaidate = "" Then
            strDetail = ChrW(&H3000)
        Else
            If strKaidate = "" Then
                If strKaimade = "" Then
                    strDetail = strKai & "階"
                Else
                    strDetail = strKai & "～" & strKaimade & "階"
                End If
            ElseIf strKai = "" Then
                strDetail = strKaidate & "階建"
            ElseIf strKaimade = "" Then
                strDetail = strKai & "／" & strKaidate
            Else
                strDetail = strKai & "～" & strKaimade & "／" & strKaidate
            End If
        End If

        Return strDetail

    End Function

    Public Function FlrNumChng(ByVal FlrNum As Integer) As String

        Dim strRet As String
        strRet = ""

        If FlrNum = 0 Then
            strRet = ""
        ElseIf Left(FlrNum.ToString, 1) = "-" Then
            strRet = "B" & CInt(FlrNum.ToString.Substring(1)).ToString
        Else
            strRet = FlrNum
        End If

        Return strRet

    End Function

    ''' <summary>
    ''' Negative amounts give "". Zero gives the configured zero wording for DataType, or "-" when
    ''' that wording is off. Positive amounts give "12,000円", or "￥12,000" in HP mode.
    ''' </summary>
    Public Function ReturnZeroOrNothing(ByVal intData As Integer, strFieldName As String, Optional ByVal blnHpMode As Boolean = False, Optional ByVal DataType As ZERO_NOTATION_TYPE = ZERO_NOTATION_TYPE.ZERO_ELSE) As String

        Dim strData As String

        If intData < 0 Then
            strData = ""
        ElseIf intData = 0 Then
            strData = ReturnZeroNotathion(DataType, "-")
        Else
            If blnHpMode = False Then
                strData = Format(intData, "###,##0") & "円"
            Else
                strData = "￥" & Format(intData, "###,##0")
            End If
        End If

        Return strData

    End Function

    ''' <summary>
    ''' Each type selects an on/off setting and a replacement text from configuration. When the
    ''' setting is 0, the caller's Data (default "") is returned; otherwise the configured text is.
    ''' ZERO_ELSE, and any type not listed, always return Data.
    ''' </summary>
    Public Function ReturnZeroNotathion(ByVal DataType As ZERO_NOTATION_TYPE, Optional ByVal Data As String = "") As String

        Dim intZeroTo As Integer
        Dim strZeroValue As String
        Dim strData As String

        strData = ""
        strZeroValue = ""

        Select Case DataType
            Case ZERO_NOTATION_TYPE.ZERO_SHIKIKIN
                intZeroTo = cIniString.Config.intShikikinZero
                strZeroValue = cIniString.Config.strShikikinZero
            Case ZERO_NOTATION_TYPE.ZERO_REIKIN
                intZeroTo = cIniString.Config.intReikinZero
                strZeroValue = cIniString.Config.strReikinZero
            Case ZERO_NOTATION_TYPE.ZERO_HOSYOUKIN
                intZeroTo = cIniString.Config.intHosyoukinZero
                strZeroValue = cIniString.Config.strHosyoukinZero
            Case ZERO_NOTATION_TYPE.ZERO_SHIKIBIKI
                intZeroTo = cIniString.Config.intShikibkiZero
                strZeroValue = cIniString.Config.strShikibkiZero
            Case ZERO_NOTATION_TYPE.ZERO_TYUUKAI
                intZeroTo = cIniString.Config.intTyuukaiZero
                strZeroValue = cIniString.Config.strTyuukaiZero
            Case ZERO_NOTATION_TYPE.ZERO_KOUKOKU
                intZeroTo = cIniString.Config.intKoukokuZero
                strZeroValue = cIniString.Config.strKoukokuZero
            Case ZERO_NOTATION_TYPE.ZERO_TYUUSYA
                intZeroTo = cIniString.Config.intTyuusyaZero
                strZeroValue = cIniString.Config.strTyuusyaZero
            Case ZERO_NOTATION_TYPE.ZERO_KANRIHI
                intZeroTo = cIniString.Config.intKanrihiZero
                strZeroValue = cIniString.Config.strKanrihiZero
            Case ZERO_NOTATION_TYPE.ZERO_TSUBOKANRIHI
                intZeroTo = cIniString.Config.intTsuboKanrihiZero
                strZeroValue = cIniString.Config.strTsuboKanrihiZero
            Case ZERO_NOTATION_TYPE.ZERO_SYOHIYOU
                intZeroTo = cIniString.Config.intSyohiyouZero
                strZeroValue = cIniString.Config.strSyohiyouZero
            Case ZERO_NOTATION_TYPE.ZERO_CHINRYOU
                '固定で、「応相談表記」にする
                intZeroTo = 1
                strZeroValue = cIniString.Config.ChangingChinryo
            Case ZERO_NOTATION_TYPE.ZERO_TSUBOCHINRYOU
                '固定で、「応相談表記」にする
                intZeroTo = 1
                strZeroValue = cIniString.Config.ChangingTuboChinryo
            Case ZERO_NOTATION_TYPE.ZERO_ELSE
                intZeroTo = 0
        End Select

        If intZeroTo = 0 Then
            strData = Data
        Else
            strData = strZeroValue
        End If

        Return strData

    End Function

    Public Function StringToBool(arg As String) As Boolean
        Dim ret As Boolean
        ' Blank input is False. CBool accepts text such as "True"/"False" and numeric strings,
        ' where non-zero is True; text it cannot convert is caught and also yields False.
        If Trim(arg) <> "" Then
            Try
                ret = CBool(arg)
            Catch ex As Exception
                ret = False
            End Try
        Else
            ret = False
        End If
        Return ret
    End Function

    Private Sub SendCust_Update(ByVal CustRow As DataRow)

        Dim Cn As OleDbConnection

        Dim strSQL As String
        Dim Ret As Boolean
        Dim dtmNow As DateTime = Now

        Cn = Nothing


        Try
            Cn = OpenDB(False)
            ' Stamps today's date as yyyy/MM/dd into the customer's last-send date. Errors are
            ' logged and rethrown, so callers see the failure; the connection is still closed.
            strSQL = "UPDATE 顧客マスタ" & cIniString.SelectNumString & " SET 最終帯送信日 = '" & Format(dtmNow, "yyyy/MM/dd") & "' WHERE 顧客番号 = " & CustRow.Item("顧客番号").ToString
            Ret = UpdateData(Cn, strSQL)

        Catch ex As Exception
            cLog.WriteLog("【SendCust_Update】" & ex.Message)
            Throw
        Finally
            If Cn IsNot Nothing Then CloseDB(Cn)
        End Try

    End Sub

    Private Sub SendDatabase_AddWrite(ByVal CustRow As DataRow, ByVal DtEstate As DataTable)
        Dim Cn As OleDbConnection
        Dim i As Integer
        Dim Ret As Boolean
        Dim strSQL As String
        Dim dtmNow As DateTime = Now

        Cn = Nothing


        Try
            Cn = OpenDB(False)
            ' Inserts one 送信済みリスト row per property row, all on the same connection. Single quotes
            ' in text values are doubled to keep the SQL literals intact.
            For i = 0 To DtEstate.Rows.Count - 1

                ' Area and rent get "㎡" and "円" appended as text. ランク is fixed at '', 案内 at False,
                ' and 帯送信 gets today as yy/MM/dd.
                strSQL = "INSERT INTO 送信済みリスト" & cIniString.SelectNumString & " (顧客番号, 顧客コード, 氏名, 物件番号, 物件コード, 物件名, 希望番号, 物件種別, 住所1, 面積, 賃料, 業者名, 業者Tel, 特色, ランク, 案内, 帯送信, 和暦築年月, 西暦築年月, 小学校区, 中学校区, オーナー名, オーナーTel, 評価点) " & _
                         "VALUES (" & CustRow.Item("顧客番号").ToString & ", " & _
                                       "'" & Replace(CustRow.Item("顧客コード").ToString(), "'", "''") & "', " & _
                                       "'" & Replace(CustRow.Item("氏名").ToString(), "'", "''") & "', " & _
                                       "" & DtEstate.Rows(i).Item("物件番号").ToString() & ", " & _
                                       "'" & Replace(DtEstate.Rows(i).Item("物件コード").ToString(), "'", "''") & "', " & _
                                       "'" & Replace(DtEstate.Rows(i).Item("物件名").ToString(), "'", "''") & "', " & _
                                       "" & DtEstate.Rows(i).Item("希望番号").ToString() & ", " & _
                                       "" & DtEstate.Rows(i).Item("種別").ToString() & ", " & _
                                       "'" & Replace(DtEstate.Rows(i).Item("住所1").ToString(), "'", "''") & "', " & _
                                       "'" & Replace(DtEstate.Rows(i).Item("面積㎡").ToString(), "'", "''") & "㎡', " & _
                                       "'" & Replace(DtEstate.Rows(i).Item("賃料").ToString(), "'", "''") & "円', " & _
                                       "'" & Replace(DtEstate.Rows(i).Item("元付業者名").ToString(), "'", "''") & "', " & _
                                       "'" & Replace(DtEstate.Rows(i).Item("元付業者Tel").ToString(), "'", "''") & "', " & _
                                       "'" & Replace(DtEstate.Rows(i).Item("特色").ToString(), "'", "''") & "', " & _
                                       "'', " & _
                                       "False, " & _
                                       "'" & Format(dtmNow, "yy/MM/dd") & "', " & _
                                       "'" & Replace(DtEstate.Rows(i).Item("和暦築年月").ToString(), "'", "''") & "', " & _
                                       "'" & Replace(DtEstate.Rows(i).Item("西暦築年月").ToString(), "'", "''") & "', " & _
                                       "'" & Replace(DtEstate.Rows(i).Item("小学校区").ToString(), "'", "''") & "', " & _
                                       "'" & Replace(DtEstate.Rows(i).Item("中学校区").ToString(), "'", "''") & "', " & _
                                       "'" & Replace(DtEstate.Rows(i).Item("オーナー名").ToString(), "'", "''") & "', " & _
                                       "'" & Replace(DtEstate.Rows(i).Item("オーナーTel").ToString(), "'", "''") & "'," & _
                                       DtEstate.Rows(i).Item("評価点").ToString() & ")"

                Ret = UpdateData(Cn, strSQL)

            Next

        Catch ex As Exception
            ' Insert errors are logged here and not rethrown, so the caller is not told that a row
            ' failed.
            cLog.WriteLog("【SendDatabase_AddWrite】" & ex.Message)
        Finally
            If Cn IsNot Nothing Then CloseDB(Cn)
        End Try

    End Sub

    Private Sub SendDatabase_EditWrite(ByVal CustRow As DataRow, ByVal DtEstate As DataTable, ByVal intEditAction As Integer)

        Dim Cn As OleDbConnection
        Dim i As Integer
        Dim Ret As Boolean
        Dim strSQL As String
        Dim dtmNow As DateTime = Now

        Cn = Nothing

        Try
            Cn = OpenDB(False)

            ' Updates the sent-list row for each customer/property pair with today's date. There
            ' is no Catch, so a failing update propagates to the caller after Finally closes the
            ' connection.
            For i = 0 To DtEstate.Rows.Count - 1
                strSQL = "UPDATE 送信済みリスト" & cIniString.SelectNumString & " SET 帯送信 = '" & Format(dtmNow, "yy/MM/dd") & "'"

                ' Action 1 marks contracted, 2 under negotiation, 3 room on hold, and 4 is a
                ' rent-change send. Any other value only updates the date.
                Select Case intEditAction
                    Case 1
                        strSQL = strSQL & ", 成約済送信 = True"
                    Case 2
                        strSQL = strSQL & ", 商談中送信 = True"
                    Case 3
                        strSQL = strSQL & ", 部屋止め送信 = True"
                    Case 4
                        ' A blank count counts as 0, so blank becomes 1 and 2 becomes 3. Clearing
                        ' 賃料変更Flg marks the pending rent change as sent.
                        strSQL = strSQL & ", 賃料変更送信回数 = " & CInt(IIf(DtEstate.Rows(i).Item("賃料変更送信回数").ToString = "", "0", DtEstate.Rows(i).Item("賃料変更送信回数").ToString)) + 1
                        strSQL = strSQL & ", 賃料変更Flg = False"
                End Select

                strSQL = strSQL & " WHERE 顧客番号 = " & CustRow.Item("顧客番号").ToString & " AND 物件番号 = " & DtEstate.Rows(i).Item("物件番号").ToString
                Ret = UpdateData(Cn, strSQL)
            Next

        Finally
            If Cn IsNot Nothing Then CloseDB(Cn)
        End Try

    End Sub

    ''' <summary>
    ''' When ScheduleRule is 1, finds rule rows whose 固定条件 contains strSelectField. It then re-reads
    ''' every row sharing each match's ルールNo and passes each row to MakeCustSchedul with the session
    ''' "yyyy/MM". It returns True if at least one rule expanded, and False when nothing matched or
    ''' on error.
    ''' </summary>
    Public Function SchedulRequest(strSelectField As String, strCustNo As String, strCustName As String, Optional strNo As String = "", Optional blnWarning As Boolean = False) As Boolean

        Dim Cn As OleDbConnection = Nothing
        Dim strSession As String
        Dim i, j As Integer
        Dim WorkBoolean As Boolean
        Dim dtmNow As DateTime = Now
        Dim RuleDt As DataTable = Nothing
        Dim SchedulDt As DataTable = Nothing

        WorkBoolean = False

        Try
            'ルールマスタを使って登録を行う場合
            If cIniString.Config.ScheduleRule = 1 Then
                'ルールマスタでの指定条件と一致するレコードの選択

                Cn = OpenDB(False)
                RuleDt = GetData(Cn, "ルールマスタ" & cIniString.SelectNumString & " WHERE 固定条件 LIKE '%" & Replace(strSelectField, "'", "''") & "%'")

                If RuleDt IsNot Nothing AndAlso RuleDt.Rows.Count > 0 Then

                    'ルールマスタで該当する指定条件があった場合に、その条件で指定されているルールナンバーのレコードを選択する
                    For i = 0 To RuleDt.Rows.Count - 1

                        ' A blank ルールNo adds no WHERE clause, so the whole rule master is expanded
                        ' for that match.
                        SchedulDt = GetData(Cn, "ルールマスタ" & cIniString.SelectNumString & IIf(RuleDt.Rows(i).Item("ルールNo").ToString = "", "", " WHERE ルールNo=" & RuleDt.Rows(i).Item("ルールNo").ToString).ToString)
                        If SchedulDt IsNot Nothing AndAlso SchedulDt.Rows.Count > 0 Then

                            'マスタに該当の紐づけがある場合は、選択された条件のリストを展開する
                            strSession = Format(dtmNow, "yyyy/MM")

                            For j = 0 To SchedulDt.Rows.Count - 1
                                MakeCustSchedul(SchedulDt.Rows(j), strSession, True, strCustNo, strNo)
                            Next

                            WorkBoolean = True

                            ' Disposes each rule's table before the next iteration reassigns
                            ' SchedulDt; Finally handles a table left over from an exception.
                            SchedulDt.Dispose()
                            SchedulDt = Nothing

                        End If
                    Next

                End If

                Return WorkBoolean

            Else
                '従来の案内履歴入力固定の場合は、常にtrueを返す
                Return True
            End If

        Catch ex As Exception
            cLog.WriteLog("【SchedulRequest】" & ex.Message)
            Return False
        Finally
            If Cn IsNot Nothing Then CloseDB(Cn)
            If RuleDt IsNot Nothing Then
                RuleDt.Dispose()
                RuleDt = Nothing
            End If
            If SchedulDt IsNot Nothing Then
                SchedulDt.Dispose()
                SchedulDt = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' By default returns the action's 表示色 as text; with blnReturnMode it returns アクション名. Errors
    ''' are logged and return "".
    ''' </summary>
    Public Function GetActionInfo(intActionNo As Integer, Optional blnReturnMode As Boolean = False) As String
        Dim Cn As OleDbConnection = Nothing
        Dim dt As DataTable = Nothing
        Dim strSql As String
        Try
            strSql = "SELECT アクションNo,表示色,アクション名 FROM アクションマスタ" & cIniString.SelectNumString & " WHERE アクションNo=" & intActionNo
            Cn = OpenDB(False)
            dt = GetDataFromSql(Cn, strSql)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Return IIf(Not blnReturnMode, dt.Rows(0).Item("表示色").ToString, dt.Rows(0).Item("アクション名").ToString).ToString
            Else
                ' With no matching action, colour mode returns the integer value of the
                ' hexadecimal literal as text, and name mode returns "".
                Return IIf(Not blnReturnMode, &H80000005, "").ToString
            End If

        Catch ex As Exception
            cLog.WriteLog("【GetActionInfo】" & ex.Message)
            Return ""
        Finally
            If Cn IsNot Nothing Then CloseDB(Cn)
            If dt IsNot Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
        End Try
    End Function

End Class
