Imports System.Text.RegularExpressions

Partial Public Class clsMailCreate


    ''' <summary>
    ''' Replaces each key in m_MatchKey found in strText with data from the property's row. T_取扱物件
    ''' is tried first, then T_不要物件. MailType 0 gives text values, and other values give HTML table
    ''' cells for the link keys. Only the first row is used.
    ''' </summary>
    Private Function GetBukkenFieldData(ByVal strText As String, ByVal BukkenNo As String, _
                                        ByVal Index As Long, ByVal MailCategory As Integer, ByVal SendType As Integer, ByVal MailType As Integer) As String

        ' ret is assigned on every path that returns normally. It gets the replaced text when a
        ' row is found, and strText otherwise.
        Dim ret As String = ""
        ' True only for keys handled by the generic column branch. Those keys are replaced only
        ' when their derived name is a column of the row.
        Dim bIsFixedKey As Boolean
        ' Holds the column name derived from a generic placeholder, which the final replacement
        ' step also reads.
        Dim typeName As String = ""
        ' Starts as Nothing so the Catch and Finally can tell whether a connection was ever opened
        ' before closing it.
        Dim cnDB As System.Data.OleDb.OleDbConnection = Nothing
        ' Starts as Nothing. The Nothing-or-no-rows test after the lookup decides whether any
        ' replacement happens.
        Dim dtData As System.Data.DataTable = Nothing
        Dim dtOption As System.Data.DataTable = Nothing
        ' Gathers the opening parentheses that go in front of the base table name in FROM, one for
        ' each join after the first.
        Dim strTable As String
        ' Gathers the LEFT JOIN clauses. An empty value later selects the plain query without
        ' joins.
        Dim strwhere As String
        ' Extra select columns, each starting with a comma, so they can follow "T_取扱物件.*"
        ' directly.
        Dim strFields As String
        ' Replacement text for the current key, rebuilt on every pass of the loop.
        Dim rap As String
        ' Accumulates the replacements key by key. It is copied to ret only after every key has
        ' been processed.
        Dim tmpText As String
        ' Receives the parsed property number. Only this numeric value goes into the SQL text.
        Dim lngBukkenNo As Long

        'キー対象物件番号なしの場合は定型文切り替え前の変換していたテキストをそのまま返す
        If BukkenNo = "" Then
            ' With no property number there is nothing to look up, so the text is returned as is.
            Return strText
        End If
        ' m_MatchKey must not be Nothing, because UBound on it runs outside any Try and would
        ' throw straight to the caller. An empty array (UBound -1) adds no joins and replaces
        ' nothing.
        tmpText = strText
        ' All three start empty. If no expense key is present, strwhere stays empty and the
        ' join-free query is used.
        strTable = ""
        strwhere = ""
        strFields = ""

        ' Each expense group is joined at most once (Exit For), whether its name key, its amount
        ' key or both appear in the template. These are LEFT JOINs, so a property with no row in
        ' a requested Q_諸費用n still yields its row, with that group's name and amount empty.
        For key = 0 To UBound(m_MatchKey)
            ' The match is on the full placeholder text, spaces included, so a key written without
            ' the inner spaces does not add the join.
            If (m_MatchKey(key) = "[[ %諸費用名1% ]]" Or m_MatchKey(key) = "[[ %諸費用額1% ]]") Then
                strFields = ",Q_諸費用1.諸費用名1,Q_諸費用1.諸費用額1"
                ' The trailing space separates this clause from a following ") ", another join, or
                ' the WHERE.
                strwhere = "LEFT JOIN Q_諸費用1 ON T_取扱物件.物件番号 = Q_諸費用1.諸費用物件番号1 "
                Exit For
            End If
        Next
        For key = 0 To UBound(m_MatchKey)
            If (m_MatchKey(key) = "[[ %諸費用名2% ]]" Or m_MatchKey(key) = "[[ %諸費用額2% ]]") Then
                If strwhere <> "" Then
                    ' Each join after the first wraps everything before it in parentheses, so the
                    ' order of these four blocks matters. With keys for groups 1 and 2, the FROM
                    ' part becomes "(T_取扱物件 LEFT JOIN Q_諸費用1 ON ... ) LEFT JOIN Q_諸費用2 ON ...".
                    strTable = "("
                    ' The closing parenthesis goes before the new LEFT JOIN. It ends the group
                    ' opened by the "(" placed in front of the table name.
                    strwhere &= ") "
                End If
                ' The trailing space sits harmlessly inside the select list.
                strFields &= ",Q_諸費用2.諸費用名2,Q_諸費用2.諸費用額2 "
                strwhere &= "LEFT JOIN Q_諸費用2 ON T_取扱物件.物件番号 = Q_諸費用2.諸費用物件番号2 "
                Exit For
            End If
        Next
        For key = 0 To UBound(m_MatchKey)
            If (m_MatchKey(key) = "[[ %諸費用名3% ]]" Or m_MatchKey(key) = "[[ %諸費用額3% ]]") Then
                If strwhere <> "" Then
                    ' Appends instead of assigning, so parentheses stack. With groups 1, 2 and 3,
                    ' strTable becomes "((" and a ") " goes before joins 2 and 3. With only groups
                    ' 1 and 3, it is a single "(".
                    strTable &= "("
                    strwhere &= ") "
                End If
                strFields &= ",Q_諸費用3.諸費用名3,Q_諸費用3.諸費用額3"
                strwhere &= "LEFT JOIN Q_諸費用3 ON T_取扱物件.物件番号 = Q_諸費用3.諸費用物件番号3 "
                Exit For
            End If
        Next
        For key = 0 To UBound(m_MatchKey)
            If (m_MatchKey(key) = "[[ %諸費用名4% ]]" Or m_MatchKey(key) = "[[ %諸費用額4% ]]") Then
                If strwhere <> "" Then
                    ' Same nesting for group 4. With all four groups present, strTable is "((("
                    ' and there are three closing parentheses in strwhere.
                    strTable &= "("
                    strwhere &= ") "
                End If
                strFields &= ",Q_諸費用4.諸費用名4,Q_諸費用4.諸費用額4"
                strwhere &= "LEFT JOIN Q_諸費用4 ON T_取扱物件.物件番号 = Q_諸費用4.諸費用物件番号4 "
                Exit For
            End If
        Next

        ' The lookup and the replacement have separate Try blocks. This one logs and swallows
        ' errors, and only the second has a Finally.
        Try
            ' Only the parsed Long is concatenated into the SQL, never the raw text. A non-numeric
            ' number throws into the Catch below. dtData then stays Nothing and the original text
            ' is returned.
            If Not Long.TryParse(BukkenNo, lngBukkenNo) Then
                ' Thrown only to reach the Catch below. Nothing has been opened yet, so the Catch
                ' has no connection to close.
                Throw New ArgumentException("物件番号が数値ではありません。")
            End If

            ' Opened only after the number parses. This one connection serves both lookups and
            ' GetbeforePay during replacement.
            cnDB = clsDB.OpenDB(False)

            If strwhere <> "" Then
                ' With group 1 only, this runs "SELECT T_取扱物件.*,Q_諸費用1.諸費用名1,Q_諸費用1.諸費用額1 FROM
                ' T_取扱物件 LEFT JOIN Q_諸費用1 ON ... WHERE T_取扱物件.物件番号=123". The table name is
                ' qualified because joined columns share the result.
                dtData = clsDB.GetData(cnDB, "T_取扱物件.*" & strFields, strTable & "T_取扱物件", strwhere & "WHERE T_取扱物件.物件番号=" & lngBukkenNo)
            Else
                ' Without joins, the two-argument overload is used. The WHERE rides in the table
                ' text and the field list defaults to "*".
                dtData = clsDB.GetData(cnDB, "T_取扱物件 WHERE 物件番号=" & lngBukkenNo)
            End If
            ' An empty result from the first table triggers the same lookup against T_不要物件.
            If dtData Is Nothing OrElse dtData.Rows.Count <= 0 Then

                ' The empty table is disposed before the fallback query replaces the reference.
                If Not dtData Is Nothing Then
                    dtData.Dispose()
                    dtData = Nothing
                End If

                If strwhere <> "" Then
                    ' Every "取扱" in the select list, the FROM part and the join text becomes "不要",
                    ' so the same joins now key on the other table. For example, "T_取扱物件.物件番号"
                    ' becomes "T_不要物件.物件番号". The Q_諸費用n names hold no "取扱" and stay unchanged.
                    dtData = clsDB.GetData(cnDB, "T_不要物件.*" & strFields.Replace("取扱", "不要"), strTable.Replace("取扱", "不要") & "T_不要物件", strwhere.Replace("取扱", "不要") & "WHERE T_不要物件.物件番号=" & lngBukkenNo)
                Else
                    ' If this is also empty, dtData keeps a table with no rows, and the text comes
                    ' back unchanged later.
                    dtData = clsDB.GetData(cnDB, "T_不要物件 WHERE 物件番号=" & lngBukkenNo)
                End If
            End If
        Catch ex As Exception
            ' Lookup failures are only logged here. The method goes on with no row and returns
            ' strText unchanged, unlike the replacement block below, which rethrows.
            cLog.WriteLog("【GetBukkenFieldData】" & ex.Message)
            ' The connection is released here because no replacement will happen. cnDB keeps its
            ' reference, so the Finally below calls CloseDB on it again.
            If Not cnDB Is Nothing Then
                clsDB.CloseDB(cnDB)
            End If
            ' Setting dtData to Nothing makes the replacement block take its no-row branch.
            If Not IsNothing(dtData) Then
                dtData.Dispose()
                dtData = Nothing
            End If
        End Try
        ' Errors in this block are logged and rethrown. Its Finally releases the connection and
        ' table on every path.
        Try
            ' Also covers a fallback table that came back with no rows.
            If Not dtData Is Nothing AndAlso dtData.Rows.Count > 0 Then
                ' Every .Item below reads this first row. A column name the row lacks throws,
                ' which the Catch logs and rethrows.
                With dtData.Rows(0)
                    ' Keys are handled in m_MatchKey order. Each replacement runs on text already
                    ' changed by earlier keys.
                    For keyIdx As Integer = 0 To UBound(m_MatchKey)

                        ' rap and bIsFixedKey are reset for every key, so a key with no matching
                        ' case is replaced by an empty string.
                        rap = ""
                        bIsFixedKey = False

                        ' Exact string equality against the FIXED_KEY_ constants and the literal
                        ' placeholders. Anything unmatched goes to the generic Case Else.
                        Select Case m_MatchKey(keyIdx)
                            Case FIXED_KEY_SYOUSAI_LINK

                                ' Only MailType 0 builds the plain-text link. Every other value,
                                ' not only 1, takes the HTML-cell branch below.
                                If MailType = 0 Then

                                    ' And and Or do not short-circuit in VB, so HP公開 and 公開オプション
                                    ' are converted even when the category test fails. A DBNull in
                                    ' either throws, and the outer Catch rethrows.
                                    If (MailCategory = 0 Or MailCategory = 2 Or MailCategory = 4) _
                                        And CBool(.Item("HP公開")) Then

                                        ' 公開オプション 0 and 1 always get a link, and 2 only when
                                        ' AttestMode is 1. The folder prefix is "kaiin/" for 2,
                                        ' "mail/" for 1 and none for 0. The page is ssi.html for
                                        ' 種別 0, otherwise dat.html. For example, option 1, 種別 1
                                        ' and number 123 give Syousai & "mail/syousai/" & folder &
                                        ' "/123dat.html".
                                        If (CInt(.Item("公開オプション")) = 2 And cIniString.Config.AttestMode = 1) Or (CInt(.Item("公開オプション")) <= 1) Then
                                            ' The subfolder name comes from DetailPageFolder given
                                            ' the numeric property number. The same folder is used
                                            ' for the PC and PhHtml paths.
                                            Dim strSrcFolder As String = DetailPageFolder(CLng(.Item("物件番号")))

                                            ' SendType 0 builds the ssi/dat page path, and
                                            ' SendType 1 builds the PhHtml path.
                                            Select Case SendType
                                                Case 0
                                                    rap = cIniString.Config.Syousai & _
                                                            IIf(CInt(.Item("公開オプション")) = 2, "kaiin/", _
                                                            IIf(CInt(.Item("公開オプション")) = 1, "mail/", "")).ToString & _
                                                            "syousai/" & strSrcFolder & "/" & .Item("物件番号").ToString & _
                                                            IIf(CInt(.Item("種別")) = S_KYOJUU, "ssi.html", "dat.html").ToString
                                                Case 1
                                                    ' The PhHtml page is linked only when Cellular is 1,
                                                    ' and for option 2 only when PhDescriptionPageMake
                                                    ' is 0. Any SendType other than 0 or 1 leaves rap
                                                    ' empty.
                                                    If cIniString.Config.Cellular = 1 And (CInt(.Item("公開オプション")) <> 2 Or (CInt(.Item("公開オプション")) = 2 And cIniString.Config.PhDescriptionPageMake = 0)) Then
                                                        ' For example, option 0 and number 123 give Syousai
                                                        ' & "PhHtml/syousai/" & folder & "/123.html". The
                                                        ' PhHtml page has no ssi/dat split.
                                                        rap = cIniString.Config.Syousai & _
                                                             IIf(CInt(.Item("公開オプション")) = 2, "kaiin/", _
                                                             IIf(CInt(.Item("公開オプション")) = 1, "mail/", "")).ToString & _
                                                             "PhHtml/" & "syousai/" & strSrcFolder & "/" & .Item("物件番号").ToString & ".html"
                                                    End If
                                            End Select
                                        End If
                                    End If
                                Else

                                    ' Same category and HP公開 gate as the text branch. Here a
                                    ' failed gate still produces an empty cell instead of nothing.
                                    If (MailCategory = 0 Or MailCategory = 2 Or MailCategory = 4) _
                                        And CBool(.Item("HP公開")) Then

                                        ' Same option test as the text link. No SendType test
                                        ' follows, so HTML mail always links the ssi/dat page.
                                        If (CInt(.Item("公開オプション")) = 2 And cIniString.Config.AttestMode = 1) Or (CInt(.Item("公開オプション")) <= 1) Then
                                            Dim strSrcFolder As String = DetailPageFolder(CLng(.Item("物件番号")))

                                            ' The cell is centred with size 2 font and opens in a
                                            ' new window. Its path is the one the text link builds
                                            ' for SendType 0.
                                            rap = "<TD align=""middle""><FONT size=""2""><A href=" & cIniString.Config.Syousai & _
                                                    IIf(CInt(.Item("公開オプション")) = 2, "kaiin/", _
                                                    IIf(CInt(.Item("公開オプション")) = 1, "mail/", "")).ToString & _
                                                    "syousai/" & strSrcFolder & "/" & CStr(.Item("物件番号")) & _
                                                    IIf(CInt(.Item("種別")) = S_KYOJUU, "ssi.html", "dat.html").ToString & _
                                                    " target=""_blank"">詳細</A></FONT></TD>"

                                        Else

                                            ' In HTML mail a hidden link still yields a cell
                                            ' holding a full-width space, so the table keeps the
                                            ' same number of columns on every row.
                                            rap = "<TD align=""middle"">　</TD>"

                                        End If

                                    Else
                                        ' A failed category or HP公開 gate also gives the
                                        ' full-width-space cell, which keeps the column count.
                                        rap = "<TD align=""middle"">　</TD>"
                                    End If
                                End If

                            Case FIXED_KEY_SYOUSAI_HEADER

                                'PC・携帯共通
                                If (MailCategory = 0 Or MailCategory = 2 Or MailCategory = 4) _
                                            And CBool(.Item("HP公開")) Then
                                    ' Same option test as the detail link. The header therefore
                                    ' never appears for a row whose link is suppressed by option
                                    ' or AttestMode.
                                    If (CInt(.Item("公開オプション")) = 2 And cIniString.Config.AttestMode = 1) Or (CInt(.Item("公開オプション")) <= 1) Then
                                        If MailType = 0 Then
                                            ' This repeats the link conditions above, so "詳細 : "
                                            ' appears only where a text link can follow. HTML mail
                                            ' gets no header text.
                                            If (SendType = 1 And cIniString.Config.Cellular = 1 And (CInt(.Item("公開オプション")) <> 2 Or (CInt(.Item("公開オプション")) = 2 And cIniString.Config.PhDescriptionPageMake = 0))) _
                                                        Or (SendType = 0) Then
                                                rap = "詳細 : "
                                            End If
                                        End If
                                    End If
                                End If

                            ' The Dyn link uses cIniString.Dyn settings, not Config, and its own
                            ' option rules.
                            Case FIXED_KEY_DYN_LINK
                                'PC用
                                If MailType = 0 Then

                                    If (MailCategory = 0 Or MailCategory = 2 Or MailCategory = 4) _
                                        And CBool(.Item("HP公開")) Then

                                        ' Unlike the detail page, this link is given for option 0,
                                        ' and for option 2 only when Dyn.AccountShow is True.
                                        ' Option 1 gets none. The text form is produced only for
                                        ' SendType 0.
                                        If (CInt(.Item("公開オプション")) = 2 And cIniString.Dyn.AccountShow = True) Or (CInt(.Item("公開オプション")) = 0) Then

                                            ' Only SendType 0 gets the text link. Other SendType
                                            ' values leave rap empty, which removes the
                                            ' placeholder.
                                            Select Case SendType
                                                Case 0
                                                    ' The number is appended directly after PC_Detail.
                                                    ' For example, number 123 gives PC_Detail & "123".
                                                    rap = cIniString.Dyn.PC_Detail & CLng(.Item("物件番号"))
                                            End Select
                                        End If
                                    End If

                                Else

                                    If (MailCategory = 0 Or MailCategory = 2 Or MailCategory = 4) _
                                        And CBool(.Item("HP公開")) Then

                                        If (CInt(.Item("公開オプション")) = 2 And cIniString.Dyn.AccountShow = True) Or (CInt(.Item("公開オプション")) = 0) Then

                                            ' The href is quoted and no SendType check is made, so
                                            ' HTML mail gets this link for every SendType.
                                            rap = "<TD align=""middle""><FONT size=""2""><A href=""" & cIniString.Dyn.PC_Detail & _
                                                    .Item("物件番号").ToString & _
                                                    """ target=""_blank"">詳細</A></FONT></TD>"

                                        Else

                                            ' The option does not allow the Dyn link, so a blank
                                            ' cell keeps the table aligned.
                                            rap = "<TD align=""middle"">　</TD>"

                                        End If

                                    Else
                                        rap = "<TD align=""middle"">　</TD>"
                                    End If
                                End If


                            ' Same gates as the Dyn link but without its SendType 0 test. Text
                            ' mail gets "詳細 : " even for SendType values where the link itself is
                            ' empty.
                            Case FIXED_KEY_DYN_HEADER

                                'PC・携帯共通
                                If (MailCategory = 0 Or MailCategory = 2 Or MailCategory = 4) _
                                            And CBool(.Item("HP公開")) Then
                                    If (CInt(.Item("公開オプション")) = 2 And cIniString.Dyn.AccountShow = True) Or (CInt(.Item("公開オプション")) = 0) Then
                                        If MailType = 0 Then
                                            rap = "詳細 : "
                                        End If
                                    End If
                                End If

                            ' The smartphone link reads SMF_Detail from the Dyn settings.
                            Case FIXED_KEY_SMF_LINK
                                'PC用
                                If MailType = 0 Then
                                    If (MailCategory = 0 Or MailCategory = 2 Or MailCategory = 4) _
                                        And CBool(.Item("HP公開")) Then

                                        ' The gating is the same as the Dyn link, but no SendType
                                        ' check is made, so the text link is produced for every
                                        ' SendType.
                                        If (CInt(.Item("公開オプション")) = 2 And cIniString.Dyn.AccountShow = True) Or (CInt(.Item("公開オプション")) = 0) Then
                                            ' For example, number 123 gives SMF_Detail & "123". As
                                            ' with the Dyn link, CLng means a DBNull number
                                            ' throws.
                                            rap = cIniString.Dyn.SMF_Detail & CLng(.Item("物件番号"))
                                        End If
                                    End If
                                Else
                                    If (MailCategory = 0 Or MailCategory = 2 Or MailCategory = 4) _
                                        And CBool(.Item("HP公開")) Then

                                        If (CInt(.Item("公開オプション")) = 2 And cIniString.Dyn.AccountShow = True) Or (CInt(.Item("公開オプション")) = 0) Then

                                            ' Same quoted-href cell as the Dyn link, with
                                            ' SMF_Detail as the base.
                                            rap = "<TD align=""middle""><FONT size=""2""><A href=""" & cIniString.Dyn.SMF_Detail & _
                                                    .Item("物件番号").ToString & _
                                                    """ target=""_blank"">詳細</A></FONT></TD>"

                                        Else

                                            rap = "<TD align=""middle"">　</TD>"

                                        End If

                                    Else
                                        rap = "<TD align=""middle"">　</TD>"
                                    End If
                                End If


                            ' Same gates as the SMF link. Only text mail gets the "スマートフォン : "
                            ' label, and HTML mail gets an empty string.
                            Case FIXED_KEY_SMF_HEADER

                                'PC・携帯共通
                                If (MailCategory = 0 Or MailCategory = 2 Or MailCategory = 4) _
                                            And CBool(.Item("HP公開")) Then
                                    If (CInt(.Item("公開オプション")) = 2 And cIniString.Dyn.AccountShow = True) Or (CInt(.Item("公開オプション")) = 0) Then
                                        If MailType = 0 Then
                                            rap = "スマートフォン : "
                                        End If
                                    End If
                                End If

                            ' This key always becomes an empty string.
                            Case FIXED_KEY_BUKKENNO

                                'PC/携帯

                            Case FIXED_KEY_ENSEN_HEADER
                                ' The header keys read configuration only, never the row, so they
                                ' are replaced the same way for every property.
                                rap = cIniString.Config.TrainNm
                            Case FIXED_KEY_EKI_HEADER
                                rap = cIniString.Config.StationNm
                            ' BCodeMode 0 labels the column 物件番号 and any other value 物件コード,
                            ' matching the choice made by the generic 物件番号/物件コード key.
                            Case FIXED_KEY_NUM_HEADER

                                'PC/携帯
                                rap = IIf(cIniString.Config.BCodeMode = 0, "物件番号", "物件コード").ToString
                            Case FIXED_KEY_NEAR_HEADER
                                'PC/携帯
                                '最寄ヘッダ.HTML変換
                                If MailType = 1 Then
                                    ' Only MailType exactly 1 gets a value, and any other MailType
                                    ' gets an empty string. A non-empty バス停種別 replaces the default
                                    ' header 最寄.
                                    rap = IIf(Not .Item("バス停種別").ToString = "", .Item("バス停種別").ToString, "最寄").ToString
                                End If

                            Case FIXED_KEY_NEARFACILIITIES
                                'PC/携帯
                                '施設+手段+時間
                                Dim stName As String = Trim(.Item("バス停名").ToString)
                                ' Both texts are trimmed, so a value of spaces alone counts as
                                ' empty in the test below.
                                Dim stType As String = Trim(.Item("バス停手段").ToString)
                                ' The time is converted implicitly to Integer. A DBNull time
                                ' throws, and the outer Catch logs and rethrows it.
                                Dim inTime As Integer = .Item("バス停時間")

                                ' The access method and time are shown only when name, method and
                                ' a non-negative time are all present. Otherwise only the name is
                                ' kept.
                                If Not stName = "" And Not stType = "" And inTime >= 0 Then
                                    ' The name is known to be non-empty here, so this always
                                    ' appends より.
                                    stName &= IIf(Not stName = "", "より", "").ToString
                                    ' The minutes are converted to full-width digits. For example,
                                    ' name 駅前, method バス and time 5 give "駅前よりバス５分", and a 最寄施設距離
                                    ' of 200 then adds " 200m".
                                    stType &= StrConv(inTime, VbStrConv.Wide) & "分"
                                Else
                                    ' Clearing stType keeps only the facility name, or nothing
                                    ' when the name is empty too.
                                    stType = ""
                                End If
                                stName &= stType

                                ' The distance is appended only when some text exists, so a bare
                                ' distance never shows. An empty result becomes "---".
                                If Not stName = "" And CInt(.Item("最寄施設距離").ToString) > 0 Then
                                    ' And does not short-circuit, so the CInt of 最寄施設距離 runs even
                                    ' when stName is empty. That column must therefore hold a
                                    ' number.
                                    stName &= " " & Trim(.Item("最寄施設距離").ToString) & "m"
                                End If
                                rap = IIf((stName = ""), "---", stName).ToString
                            ' 住所1 and 住所2 are joined with no separator. Both empty gives "---".
                            Case FIXED_KEY_ADDRESS

                                'PC/携帯
                                rap = IIf(Not .Item("住所1").ToString & .Item("住所2").ToString = "", .Item("住所1").ToString & .Item("住所2").ToString, "---").ToString
                            ' GetbeforePay gets the still-open cnDB. This is why the connection
                            ' stays open until the Finally.
                            Case FIXED_KEY_BEFOREPAY
                                'PC
                                'テキストメールは事前紹介料が設定されている場合のみ表示
                                ''事前紹介料
                                rap = GetbeforePay(cnDB, .Item("物件番号").ToString)
                            ' A non-zero room count and a non-empty 間取 are both needed. For
                            ' example, 3 and LDK give "3LDK", and 間取予備 S gives "3LDK+S". And
                            ' evaluates the CInt of 部屋数 in every case.
                            Case FIXED_KEY_LAYOUT
                                'PC/携帯
                                rap = IIf((Not CInt(.Item("部屋数")) = 0 And Not .Item("間取").ToString = ""), .Item("部屋数").ToString & .Item("間取").ToString & IIf(Not .Item("間取予備").ToString = "", "+" & .Item("間取予備").ToString, "").ToString, "---").ToString

                            Case FIXED_KEY_DELIVERY
                                'PC/携帯
                                '引渡時期
                                Dim deNm As String = Trim(.Item("引渡時期").ToString)
                                Dim deDay As String = Trim(.Item("引渡年月").ToString)
                                Dim strMonth As String
                                Dim strSeason As String
                                ' Only an empty 引渡時期 or 期日指定 with a stored date is rewritten. Any
                                ' other 引渡時期 text is shown as stored.
                                If (deNm = "" Or deNm = "期日指定") And Not deDay = "" Then

                                    ' Both sides are zero-padded yyyy/MM/dd text, so string order
                                    ' matches date order. A date before today shows 即時, and today
                                    ' or later shows the era year, month and season.
                                    If Format(Now, "yyyy/MM/dd") > Format(CDate(deDay), "yyyy/MM/dd") Then
                                        deNm = "即時"
                                    Else
                                        ' This assumes 引渡年月 holds the month at characters 6–7 and
                                        ' a season code in its last two characters, as in
                                        ' "yyyy/MM/xx".
                                        strMonth = deDay.Substring(5, 2)
                                        ' The last two characters go to DaysGetSeason for the
                                        ' season text.
                                        strSeason = DaysGetSeason(deDay.Substring(deDay.Length - 2, 2))
                                        ' ConvWareki gives the era-year text for the stored date,
                                        ' then the two month digits and 月, then the season.
                                        deNm = ConvWareki(CDate(deDay)) & strMonth & "月" & strSeason
                                    End If
                                End If
                                rap = IIf(deNm = "", "---", deNm).ToString
                            Case FIXED_KEY_VEHICLE_RESTRICTION
                                'PC/携帯
                                '駐車車両寸法制限
                                Dim strCar As String = ""
                                ' Val reads the leading number and gives 0 for empty or
                                ' non-numeric text, so such a size is left out.
                                If Val(.Item("車長").ToString) > 0 Then
                                    ' Only positive sizes are listed, separated by single spaces.
                                    ' For example, 車長 500 and 車幅 190 give "車長 500cm 車幅 190cm".
                                    strCar &= "車長 " & Val(.Item("車長").ToString) & "cm"
                                End If
                                If Val(.Item("車幅").ToString) > 0 Then
                                    strCar &= IIf(Not strCar = "", " ", "").ToString
                                    strCar &= "車幅 " & Val(.Item("車幅").ToString) & "cm"
                                End If
                                If Val(.Item("車高").ToString) > 0 Then
                                    strCar &= IIf(Not strCar = "", " ", "").ToString
                                    strCar &= "車高 " & Val(.Item("車高").ToString) & "cm"
                                End If
                                If Val(.Item("重量").ToString) > 0 Then
                                    strCar &= IIf(Not strCar = "", " ", "").ToString
                                    ' Weight uses the full-width ｔ unit, while the three sizes use
                                    ' cm.
                                    strCar &= "重量 " & Val(.Item("重量").ToString) & "ｔ"
                                End If
                                ' With no positive size at all, the result is "---".
                                rap = IIf(strCar = "", "---", strCar).ToString

                            Case FIXED_KEY_PARTS_FONT_COLOR

                                'PC
                                '文字部分.文字色
                                If MailType = 1 Then
                                    ' Rows alternate colours by Index: 0, 2, 4… use the even
                                    ' settings and 1, 3, 5… the odd ones. Text mail gets an empty
                                    ' value.
                                    If Index Mod 2 = 0 Then
                                        ' The colour settings are stored without "#", which is
                                        ' added here. For example, a setting of FFFFFF gives
                                        ' "#FFFFFF".
                                        rap = "#" & cIniString.Config.EkiEvenLineFont
                                    Else
                                        rap = "#" & cIniString.Config.EkiOddLineFont
                                    End If
                                End If

                            Case FIXED_KEY_PARTS_BACK_COLOR

                                'PC
                                '文字部分.背景色
                                If MailType = 1 Then
                                    If Index Mod 2 = 0 Then
                                        ' Background colours follow the same even/odd split by
                                        ' Index as the font colours above.
                                        rap = "#" & cIniString.Config.EkiEvenLine
                                    Else
                                        rap = "#" & cIniString.Config.EkiOddLine
                                    End If
                                End If

                            ' The address comes from configuration and is the same for every
                            ' property.
                            Case FIXED_KEY_MAIL

                                'PC/携帯
                                rap = cIniString.Config.Email

                            Case "[[ %Number% ]]"
                                'PC/携帯

                                rap = .Item("物件番号")
                                ' The number is converted to text by the assignment and then
                                ' prefixed. For example, 123 gives Edition_Symbol & "123".
                                rap = oFixedKey.GetBukkenNoAdd(rap)

                            ' The field is converted by assignment, and no edition prefix is
                            ' added, unlike the Number key.
                            Case "[[ %Code% ]]"
                                'PC/携帯

                                rap = .Item("物件コード")

                            Case "[[ %階/階迄/階建% ]]"
                                'DBコラム　T_物件> [階]部分の表示となります。
                                'DBコラム　T_物件> [階迄]部分の表示となります。
                                'DBコラム　T_物件> [階建]部分の表示となります。
                                'タグの出力は行いません。
                                'PC/携帯
                                rap = KaiStrMake(.Item("階"), .Item("階迄"), .Item("階建"))
                                ' A single full-width space from KaiStrMake means nothing to show
                                ' and is turned into "---".
                                rap = IIf(rap = "　", "---", rap).ToString

                            ' Distance wins over walking time. 距離 300 gives "300ｍ". With 距離 0 and
                            ' 徒歩 5 the result is "5分", 徒歩 0 still gives "0分", and only -1 or below
                            ' gives "---".
                            Case "[[ %徒歩距離% ]]"
                                'PC/携帯
                                rap = IIf(Val(.Item("距離")) > 0, Val(.Item("距離")) & "ｍ", _
                                          IIf(Val(.Item("徒歩")) > -1, Val(.Item("徒歩")) & "分", "---")).ToString
                            Case "[[ %徒歩距離2% ]]"
                                'PC/携帯
                                rap = IIf(Val(.Item("距離2")) > 0, Val(.Item("距離2")) & "ｍ", _
                                          IIf(Val(.Item("徒歩2")) > -1, Val(.Item("徒歩2")) & "分", "---")).ToString
                            Case "[[ %徒歩距離3% ]]"
                                'PC/携帯
                                rap = IIf(Val(.Item("距離3")) > 0, Val(.Item("距離3")) & "ｍ", _
                                          IIf(Val(.Item("徒歩3")) > -1, Val(.Item("徒歩3")) & "分", "---")).ToString
                            ' The header follows the same test as the value, so it reads 距離
                            ' exactly when the value is in metres.
                            Case "[[ %徒歩距離ヘッダ% ]]"
                                'PC/携帯
                                rap = IIf(Val(.Item("距離")) > 0, "距離", "徒歩").ToString
                            Case "[[ %徒歩距離ヘッダ2% ]]"
                                'PC/携帯
                                rap = IIf(Val(.Item("距離2")) > 0, "距離2", "徒歩2").ToString
                            Case "[[ %徒歩距離ヘッダ3% ]]"
                                'PC/携帯
                                rap = IIf(Val(.Item("距離3")) > 0, "距離3", "徒歩3").ToString
                            Case "[[ %種目% ]]"
                                'PC/携帯

                                rap = GetStrSyumoku(CInt(.Item("種別")), .Item("種目コード").ToString, True)
                                ' An empty result from GetStrSyumoku becomes "---".
                                rap = IIf(rap <> "", rap, "---").ToString

                            ' The area in ㎡ is multiplied by FUJITUBO and passed to VBVarOmit with
                            ' 2, then 坪 is appended. A zero or non-numeric area gives "---".
                            Case "[[ %面積(坪)% ]]"
                                'PC/携帯
                                rap = IIf(Val(.Item("面積㎡")) <> 0, VBVarOmit(Val(.Item("面積㎡")) * FUJITUBO, 2) & "坪", "---").ToString
                            ' Code 3 gives 必須 and code 1 gives 可, each followed by the company
                            ' name and fee when present, separated by spaces. For example, code 1
                            ' with only a fee of 5000 gives "可 5000". Code 2 gives 不可 and anything
                            ' else gives "---".
                            Case "[[ %保証会社詳細% ]]"
                                'PC/携帯
                                If Val(.Item("保証会社利用").ToString) = 3 Or Val(.Item("保証会社利用").ToString) = 1 Then
                                    If Val(.Item("保証会社利用").ToString) = 3 Then
                                        rap = "必須"
                                    Else
                                        rap = "可"
                                    End If
                                    If .Item("保証会社名").ToString <> "" Then
                                        rap &= " " & .Item("保証会社名").ToString
                                    End If
                                    If .Item("保証会社利用料").ToString <> "" Then
                                        rap &= " " & .Item("保証会社利用料").ToString
                                    End If
                                ElseIf Val(.Item("保証会社利用").ToString) = 2 Then
                                    rap = "不可"
                                Else
                                    rap = "---"
                                End If
                            Case "[[ %築年数% ]]"
                                ' ConvChikunen returns "" for an unparsable value, so such a value
                                ' or an empty 西暦築年月 gives "---". A building ten full years old
                                ' gives "築10年".
                                rap = IIf(Not (.Item("西暦築年月").ToString & "") = "" And Not oFixedKey.ConvChikunen(.Item("西暦築年月").ToString, "", "") = "", oFixedKey.ConvChikunen(.Item("西暦築年月").ToString, "", ""), "---").ToString
                            Case "[[ %和暦築年月(築年数)% ]]"
                                rap = TikuDateKanjiConv(.Item("和暦築年月").ToString & "").ToString
                                rap = IIf(rap <> "", rap, "---").ToString
                                ' The age in parentheses is appended only when the era text exists
                                ' and 西暦築年月 is non-empty. For example, ten full years add " ( 築10年
                                ' )".
                                rap = IIf(Not rap = "---" And Not (.Item("西暦築年月").ToString & "") = "", rap & oFixedKey.ConvChikunen(.Item("西暦築年月").ToString, " ( ", " )"), rap).ToString
                            Case "[[ %西暦築年月(築年数)% ]]"
                                'PC/携帯
                                rap = .Item("西暦築年月").ToString & ""
                                ' A non-empty value is expected as seven-character yyyy/MM text.
                                ' Month 00 shows only the year.
                                If rap <> "" Then
                                    '築年月 が 00固定 の場合、0000年00月 ではなく 0000年 だけの表示とする
                                    If Len(rap) = 7 AndAlso Right(rap, 2) = "00" Then
                                        rap = Left(rap, 4) & "年"

                                        '築年数の計算は行われます
                                        If Not oFixedKey.ConvChikunen(.Item("西暦築年月").ToString, " ( ", " )") = "" Then
                                            rap &= oFixedKey.ConvChikunen(.Item("西暦築年月").ToString, " ( ", " )")
                                        End If

                                    ElseIf Len(rap) = 7 AndAlso IsDate(.Item("西暦築年月").ToString) Then
                                        ' For example, "2000/04" gives "2000年04月", and then the
                                        ' age in parentheses if it can be computed.
                                        rap = Format(CDate(.Item("西暦築年月").ToString), "yyyy年MM月")

                                        '築年数の計算は行われます
                                        rap = IIf(Not oFixedKey.ConvChikunen(.Item("西暦築年月").ToString, " ( ", " )") = "", rap & oFixedKey.ConvChikunen(.Item("西暦築年月").ToString, " ( ", " )"), rap).ToString
                                    Else
                                        ' Any other non-empty form, for example one with a day
                                        ' part, becomes "---".
                                        rap = "---"
                                    End If
                                Else
                                    ' An empty 西暦築年月 still goes through TikuDateKanjiConv, and an
                                    ' empty result becomes "---".
                                    rap = TikuDateKanjiConv(.Item("西暦築年月").ToString & "")
                                    If rap = "" Then rap = "---"
                                End If


                            Case Else

                                ' Marks this key as generic, so the replacement step after the
                                ' Select checks its derived name against the row's columns.
                                bIsFixedKey = True
                                ' The brackets, percent signs and spaces are stripped to get the
                                ' column name. For example, "[[ %賃料% ]]" gives "賃料".
                                typeName = Replace(m_MatchKey(keyIdx), "[", "", , , CompareMethod.Binary)
                                typeName = Replace(typeName, "]", "", , , CompareMethod.Binary)
                                typeName = Trim(Replace(typeName, "%", "", , , CompareMethod.Binary))

                                ' Known column names get their own formatting. Any other name
                                ' reaches the type-based Case Else.
                                Select Case typeName
                                    Case "物件分類"

                                        'PC/携帯
                                        '0　通常　　1　商談中　　2　成約済　　3　部屋止
                                        Select Case CInt(.Item(typeName))
                                            Case 0
                                                rap = "通常"
                                            Case 1
                                                rap = "商談中"
                                            Case 2
                                                rap = "成約済"
                                            Case 3
                                                rap = "部屋止"
                                            Case Else
                                                rap = "---"
                                        End Select

                                    ' An empty postal code gives "---".
                                    Case "郵便番号"

                                        'PC
                                        rap = IIf(.Item(typeName).ToString <> "", .Item(typeName).ToString, "---").ToString

                                    ' Amount and unit must both be non-empty. For example, 2 and
                                    ' ヶ月 give "2ヶ月".
                                    Case "礼金", "敷金", "保証金"

                                        'PC/携帯
                                        rap = IIf(.Item(typeName).ToString <> "" And .Item(typeName & "単位").ToString <> "", .Item(typeName).ToString & .Item(typeName & "単位").ToString, "---").ToString
                                        ' A zero amount with a unit is replaced by the configured
                                        ' text only when the matching int flag is non-zero.
                                        ' Otherwise it shows as "0" plus the unit, for example
                                        ' "0ヶ月".
                                        If .Item(typeName).ToString = "0" And .Item(typeName & "単位").ToString <> "" Then
                                            ' Each of the three amounts has its own on/off flag
                                            ' and its own replacement text.
                                            Select Case typeName
                                                Case "礼金"
                                                    rap = IIf(cIniString.Config.intReikinZero <> 0, cIniString.Config.strReikinZero, rap).ToString
                                                Case "敷金"
                                                    rap = IIf(cIniString.Config.intShikikinZero <> 0, cIniString.Config.strShikikinZero, rap).ToString
                                                Case "保証金"
                                                    rap = IIf(cIniString.Config.intHosyoukinZero <> 0, cIniString.Config.strHosyoukinZero, rap).ToString
                                            End Select
                                        End If

                                    ' The same amount-plus-unit rule as 礼金, with no zero
                                    ' replacement.
                                    Case "調整費用"

                                        'PC/携帯
                                        rap = IIf(.Item(typeName).ToString <> "" And .Item(typeName & "単位").ToString <> "", .Item(typeName).ToString & .Item(typeName & "単位").ToString, "---").ToString
                                    Case "契約タイプ"

                                        'PC/携帯
                                        If Val(.Item("種別").ToString) <> P_PARKING Then
                                            ' Any value other than "0", including empty, is shown
                                            ' as 定期借家. 種別 2 gets "---" for every contract field
                                            ' here.
                                            rap = IIf(.Item(typeName).ToString = "0", "普通借家", "定期借家").ToString
                                        Else
                                            rap = "---"
                                        End If
                                    Case "契約更新期間"

                                        'PC/携帯
                                        If Val(.Item("種別").ToString) <> P_PARKING Then
                                            If .Item("契約タイプ").ToString = "1" Then
                                                ' This is only for 契約タイプ "1". For example, 2 years
                                                ' and 6 months give "2年6ヶ月". When both are zero the
                                                ' result is an empty string, not "---".
                                                rap = IIf(CInt(.Item(typeName).ToString) > 0, .Item(typeName).ToString & "年", "").ToString & _
                                                            IIf(CInt(.Item(typeName & "ヶ月").ToString) > 0, .Item(typeName & "ヶ月").ToString & "ヶ月", "").ToString
                                            Else
                                                rap = "---"
                                            End If
                                        Else
                                            rap = "---"
                                        End If
                                    ' 更新期間 applies only to 契約タイプ "0", the reverse of 契約更新期間, which
                                    ' applies to "1". Zero years gives "---".
                                    Case "更新期間"

                                        'PC/携帯
                                        If Val(.Item("種別").ToString) <> P_PARKING Then
                                            If .Item("契約タイプ").ToString = "0" Then
                                                rap = IIf(CInt(.Item(typeName).ToString) > 0, .Item(typeName).ToString & "年", "---").ToString
                                            Else
                                                rap = "---"
                                            End If
                                        Else
                                            rap = "---"
                                        End If

                                    Case "更新料金"

                                        'PC/携帯
                                        If Val(.Item("種別").ToString) <> P_PARKING Then
                                            If .Item("契約タイプ").ToString = "0" Then
                                                ' Only the units 円 and ヶ月 are formatted. Both
                                                ' convert the stored text, so an empty amount
                                                ' throws.
                                                If .Item(typeName & "単位").ToString = "円" Then
                                                    ' Zero is accepted. For example, 1234567 gives
                                                    ' "1,234,567円", and with the ヶ月 unit 1.5 gives
                                                    ' "1.5ヶ月" (up to two decimals). Any other unit shows
                                                    ' "---".
                                                    rap = IIf(CInt(.Item(typeName).ToString) >= 0, Format(CInt(.Item(typeName).ToString), "###,###,##0") & .Item(typeName & "単位").ToString, "---").ToString
                                                ElseIf .Item(typeName & "単位").ToString = "ヶ月" Then
                                                    ' "##0.##" drops trailing zeros. For example, 2
                                                    ' gives "2ヶ月" and 1.25 gives "1.25ヶ月".
                                                    rap = IIf(CDbl(.Item(typeName).ToString) >= 0, Format(Format(CDbl(.Item(typeName).ToString), "##0.##"), "") & .Item(typeName & "単位").ToString, "---").ToString
                                                Else
                                                    rap = "---"
                                                End If
                                            Else
                                                rap = "---"
                                            End If
                                        Else
                                            rap = "---"
                                        End If
                                    Case "めやす賃料"

                                        'PC/携帯
                                        If Val(.Item("種別").ToString) <> P_PARKING Then
                                            ' For example, 85000 gives "85,000円". Zero or a
                                            ' negative amount gives "---".
                                            rap = IIf(CInt(.Item(typeName).ToString) > 0, Format(CInt(.Item(typeName).ToString), "###,###,##0円"), "---").ToString

                                            ' When めやす表示 is false the amount is hidden even if it
                                            ' is positive.
                                            If StringToBool(.Item("めやす表示").ToString) = False Then
                                                rap = "---"

                                            End If
                                        Else
                                            rap = "---"
                                        End If
                                    Case "敷引_償却"

                                        'PC/携帯
                                        If Not .Item(typeName).ToString = "" And Not .Item(typeName & "単位").ToString = "" Then
                                            ' The 実費 unit shows 実費 whatever the amount.
                                            If StrComp(.Item(typeName & "単位").ToString, "実費") = 0 Then
                                                rap = "実費"
                                            Else
                                                If .Item(typeName).ToString = "0" Then
                                                    ' Zero becomes strShikibkiZero when intShikibkiZero
                                                    ' is non-zero. Otherwise it shows as "0" plus the
                                                    ' unit.
                                                    rap = IIf(cIniString.Config.intShikibkiZero <> 0, cIniString.Config.strShikibkiZero, .Item(typeName).ToString & .Item(typeName & "単位").ToString).ToString
                                                Else
                                                    rap = .Item(typeName).ToString & .Item(typeName & "単位").ToString
                                                End If
                                            End If
                                        Else
                                            rap = "---"
                                        End If

                                    ' Or is used here, so either the amount or the unit alone is
                                    ' enough. For example, an empty amount with unit ヶ月 gives
                                    ' "ヶ月".
                                    Case "客付"

                                        'PC/携帯
                                        rap = IIf(Not .Item(typeName).ToString = "" Or Not .Item(typeName & "単位").ToString = "", .Item(typeName).ToString & .Item(typeName & "単位").ToString, "---").ToString
                                    ' The unit column is 広告単位, not 広告料単位. Either part alone is
                                    ' shown, as with 客付.
                                    Case "広告料"

                                        'PC/携帯
                                        rap = IIf(Not .Item(typeName).ToString = "" Or Not .Item("広告単位").ToString = "", .Item(typeName).ToString & .Item("広告単位").ToString, "---").ToString
                                        If .Item(typeName).ToString = "0" And Not .Item("広告単位").ToString = "" Then
                                            rap = IIf(cIniString.Config.intKoukokuZero <> 0, cIniString.Config.strKoukokuZero, rap).ToString
                                        End If

                                    ' For example, 12345 gives "12,345円". Zero, negative or
                                    ' non-numeric values give "---".
                                    Case "火災保険料", "入居費用"

                                        'PC/携帯
                                        rap = IIf(Val(.Item(typeName)) > 0, Format(Val(.Item(typeName)), "###,##0") & "円", "---").ToString
                                    ' ReturnZeroOrNothing decides the text for this amount and
                                    ' zero notation type. Its "-" result is widened to "---". CInt
                                    ' of an empty value throws.
                                    Case "駐車場料金"

                                        'PC/携帯
                                        rap = ReturnZeroOrNothing(CInt(.Item(typeName).ToString), "", False, ZERO_NOTATION_TYPE.ZERO_TYUUSYA)
                                        rap = IIf(rap = "-", "---", rap).ToString
                                    Case "共益費_管理費"

                                        'PC/携帯
                                        rap = ReturnZeroOrNothing(CInt(.Item(typeName).ToString), "", False, ZERO_NOTATION_TYPE.ZERO_KANRIHI)
                                        rap = IIf(rap = "-", "---", rap).ToString
                                    Case "坪管理費"

                                        'PC/携帯
                                        rap = ReturnZeroOrNothing(CInt(.Item(typeName).ToString), "", False, ZERO_NOTATION_TYPE.ZERO_TSUBOKANRIHI)
                                        rap = IIf(rap = "-", "---", rap).ToString

                                    Case "賃料"

                                        'PC/携帯
                                        rap = IIf(Val(.Item(typeName)) > 0, Format(Val(.Item(typeName)), "###,##0") & "円", "---").ToString
                                        ' The replacement text is used only when it is configured
                                        ' as non-empty.
                                        If cIniString.Config.ChangingChinryo <> "" Then
                                            ' A configured ChangingChinryo is shown in place of
                                            ' "---" when there is no positive rent.
                                            rap = IIf(rap = "---", cIniString.Config.ChangingChinryo, rap).ToString
                                        End If

                                    Case "坪賃料"

                                        ' Properties of 種別 S_KYOJUU never show a per-坪 rent.
                                        If Val(.Item("種別")) = S_KYOJUU Then
                                            rap = "---"
                                        Else
                                            'PC/携帯
                                            rap = IIf(Val(.Item(typeName)) > 0, Format(Val(.Item(typeName)), "###,##0") & "円", "---").ToString
                                            If cIniString.Config.ChangingTuboChinryo <> "" Then
                                                rap = IIf(rap = "---", cIniString.Config.ChangingTuboChinryo, rap).ToString
                                            End If
                                        End If
                                    ' A DBNull amount (no matching Q_諸費用n row) or -1 gives "---",
                                    ' and AndAlso keeps CDbl off DBNull. Other amounts show as
                                    ' stored without separators. For example, 12000 gives
                                    ' "12000円".
                                    Case "諸費用額1", "諸費用額2", "諸費用額3", "諸費用額4"

                                        'PC/携帯
                                        rap = IIf(Not IsDBNull(.Item(typeName)) AndAlso CDbl(.Item(typeName)) <> -1, .Item(typeName).ToString & "円", "---").ToString
                                        ' Zero becomes strSyohiyouZero when intSyohiyouZero is
                                        ' non-zero, otherwise "0円".
                                        If .Item(typeName).ToString = "0" Then
                                            rap = IIf(cIniString.Config.intSyohiyouZero <> 0, cIniString.Config.strSyohiyouZero, Format(CInt(.Item(typeName).ToString), "###,##0") & "円").ToString
                                        End If

                                    ' The stored text is shown with 平米. For example, 45.5 gives
                                    ' "45.5平米".
                                    Case "面積㎡"

                                        'PC/携帯
                                        rap = IIf(Val(.Item(typeName)) > 0, .Item(typeName).ToString & "平米", "---").ToString

                                    ' Both keys follow BCodeMode, so either placeholder can show
                                    ' the prefixed number or the code.
                                    Case "物件番号", "物件コード"

                                        'PC/携帯
                                        If cIniString.Config.BCodeMode = 0 Then
                                            rap = .Item("物件番号").ToString
                                            rap = oFixedKey.GetBukkenNoAdd(rap)
                                        Else
                                            rap = .Item("物件コード").ToString
                                        End If

                                    Case "公開オプション"

                                        'PC/携帯
                                        '公開オプション
                                        '0　一般公開　　1　メール公開　　2　会員公開　　3　ラフ公開
                                        Select Case CInt(.Item(typeName))
                                            Case 0
                                                rap = "一般公開"
                                            Case 1
                                                rap = "メール公開"
                                            Case 2
                                                rap = "会員公開"
                                            Case 3
                                                rap = "ラフ公開"
                                            Case Else
                                                rap = "---"
                                        End Select

                                    ' Bus minutes need to be positive, so 0 gives "---". The
                                    ' walking-time case below accepts 0.
                                    Case "バス", "バス2", "バス3"

                                        '単位追加
                                        'PC/携帯
                                        rap = IIf(Val(.Item(typeName)) > 0, .Item(typeName).ToString & "分", "---").ToString

                                    ' Zero gives "0分", and only -1 or below gives "---".
                                    Case "徒歩", "徒歩2", "徒歩3", "バス停時間"

                                        '単位追加
                                        'PC/携帯
                                        rap = IIf(Val(.Item(typeName)) > -1, .Item(typeName).ToString & "分", "---").ToString
                                    ' A zero distance gives "---". The stored text is kept as is
                                    ' and followed by the full-width ｍ.
                                    Case "距離", "距離2", "距離3"

                                        'PC/携帯
                                        rap = IIf(Val(.Item(typeName)) > 0, .Item(typeName).ToString & "ｍ", "---").ToString

                                    ' CBool of a DBNull flag throws, which the outer Catch
                                    ' rethrows.
                                    Case "広告可"

                                        'PC/携帯
                                        rap = IIf(CBool(.Item(typeName)) = True, "広告可", "広告不可").ToString

                                    Case "HP公開"

                                        'PC/携帯
                                        rap = IIf(CBool(.Item(typeName)) = True, "公開", "非公開").ToString

                                    Case "和暦築年月"

                                        'PC/携帯
                                        rap = TikuDateKanjiConv(.Item(typeName).ToString)

                                    Case "西暦築年月"

                                        'PC/携帯
                                        rap = .Item(typeName).ToString ' .Item(typeName)の中身が日付型かチェック()
                                        ' For example, "2000/04" gives "2000年04月". Text that is
                                        ' not a date goes to TikuDateKanjiConv.
                                        If rap <> "" AndAlso IsDate(.Item(typeName).ToString) Then
                                            rap = Format(CDate(.Item(typeName).ToString), "yyyy年MM月")
                                        Else
                                            rap = TikuDateKanjiConv(.Item(typeName).ToString)
                                        End If

                                    Case "引渡年月"

                                        'PC/携帯
                                        If Not .Item(typeName).ToString = "" Then
                                            ' Same layout as the 引渡時期 key: year from characters
                                            ' 1–4, month from 6–7, and the season from the last
                                            ' two characters.
                                            rap = Left(Trim(.Item(typeName).ToString), 4) & "年" & _
                                                 Mid(Trim(.Item(typeName).ToString), 6, 2) & "月" & _
                                                 DaysGetSeason(Right(Trim(.Item(typeName).ToString), 2))
                                        Else
                                            rap = "---"
                                        End If


                                    ' The three floor fields go through FlrNumChng. An empty
                                    ' result becomes "---". CInt of DBNull throws.
                                    Case "階建", "階", "階迄"
                                        'PC/携帯
                                        rap = FlrNumChng(CInt(.Item(typeName)))
                                        rap = IIf(rap = "", "---", rap).ToString
                                    Case "総戸数"
                                        'PC/携帯
                                        If Val(.Item("種別").ToString) <> P_PARKING Then
                                            ' Val gives 0 for empty text, so a missing count shows
                                            ' "---".
                                            rap = IIf(Val(.Item(typeName).ToString) <> 0, Val(.Item(typeName).ToString) & "戸", "---").ToString
                                        Else
                                            ' For 種別 2 the count is in 区画 instead of 戸.
                                            rap = IIf(Val(.Item(typeName).ToString) <> 0, Val(.Item(typeName).ToString) & "区画", "---").ToString
                                        End If

                                    ' Val turns empty or non-numeric text into 0, so this key
                                    ' shows "0" rather than "---".
                                    Case "評価点"
                                        'PC/携帯
                                        rap = Val(.Item(typeName).ToString).ToString

                                    Case "確認予定日"
                                        'PC/携帯
                                        If Not .Item(typeName).ToString = "" Then
                                            ' Non-empty text that is not a date makes CDate throw,
                                            ' and the outer Catch rethrows it.
                                            rap = Format(CDate(.Item(typeName).ToString), "yyyy/MM/dd")
                                        Else
                                            rap = "---"
                                        End If

                                    ' Same codes as the detail key above, without the company name
                                    ' and fee.
                                    Case "保証会社利用"
                                        'PC/携帯
                                        If Val(.Item("保証会社利用").ToString) = 3 Then
                                            rap = "必須"
                                        ElseIf Val(.Item("保証会社利用").ToString) = 2 Then
                                            rap = "不可"
                                        ElseIf Val(.Item("保証会社利用").ToString) = 1 Then
                                            rap = "可"
                                        Else
                                            rap = "---"
                                        End If

                                    Case "小学校区"
                                        'PC/携帯
                                        If Not .Item(typeName).ToString = "" Then
                                            ' The school name is followed by " 350m" when the
                                            ' distance is 350. A zero or non-numeric distance adds
                                            ' nothing.
                                            rap = .Item(typeName).ToString & IIf(Val(.Item("小学校距離").ToString) > 0, " " & Val(.Item("小学校距離").ToString) & "m", "").ToString
                                        Else
                                            rap = "---"
                                        End If

                                    Case "中学校区"
                                        'PC/携帯

                                        If Not .Item(typeName).ToString = "" Then
                                            ' Same rule as 小学校区, using 中学校距離.
                                            rap = .Item(typeName).ToString & IIf(Val(.Item("中学校距離").ToString) > 0, " " & Val(.Item("中学校距離").ToString) & "m", "").ToString
                                        Else
                                            rap = "---"
                                        End If

                                    Case "小学校距離", "中学校距離", "最寄施設距離"


                                        'PC
                                        If Not Val(.Item(typeName).ToString) = 0 Then
                                            rap = .Item(typeName).ToString & "m"
                                        Else
                                            rap = "---"
                                        End If

                                    Case "確認日", "登録日"
                                        ' Empty or DBNull values fail IsDate and give "---".
                                        If IsDate(.Item(typeName).ToString) Then
                                            rap = Format(CDate(.Item(typeName).ToString), "yyyy/MM/dd")
                                        Else
                                            rap = "---"
                                        End If

                                    Case "車長", "車幅", "車高"
                                        'PC/携帯
                                        If Val(.Item(typeName).ToString) > 0 Then
                                            rap = .Item(typeName).ToString & "cm"
                                        Else
                                            rap = "---"
                                        End If

                                    Case "重量"
                                        'PC/携帯
                                        If Val(.Item(typeName).ToString) > 0 Then
                                            rap = .Item(typeName).ToString & "ｔ"
                                        Else
                                            rap = "---"
                                        End If
                                    Case "Webコメント", "携帯Webコメント"

                                        If Not .Item(typeName).ToString = "" Then
                                            ' The lazy match removes each tag separately, so
                                            ' "<b>a</b>" gives "a" rather than an empty string.
                                            rap = Regex.Replace(.Item(typeName).ToString, "\<.+?\>", "")
                                        Else
                                            rap = "---"
                                        End If

                                    Case Else

                                        ' Names on this list, and names that are no column, get
                                        ' no value. If one is a column of the row, its placeholder
                                        ' is replaced by an empty string, otherwise it stays in the
                                        ' text.
                                        ' "間取?" matches 間取 plus exactly one character, and "*単位"
                                        ' matches any name ending in 単位.
                                        If typeName Like "写真*" Or typeName Like "物件情報更新" Or typeName Like "沿線番号*" Or typeName Like "沿線表示番号*" Or _
                                           typeName Like "駅番号*" Or typeName Like "駅表示番号*" Or typeName Like "レインズ番号" Or typeName Like "メモ" Or _
                                           typeName Like "*単位" Or typeName Like "動画" Or typeName Like "間取?" Or typeName Like "種目コード" Or _
                                           typeName Like "特色コード" Or typeName Like "特選コード" Or typeName Like "画像コード" Or typeName Like "元付業者No" Or _
                                           typeName Like "客付業者No" Or typeName Like "間取番号" Or typeName Like "種別" Or typeName Like "仲介手数料" Or _
                                           typeName Like "仲介手数料単位" Or Not dtData.Columns.Contains(typeName) Then

                                        ElseIf dtData.Columns(typeName).DataType Is System.Type.GetType("System.Int16") Or _
                                           dtData.Columns(typeName).DataType Is System.Type.GetType("System.Int32") Or _
                                           dtData.Columns(typeName).DataType Is System.Type.GetType("System.Int64") Or _
                                           dtData.Columns(typeName).DataType Is System.Type.GetType("System.Single") Then
                                            ' Integer and Single columns share one branch. CInt
                                            ' rounds a Single before the comparison.
                                            Select Case typeName
                                                Case "部屋数"
                                                    ' For 部屋数, 0 means unset. For other numeric columns,
                                                    ' -1 is the unset marker.
                                                    rap = IIf(CInt(.Item(typeName)) <> 0, .Item(typeName).ToString, "---").ToString
                                                Case Else
                                                    ' For example, -1 gives "---" while 0 is shown as
                                                    ' "0". CInt of DBNull throws.
                                                    rap = IIf(CInt(.Item(typeName)) <> -1, .Item(typeName).ToString, "---").ToString
                                            End Select

                                        ElseIf dtData.Columns(typeName).DataType Is System.Type.GetType("System.Double") Then
                                            ' Double columns use the same -1 marker without
                                            ' rounding.
                                            rap = IIf(CDbl(.Item(typeName)) <> -1, .Item(typeName).ToString, "---").ToString

                                        ElseIf dtData.Columns(typeName).DataType Is System.Type.GetType("System.String") Then
                                            ' An empty or DBNull string gives "---".
                                            rap = IIf(.Item(typeName).ToString <> "", .Item(typeName).ToString, "---").ToString

                                        ElseIf dtData.Columns(typeName).DataType Is System.Type.GetType("System.Boolean") Then
                                            ' A True value shows as "True", and False shows as
                                            ' "---".
                                            rap = IIf(CBool(.Item(typeName)) = True, .Item(typeName).ToString, "---").ToString

                                        Else

                                            ' Other types, such as dates, show their ToString
                                            ' text. DBNull gives an empty string, so it becomes
                                            ' "---".
                                            rap = IIf(.Item(typeName).ToString <> "", .Item(typeName).ToString, "---").ToString

                                        End If
                                End Select
                        End Select

                        If bIsFixedKey = True Then
                            ' Generic keys are replaced only when typeName is a real column. Fixed
                            ' keys above are always replaced, even with an empty rap, which
                            ' removes the placeholder.
                            For i As Integer = 0 To dtData.Columns.Count - 1
                                ' A linear scan over the columns. The first exact name match
                                ' replaces every occurrence of the key and stops the scan.
                                If dtData.Columns.Item(i).ColumnName = typeName Then
                                    tmpText = Replace(tmpText, m_MatchKey(keyIdx), rap, , , CompareMethod.Binary)
                                    Exit For
                                End If
                            Next

                        Else
                            ' Every occurrence is replaced, with a case- and width-sensitive
                            ' match.
                            tmpText = Replace(tmpText, m_MatchKey(keyIdx), rap, , , CompareMethod.Binary)

                        End If

                    Next
                End With


                ' This runs only when a row was found and after every key has been replaced.
                tmpText = RePlaceDaedFixedKey(tmpText)
                '物件情報キー置換

                ret = tmpText

            Else
                ' With no row, the text goes back untouched, placeholders included.
                ret = strText
            End If

        Catch ex As Exception
            ' The message is logged with the method tag before the exception leaves the method.
            cLog.WriteLog("【GetBukkenFieldData】" & ex.Message)

            ' Replacement errors propagate after logging. The Finally block still closes the
            ' connection and disposes the table.
            Throw

        Finally
            ' Runs on success too, so the connection opened for the lookup is closed after
            ' GetbeforePay has used it.
            If Not cnDB Is Nothing Then
                clsDB.CloseDB(cnDB)
            End If
            If Not IsNothing(dtData) Then
                dtData.Dispose()
                dtData = Nothing
            End If
        End Try

        ' Reached only when nothing was rethrown. It returns either the replaced text or strText.
        Return ret
    End Function


End Class
