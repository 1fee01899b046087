' Reads one customer's stored wish from 顧客希望管理, turns each field into display text, and fills the
' "[[ % … % ]]" placeholders of a mail template with that text. KBreadSet selects the row, looks
' up railway and station names in the cSendData tables, and fills a MATCH_KIBOUHTML_STRUCT. Empty
' values become "---" and ranges become "min～max". GetKibouData takes that struct and replaces
' placeholders one FIXED_KEY_INDEX value at a time, using FixedKeyCheck to stop once no key is
' left. GetFixedKeyFromText collects every key occurrence into m_MatchKey, using the same pattern
' as FixedKeyCheck. Option Strict Off lets DataRow values be assigned and compared without
' explicit casts, as KBreadSet does.
Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions

Partial Public Class clsMailCreate

#Region "定数定義"

#End Region

#Region "変数"

#End Region

#Region "メソッド"

    '============================================================
    '   機能      : KBreadSet
    '   返り値    : MATCH_KIBOUHTML_STRUCT
    '   機能説明  : 
    '   備考      : 
    '   特記事項  : なし
    '------------------------------------------------------------
    '   
    '============================================================
    Private Function KBreadSet(ByVal CustRow As DataRow) As MATCH_KIBOUHTML_STRUCT
        ' If the query returns no row, ms goes back with none of its fields assigned.
        Dim ms As MATCH_KIBOUHTML_STRUCT
        Dim con As OleDb.OleDbConnection
        Dim dt As DataTable
        Dim r() As DataRow

        con = Nothing
        dt = Nothing
        r = Nothing

        Try

            '顧客で指定された該当希望をSELECT
            con = clsDB.OpenDB(False)
            ' Builds the query by concatenating the customer number and the configured hope
            ' number. Only the first returned row is read below.
            dt = clsDB.GetData(con, "顧客希望管理" & cIniString.SelectNumString & " WHERE 顧客番号=" & CustRow("顧客番号").ToString & _
             " AND 希望番号=" & cIniString.Config.CustHopeNum)
        Catch ex As Exception
            cLog.WriteLog("【KBreadSet】" & ex.Message)
            Return Nothing
        Finally
            ' The connection is closed before formatting starts. dt is a disconnected DataTable,
            ' so it stays readable after CloseDB.
            If con IsNot Nothing Then
                clsDB.CloseDB(con)
            End If
        End Try

        Try

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ms.lngSyubetu = dt.Rows(0)("物件種別")
                ' A blank category name from GetStrSyumoku is shown as "---".
                ms.strSyumoku = GetStrSyumoku(dt.Rows(0)("物件種別"), dt.Rows(0)("種目コード").ToString, True)
                If ms.strSyumoku = "" Then
                    ms.strSyumoku = "---"
                End If
                ' A line number of -1 or lower means no line was chosen. Otherwise the number is
                ' matched against 表示順位 in DtTrain, and a miss also gives "---".
                If Val(dt.Rows(0)("沿線番号")) > -1 Then
                    r = cSendData.DtTrain.Select("表示順位 = " & dt.Rows(0)("沿線番号").ToString)
                    If r.Length > 0 Then
                        ms.strTrainName = r(0)("沿線名").ToString
                        If ms.strTrainName = "" Then
                            ms.strTrainName = "---"
                        End If
                    Else
                        ms.strTrainName = "---"
                    End If
                Else
                    ms.strTrainName = "---"
                End If
                ' Station names are looked up within the chosen line by 沿線表示順位 plus 表示順位. For
                ' example, min found as "A" and max not found gives "A～". If neither is found, the
                ' text is "～", which the check below turns into "---".
                If Val(dt.Rows(0)("沿線番号")) > -1 Then
                    If Val(dt.Rows(0)("駅番号min")) > -1 Then
                        r = cSendData.DtTrainStation.Select("沿線表示順位 = " & dt.Rows(0)("沿線番号").ToString & " AND 表示順位 = " & dt.Rows(0)("駅番号min").ToString)
                        If r.Length > 0 Then
                            ms.strStationName = r(0)("駅名").ToString
                        End If
                    End If
                    ms.strStationName = ms.strStationName & "～"
                    If Val(dt.Rows(0)("駅番号max")) > -1 Then
                        r = cSendData.DtTrainStation.Select("沿線表示順位 = " & dt.Rows(0)("沿線番号").ToString & " AND 表示順位 = " & dt.Rows(0)("駅番号max").ToString)
                        If r.Length > 0 Then
                            ms.strStationName = ms.strStationName & r(0)("駅名").ToString
                        End If
                    End If
                Else
                    ms.strStationName = "---"
                End If
                If ms.strStationName = "～" Then
                    ms.strStationName = "---"
                End If

                ' Each bound above zero becomes a backslash plus a thousands-grouped number, and
                ' zero or less becomes one space. For example, min 50000 and max 0 gives "\50,000～
                ' ", while both zero gives " ～ ", which maps to "---".
                ms.strPay = IIf(Val(dt.Rows(0)("賃料min")) > 0, "\" & Format(Val(dt.Rows(0)("賃料min")), "###,##0"), " ").ToString & _
                    "～" & _
                    IIf(Val(dt.Rows(0)("賃料max")) > 0, "\" & Format(Val(dt.Rows(0)("賃料max")), "###,##0"), " ").ToString
                If ms.strPay = " ～ " Then
                    ms.strPay = "---"
                End If
                ms.strTuboPay = IIf(Val(dt.Rows(0)("坪賃料min")) > 0, "\" & Format(Val(dt.Rows(0)("坪賃料min")), "###,##0"), " ").ToString & _
                                                "～" & _
                                                IIf(Val(dt.Rows(0)("坪賃料max")) > 0, "\" & Format(Val(dt.Rows(0)("坪賃料max")), "###,##0"), " ").ToString
                If ms.strTuboPay = " ～ " Then
                    ms.strTuboPay = "---"
                End If
                ' Parking has no floor plan, so it is always "---". A negative 間取 bound means
                ' unset. A non-numeric value makes CInt throw, which is logged and rethrown below.
                If ms.lngSyubetu <> P_PARKING Then
                    If CInt(dt.Rows(0)("間取min").ToString) >= 0 Then
                        ms.strMadori = ConvMadori(CInt(dt.Rows(0)("間取min").ToString))
                    Else
                        ms.strMadori = " "
                    End If
                    ms.strMadori = ms.strMadori & "～"
                    If CInt(dt.Rows(0)("間取max").ToString) >= 0 Then
                        ms.strMadori = ms.strMadori & ConvMadori(CInt(dt.Rows(0)("間取max").ToString))
                    Else
                        ms.strMadori = ms.strMadori & " "
                    End If
                    If ms.strMadori = " ～ " Then
                        ms.strMadori = "---"
                    End If
                Else
                    ms.strMadori = "---"
                End If

                ms.strType = IIf(Not dt.Rows(0)("タイプ").ToString = "", dt.Rows(0)("タイプ").ToString, "---").ToString
                ms.strRank = IIf(Not dt.Rows(0)("区分").ToString = "", dt.Rows(0)("区分").ToString, "---").ToString

                ' A 坪 unit goes through ConvTuboMenseki, "㎡" is shown as "平米", and any other unit
                ' text is appended as stored. For example, min "20", max 0, unit "㎡" gives "20平米～
                ' ".
                ms.strMenseki = ""
                If Val(dt.Rows(0)("面積min").ToString) > 0 Then
                    If dt.Rows(0)("面積単位").ToString = "坪" Then
                        ms.strMenseki = ConvTuboMenseki(dt.Rows(0)("面積min").ToString) & "坪"
                    Else
                        ms.strMenseki = dt.Rows(0)("面積min").ToString & IIf(dt.Rows(0)("面積単位").ToString = "㎡", "平米", dt.Rows(0)("面積単位").ToString).ToString
                    End If
                Else
                    ms.strMenseki = " "
                End If
                ms.strMenseki = ms.strMenseki & "～"
                If Val(dt.Rows(0)("面積max").ToString) > 0 Then
                    If dt.Rows(0)("面積単位").ToString = "坪" Then
                        ms.strMenseki = ms.strMenseki & ConvTuboMenseki(dt.Rows(0)("面積max").ToString) & "坪"
                    Else
                        ms.strMenseki = ms.strMenseki & dt.Rows(0)("面積max").ToString & IIf(dt.Rows(0)("面積単位").ToString = "㎡", "平米", dt.Rows(0)("面積単位").ToString).ToString
                    End If
                Else
                    ms.strMenseki = ms.strMenseki & " "
                End If
                If ms.strMenseki = " ～ " Then
                    ms.strMenseki = "---"
                End If

                ' Only 階数min is read. Codes "1" to "5" map to fixed labels, and any other value,
                ' including blank, gives "---".
                Select Case dt.Rows(0)("階数min").ToString
                    Case "1"
                        ms.strkai = "地下"
                    Case "2"
                        ms.strkai = "１階"
                    Case "3"
                        ms.strkai = "２階"
                    Case "4"
                        ms.strkai = "３階以上"
                    Case "5"
                        ms.strkai = "複数階"
                    Case Else
                        ms.strkai = "---"
                End Select

                ' Build dates are converted per bound by TikuADDateKanjiConv. A bound that is
                ' blank after Trim becomes a space, so both blank gives " ～ " and then "---".
                ' Parking always gets "---".
                If ms.lngSyubetu <> P_PARKING Then
                    ms.strTikuDate = ""
                    If Trim(dt.Rows(0)("築年月min").ToString) <> "" Then
                        ms.strTikuDate = TikuADDateKanjiConv(dt.Rows(0)("築年月min").ToString)
                    Else
                        ms.strTikuDate = " "
                    End If
                    ms.strTikuDate = ms.strTikuDate & "～"
                    If Trim(dt.Rows(0)("築年月max").ToString) <> "" Then
                        ms.strTikuDate = ms.strTikuDate & TikuADDateKanjiConv(dt.Rows(0)("築年月max").ToString)
                    Else
                        ms.strTikuDate = ms.strTikuDate & " "
                    End If
                    If ms.strTikuDate = " ～ " Then
                        ms.strTikuDate = "---"
                    End If
                Else
                    ms.strTikuDate = "---"
                End If
                ms.strBusChk = IIf(Not dt.Rows(0)("バス").ToString = "", dt.Rows(0)("バス").ToString, "---").ToString
                ' Zero counts as a set value, so 0 gives "0分以下" or "0ｍ以内"; only negative values
                ' give "---".
                ms.strWalk = IIf(Val(dt.Rows(0)("徒歩max")) >= 0, Val(dt.Rows(0)("徒歩max")) & "分以下", "---").ToString
                ms.strDistance = IIf(Val(dt.Rows(0)("距離")) >= 0, Val(dt.Rows(0)("距離")) & "ｍ以内", "---").ToString
                ms.strAddress = IIf(Not dt.Rows(0)("住所").ToString = "", dt.Rows(0)("住所").ToString, "---").ToString
                ms.strSyougaku = IIf(Not dt.Rows(0)("小学校区").ToString = "", dt.Rows(0)("小学校区").ToString, "---").ToString
                ms.strChuugaku = IIf(Not dt.Rows(0)("中学校区").ToString = "", dt.Rows(0)("中学校区").ToString, "---").ToString
            End If

        Catch ex As Exception
            ' Unlike the read step, a formatting failure is logged and then rethrown to the
            ' caller.
            cLog.WriteLog("【KBreadSet】" & ex.Message)
            Throw
        Finally
            ' dt is disposed on every path, including the rethrow.
            If dt IsNot Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
        End Try

        Return ms
    End Function

    '============================================================
    '   機能      : GetKibouData
    '   返り値    : 置換後の文字列
    '   機能説明  : 
    '   備考      : 
    '   特記事項  : なし
    '------------------------------------------------------------
    '   クエリよりデータを引き取り文字列を置換
    '============================================================
    Private Function GetKibouData(ByVal strText As String, ByVal KibouStruct As MATCH_KIBOUHTML_STRUCT, ByVal MailType As Integer) As String
        Dim Conv_Data As String 'bil変更用データ定義
        Dim schdata As String
        Dim strReturnText As String = strText
        ' The counter runs from ENUM_KEY_REQ_HEADBACK_COLOR through KEY_INDEX_END, and each Case
        ' picks one placeholder. Values with no Case leave schdata empty, so Replace returns the
        ' text unchanged on that pass.
        Dim i As Integer = FIXED_KEY_INDEX.ENUM_KEY_REQ_HEADBACK_COLOR

        ' The loop test comes after the body, so the starting index is always processed once
        ' before the bound is checked.
        Do
            Conv_Data = ""
            schdata = ""

            ' The whole text is rescanned on every pass. Once no "[[ % … % ]]" key remains, the
            ' later indices are skipped, which saves work but does not change the result.
            If FixedKeyCheck(strReturnText) = False Then
                Exit Do
            End If

            Select Case i
                Case FIXED_KEY_INDEX.ENUM_KEY_REQ_ITEM
                    schdata = FIXED_KEY_REQ_ITEM
                    Conv_Data = KibouStruct.strSyumoku
                Case FIXED_KEY_INDEX.ENUM_KEY_REQ_RAILWAY
                    schdata = FIXED_KEY_REQ_RAILWAY
                    Conv_Data = KibouStruct.strTrainName
                Case FIXED_KEY_INDEX.ENUM_KEY_REQ_STATION
                    schdata = FIXED_KEY_REQ_STATION
                    Conv_Data = KibouStruct.strStationName
                Case FIXED_KEY_INDEX.ENUM_KEY_REQ_BUS
                    schdata = FIXED_KEY_REQ_BUS
                    Conv_Data = KibouStruct.strBusChk
                Case FIXED_KEY_INDEX.ENUM_KEY_REQ_WALK
                    schdata = FIXED_KEY_REQ_WALK
                    ' Distance wins over walking time: the walk value is used only when
                    ' strDistance is "---". ENUM_KEY_REQ_WALK_HEADER picks the header ("徒歩" or
                    ' "距離") by the same test, so the two must stay in step.
                    Conv_Data = CStr(IIf(KibouStruct.strDistance = "---", KibouStruct.strWalk, KibouStruct.strDistance))
                Case FIXED_KEY_INDEX.ENUM_KEY_REQ_ADDRESS
                    schdata = FIXED_KEY_REQ_ADDRESS
                    Conv_Data = KibouStruct.strAddress
                Case FIXED_KEY_INDEX.ENUM_KEY_REQ_PAY
                    schdata = FIXED_KEY_REQ_PAY
                    Conv_Data = KibouStruct.strPay
                Case FIXED_KEY_INDEX.ENUM_KEY_REQ_TUBOPAY
                    schdata = FIXED_KEY_REQ_TUBOPAY
                    Conv_Data = KibouStruct.strTuboPay
                Case FIXED_KEY_INDEX.ENUM_KEY_REQ_KAI
                    schdata = FIXED_KEY_REQ_KAI
                    Conv_Data = KibouStruct.strkai
                Case FIXED_KEY_INDEX.ENUM_KEY_REQ_TYPE
                    schdata = FIXED_KEY_REQ_TYPE
                    Conv_Data = KibouStruct.strType
                Case FIXED_KEY_INDEX.ENUM_KEY_REQ_MADORI
                    schdata = FIXED_KEY_REQ_MADORI
                    Conv_Data = KibouStruct.strMadori
                Case FIXED_KEY_INDEX.ENUM_KEY_REQ_AREA
                    schdata = FIXED_KEY_REQ_AREA
                    Conv_Data = KibouStruct.strMenseki
                Case FIXED_KEY_INDEX.ENUM_KEY_REQ_YEARSOFOLD
                    schdata = FIXED_KEY_REQ_YEARSOFOLD
                    Conv_Data = KibouStruct.strTikuDate
                Case FIXED_KEY_INDEX.ENUM_KEY_REQ_SYOUGAKU
                    schdata = FIXED_KEY_REQ_SYOUGAKU
                    Conv_Data = KibouStruct.strSyougaku
                Case FIXED_KEY_INDEX.ENUM_KEY_REQ_CHUUGAKU
                    schdata = FIXED_KEY_REQ_CHUUGAKU
                    Conv_Data = KibouStruct.strChuugaku

                Case FIXED_KEY_INDEX.ENUM_KEY_REQ_RANK
                    schdata = FIXED_KEY_REQ_RANK
                    Conv_Data = KibouStruct.strRank

                Case FIXED_KEY_INDEX.ENUM_KEY_REQ_WALK_HEADER
                    schdata = FIXED_KEY_REQ_WALK_HEADER
                    Conv_Data = IIf(KibouStruct.strDistance = "---", "徒歩", "距離").ToString

                Case FIXED_KEY_INDEX.ENUM_KEY_ENSEN_HEADER
                    schdata = FIXED_KEY_ENSEN_HEADER
                    Conv_Data = cIniString.Config.TrainNm
                Case FIXED_KEY_INDEX.ENUM_KEY_EKI_HEADER
                    schdata = FIXED_KEY_EKI_HEADER
                    Conv_Data = cIniString.Config.StationNm
                Case FIXED_KEY_INDEX.ENUM_KEY_NUM_HEADER
                    schdata = FIXED_KEY_NUM_HEADER
                    ' A BCodeMode of 0 selects "物件番号"; any other value selects "物件コード".
                    Conv_Data = IIf(cIniString.Config.BCodeMode = 0, "物件番号", "物件コード").ToString
                ' The four color keys get a value only when MailType is 1. For other mail types
                ' Conv_Data stays "", so the placeholder is replaced with nothing and removed from
                ' the text.
                Case FIXED_KEY_INDEX.ENUM_KEY_REQ_HEADBACK_COLOR
                    If MailType = 1 Then
                        Conv_Data = "#" & cIniString.Config.EkiTitle
                    End If
                    schdata = FIXED_KEY_REQ_HEADBACK_COLOR
                Case FIXED_KEY_INDEX.ENUM_KEY_REQ_BACK_COLOR
                    If MailType = 1 Then
                        Conv_Data = "#" & cIniString.Config.EkiOddLine
                    End If
                    schdata = FIXED_KEY_REQ_BACK_COLOR
                Case FIXED_KEY_INDEX.ENUM_KEY_REQ_HEADFONT_COLOR
                    If MailType = 1 Then
                        Conv_Data = "#" & cIniString.Config.EkiTitleFont
                    End If
                    schdata = FIXED_KEY_REQ_HEADFONT_COLOR
                Case FIXED_KEY_INDEX.ENUM_KEY_REQ_FONT_COLOR
                    If MailType = 1 Then
                        Conv_Data = "#" & cIniString.Config.EkiOddLineFont
                    End If
                    schdata = FIXED_KEY_REQ_FONT_COLOR
                Case FIXED_KEY_INDEX.ENUM_KEY_MAIL
                    schdata = FIXED_KEY_MAIL
                    Conv_Data = cIniString.Config.Email
            End Select

            ' Replace swaps every occurrence of the key in one pass, so a key repeated in the
            ' template is filled everywhere.
            strReturnText = Replace(strReturnText, schdata, Conv_Data)
            i = i + 1
        Loop While i <= FIXED_KEY_INDEX.KEY_INDEX_END

        ' Keys that are still in the text after the loop, such as ones with no Case, are handed to
        ' RePlaceDaedFixedKey.
        strReturnText = RePlaceDaedFixedKey(strReturnText)
        Return strReturnText
    End Function

    '============================================================
    '   機能      : GetFixedKeyFromText
    '   返り値    : 有：True / 無：False
    '   機能説明  : 
    '   備考      : 
    '   特記事項  : なし
    '------------------------------------------------------------
    '   本文中に存在する置換キー文字列と一致する箇所を文字列配列に格納する。
    '============================================================
    Private Function GetFixedKeyFromText(ByVal strText As String) As Boolean
        ' Cleared on each call so m_MatchKey holds only this text's keys. It stays Nothing, and
        ' the function returns False, when nothing matches.
        m_MatchKey = Nothing

        Dim objRegExp As Regex
        Dim objMatch As Match
        Dim objMatches As MatchCollection
        Dim intCNT As Integer

        ' The pattern is a literal "[[ %", then the shortest run of characters, then "% ]]". The
        ' lazy match keeps two keys on one line separate. Because "." does not cross line breaks,
        ' a key split over lines is not matched. Multiline only affects ^ and $, which are not
        ' used here.
        objRegExp = New Regex("\[\[ \%.*?\% \]\]", RegexOptions.IgnoreCase Or _
                                                   RegexOptions.Multiline _
                                                   )
        Try
            If objRegExp.IsMatch(strText) Then

                objMatches = objRegExp.Matches(strText)

                ' The array grows by one slot per match with ReDim Preserve. Matches keep text
                ' order and duplicates are kept, so two matches fill indexes 0 and 1.
                For Each objMatch In objMatches
                    If m_MatchKey Is Nothing Then
                        intCNT = 0
                    Else
                        intCNT = UBound(m_MatchKey) + 1
                    End If

                    ReDim Preserve m_MatchKey(intCNT)
                    m_MatchKey(intCNT) = objMatch.Value
                Next

                objMatches = Nothing
                objMatch = Nothing

                ' Assigning the function name sets the value that Return sends back. With no match
                ' it keeps the Boolean default, False.
                GetFixedKeyFromText = True

            End If

        Catch ex As Exception
            ' A regex failure is logged and rethrown rather than reported as False.
            cLog.WriteLog("【GetFixedKeyFromText】" & ex.Message)
            Throw
        Finally
            objRegExp = Nothing
        End Try

        Return GetFixedKeyFromText

    End Function

    '============================================================
    '   機能      : FixedKeyCheck
    '   返り値    : 有：True / 無：False
    '   機能説明  : 本文中に置換キーが存在するかどうかを検査する
    '   備考      : 
    '   特記事項  : なし
    '------------------------------------------------------------
    '   本文中に存在する置換キー文字列が存在するかチェックする。
    '============================================================
    Private Function FixedKeyCheck(ByVal strText As String) As Boolean
        Dim objRegExp As Regex
        FixedKeyCheck = False

        ' Uses the same pattern as GetFixedKeyFromText, so both agree on what counts as a key. A
        ' new Regex is built on every call, and GetKibouData calls this once per index.
        objRegExp = New Regex("\[\[ \%.*?\% \]\]", RegexOptions.IgnoreCase Or _
                                                   RegexOptions.Multiline _
                                                   )
        With objRegExp
            If .IsMatch(strText) Then
                FixedKeyCheck = True
            End If
        End With

        objRegExp = Nothing
    End Function
#End Region
End Class
