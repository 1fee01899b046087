' Builds one customer's property-listing mail, sends it over SMTP and records it. GetSendData
' works out a row limit and an ORDER BY clause from configuration, and GetEstateOfCust uses them
' to fetch the customer's properties. ReadTemplate fills a text or HTML template with customer and
' property values and then strips any keys left over. MailSend gathers recipients, composes and
' authenticates, starts an asynchronous send and blocks until EndSend clears SendWait. After a
' successful send it stores the message as a .eml file and calls SaveMailData, using one GUID as
' both the file name and the row's GOID.
Imports System.Text.RegularExpressions

Partial Public Class clsMailCreate

    ''' <summary>
    ''' Returns the customer's properties for one mail. SendType 0 takes MailCount as the row limit
    ''' and any other value takes MailCountPh.
    ''' </summary>
    Private Function GetSendData(ByVal CustRow As DataRow, ByVal SendType As Integer, ByVal MailCategory As Integer) As DataTable
        Dim Dt As DataTable = Nothing

        Dim MaxCount As Integer
        Dim SortExpression As String = ""
        Dim SortColumn As String = ""
        ' With SortItem "A, B" and SortMode "ASC", the clause becomes " ORDER BY 選択送信リスト.希望番号 ASC,
        ' T_取扱物件.A ASC, T_取扱物件.B ASC, T_取扱物件.物件番号 DESC".
        Try
            Select Case SendType
                Case 0
                    '通常送信
                    MaxCount = cIniString.Config.MailCount
                Case Else
                    '携帯送信
                    MaxCount = cIniString.Config.MailCountPh
            End Select

            'ソート
            If Not cIniString.Config.SortItem.Trim = "" Then
                Dim SortItemArray() As String = Split(cIniString.Config.SortItem, ",")
                For Each SortColumn In SortItemArray
                    If Not SortExpression = "" Then
                        SortExpression = SortExpression & ", "
                    End If
                    SortExpression = SortExpression & "T_取扱物件." & SortColumn.Trim & " " & cIniString.Config.SortMode
                Next
                If Not SortExpression = "" Then
                    ' 希望番号 always sorts first and 物件番号 DESC always sorts last. The configured
                    ' columns therefore only order rows that share a 希望番号, and the final key
                    ' breaks ties.
                    SortExpression = " ORDER BY 選択送信リスト.希望番号 ASC, " & SortExpression & ", T_取扱物件.物件番号 DESC"
                End If
            Else
                SortExpression = " ORDER BY 選択送信リスト.希望番号 ASC, T_取扱物件.物件番号 DESC"
            End If

            Dt = GetEstateOfCust(CustRow, MaxCount, MailCategory, SortExpression)

            Return Dt

        Catch ex As Exception
            ' Dt is assigned only when GetEstateOfCust returns, so a failure inside that call
            ' leaves it Nothing. The original exception is rethrown after logging.
            cLog.WriteLog("【GetSendData】" & ex.Message)
            If Not Dt Is Nothing Then
                Dt.Dispose()
                Dt = Nothing
            End If
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' The connection is opened and closed inside this call, even on success. Callers therefore
    ''' work with a DataTable whose connection is already closed.
    ''' </summary>
    Private Function GetEstateOfCust(ByVal CustRow As DataRow, ByVal MaxCount As Integer, ByVal MailCategory As Integer, ByVal SortOrder As String) As DataTable
        Dim CnSend As OleDb.OleDbConnection = Nothing
        Dim DtSend As DataTable = Nothing

        Try
            CnSend = clsDB.OpenDB(False)

            DtSend = cSendData.GetEstateFromCust(CnSend, CustRow("顧客番号"), cIniString.Config.RequestMax, MailCategory, MaxCount, SortOrder)

            Return DtSend

        Catch ex As Exception
            cLog.WriteLog("【GetEstateOfCust】" & ex.Message)
            Throw
        Finally
            If Not CnSend Is Nothing Then
                clsDB.CloseDB(CnSend)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns SendResult. It is False only when EndSend reports an asynchronous error. Failures
    ''' while composing, authenticating or storing are logged and rethrown.
    ''' </summary>
    Private Function MailSend(ByVal CustRow As DataRow, ByVal MailSubject As String, ByVal MailBody As String, ByVal HtmlBody As String, ByVal SendType As Integer) As Boolean

        Dim MailEmail As String = ""

        Dim objText As Dart.PowerTCP.SecureMail.MessagePartStream = Nothing
        Dim objHtml As Dart.PowerTCP.SecureMail.MessagePartStream = Nothing
        '送信実行
        Dim objSmtp As Dart.PowerTCP.SecureMail.Smtp
        '送信メール
        Dim objMail As Dart.PowerTCP.SecureMail.MessageStream
        Dim EmlGuid As Guid

        cLog.WriteLog("【MailSend】[顧客番号：" & CustRow("顧客番号").ToString() & "][顧客名：" & CustRow("氏名").ToString() & "]送信開始")
        Me.ResultWrite.WriteResult("送信開始", True)

        ' Each address is used only when it is non-blank and its own send flag is true, and the
        ' chosen addresses are joined with ";". For example, with Email blank and Email2 "a@x" and
        ' Email3 "b@x" both flagged, the result is "a@x;b@x". SendType 0 reads the PC fields and
        ' any other value reads the 携帯 fields.
        Select Case SendType
            Case 0
                '通常送信
                If Not CustRow("Email").ToString.Trim = "" And CustRow("Email送信") Then
                    MailEmail = CustRow("Email").ToString.Trim
                End If
                If Not CustRow("Email2").ToString.Trim = "" And CustRow("Email送信2") Then
                    If MailEmail = "" Then
                        MailEmail = CustRow("Email2").ToString.Trim
                    Else
                        MailEmail = MailEmail & ";" & CustRow("Email2").ToString.Trim
                    End If
                End If
                If Not CustRow("Email3").ToString.Trim = "" And CustRow("Email送信3") Then
                    If MailEmail = "" Then
                        MailEmail = CustRow("Email3").ToString.Trim
                    Else
                        MailEmail = MailEmail & ";" & CustRow("Email3").ToString.Trim
                    End If
                End If
            Case Else
                '携帯送信
                If Not CustRow("携帯Email").ToString.Trim = "" And CustRow("携帯送信") Then
                    MailEmail = CustRow("携帯Email").ToString.Trim
                End If
                If Not CustRow("携帯Email2").ToString.Trim = "" And CustRow("携帯送信2") Then
                    If MailEmail = "" Then
                        MailEmail = CustRow("携帯Email2").ToString.Trim
                    Else
                        MailEmail = MailEmail & ";" & CustRow("携帯Email2").ToString.Trim
                    End If
                End If
                If Not CustRow("携帯Email3").ToString.Trim = "" And CustRow("携帯送信3") Then
                    If MailEmail = "" Then
                        MailEmail = CustRow("携帯Email3").ToString.Trim
                    Else
                        MailEmail = MailEmail & ";" & CustRow("携帯Email3").ToString.Trim
                    End If
                End If
        End Select

        ' The GUID is made before sending so that the same "B"-format string names the stored .eml
        ' file and fills the GOID column in SaveMailData.
        EmlGuid = System.Guid.NewGuid
        objMail = New Dart.PowerTCP.SecureMail.MessageStream

        objMail.To.Clear()
        objMail.CC.Clear()
        objMail.Parts.Simple.Clear()
        objMail.Attachments.Clear()
        ' Sender address and display name come from the first row of DtAccount. The display name
        ' also goes through half-width kana widening.
        objMail.From = New Dart.PowerTCP.SecureMail.MailAddress(Me.cSendData.DtAccount.Rows(0)("Email").ToString.Trim)
        objMail.From.Friendly = ReplacingProhibitionWord(Me.cSendData.DtAccount.Rows(0)("名前").ToString.Trim)
        AddAddresses(objMail.To, MailEmail)
        ' BccAddress may hold several addresses separated by ";", split the same way as the To
        ' list.
        If Not Me.cIniString.Config.BccAddress.Trim = "" Then
            AddAddresses(objMail.Bcc, Me.cIniString.Config.BccAddress.Trim)
        End If
        objMail.Subject = Me.ReplacingProhibitionWord(MailSubject.Trim)
        ' The read-receipt header is added only when SendOpenConfirm equals 1, and receipts go to
        ' the account's own address.
        If cIniString.Config.SendOpenConfirm = 1 Then
            '開封確認のためのヘッダ追加
            objMail.Header.Add("Disposition-Notification-To: " & Me.cSendData.DtAccount.Rows(0)("Email").ToString.Trim)
        End If
        objMail.Position = 0
        '文字コードの設定
        Try
            ' An empty HtmlBody yields a single text body. Otherwise the mail is
            ' multipart/alternative, with the text part first and the HTML part second, both
            ' iso-2022-jp and 7-bit. Only the text parts are wrapped by LineChangeSplit.
            If HtmlBody = "" Then
                'テキスト
                objMail.Text = Me.LineChangeSplit(Me.ReplacingProhibitionWord(MailBody.Trim))
            Else
                objMail.ContentType = "multipart/alternative"
                objText = New Dart.PowerTCP.SecureMail.MessagePartStream
                objText.Charset = "iso-2022-jp"
                objText.ContentEncoding = Dart.PowerTCP.SecureMail.ContentEncoding.SevenBit
                objText.ContentType = "text/plain"
                objText.Text = Me.LineChangeSplit(Me.ReplacingProhibitionWord(MailBody.Trim))
                objMail.Parts.Simple.Add(objText)
                objHtml = New Dart.PowerTCP.SecureMail.MessagePartStream
                objHtml.Charset = "iso-2022-jp"
                objHtml.ContentEncoding = Dart.PowerTCP.SecureMail.ContentEncoding.SevenBit
                objHtml.ContentType = "text/html"
                objHtml.Text = Me.ReplacingProhibitionWord(HtmlBody.Trim)
                objMail.Parts.Simple.Add(objHtml)
            End If
            ' Pauses the calling thread SendTimeSpan seconds before every send, so a value of 3
            ' adds 3000 ms per mail.
            System.Threading.Thread.Sleep(Me.cIniString.Config.SendTimeSpan * 1000)

            objSmtp = New Dart.PowerTCP.SecureMail.Smtp
            With Me.cSendData.DtAccount.Rows(0)
                objSmtp.Security = Dart.PowerTCP.SecureMail.Security.None
                objSmtp.Server = .Item("SMTP").ToString.Trim()
                objSmtp.ServerPort = .Item("SMTPポート番号")
                ' SMTP認証 0 sends without login, and 3 logs in to POP first. A value of 2 uses
                ' SMTP認証アカウント with SmtpPass, and any other nonzero value, such as 1, uses アカウント名
                ' with PopPass.
                If Not CInt(.Item("SMTP認証")) = 3 Then
                    If Not CInt(.Item("SMTP認証")) = 0 Then
                        'SMTP認証
                        objSmtp.Username = .Item(IIf(Not CInt(.Item("SMTP認証")) = 2, "アカウント名", "SMTP認証アカウント").ToString).ToString.Trim
                        objSmtp.Password = IIf(Not CInt(.Item("SMTP認証")) = 2, Me.cIniString.PopPass, Me.cIniString.SmtpPass).ToString.Trim
                    End If
                Else
                    'POPログインしてから送信
                    Using objPop As New Dart.PowerTCP.SecureMail.Pop()
                        ' The POP session is opened and closed completely before the SMTP send
                        ' starts. The POP host comes from the account row, and the password is
                        ' always PopPass.
                        objPop.Login(.Item("POP3").ToString.Trim, .Item("アカウント名").ToString.Trim, Me.cIniString.PopPass, Dart.PowerTCP.SecureMail.PopLoginMethod.UserPass)
                        objPop.Logout()
                    End Using
                End If

                ' タイムアウト is stored in seconds and converted here, so 30 becomes 30000 ms.
                objSmtp.Timeout = CInt(.Item("タイムアウト")) * 1000
            End With

            '非同期　データ送信進捗状況通知イベント
            AddHandler objSmtp.Progress, AddressOf Me.Progress
            '非同期　送信完了通知イベント
            AddHandler objSmtp.EndSend, AddressOf Me.EndSend
            ' Resets the listener's progress display before any Progress events arrive for this
            ' message.
            RaiseEvent OneMailProgressZero()
            '送信実行
            cLog.WriteLog("【MailSend】[送信実行]")
            ' Set before BeginSend, because EndSend may run before BeginSend returns. From here
            ' EndSend is the only place that clears SendWait, and SendResult stays True unless
            ' EndSend sees an exception.
            Me.SendWait = True
            Me.SendResult = True
            objSmtp.BeginSend(objMail, objMail)

            '送信完了待ち
            Do While Me.SendWait
                ' Polls every 100 ms, so the caller sees MailSend as synchronous even though the
                ' send itself is asynchronous.
                System.Threading.Thread.Sleep(100)
            Loop
            '送信済フォルダにデータ保存
            Dim strPath As String
            ' The folder path depends on SelectNumString and is created on first use.
            ' FileMode.Create overwrites a file with the same GUID name. Nothing is stored when
            ' the send failed.
            If Me.SendResult Then
                strPath = Application.StartupPath & "\mail" & Me.cIniString.SelectNumString & "\送信済フォルダ"
                If System.IO.Directory.Exists(strPath) = False Then
                    System.IO.Directory.CreateDirectory(strPath)
                End If
                Dim fs As System.IO.FileStream = New System.IO.FileStream(strPath & "\" & EmlGuid.ToString("B") & ".eml", System.IO.FileMode.Create)
                Try
                    objMail.Store(fs)
                Catch ex As Exception
                    cLog.WriteLog("【MailSend】" & ex.Message)
                    Throw
                Finally
                    If Not fs Is Nothing Then
                        fs.Close()
                        fs.Dispose()
                        fs = Nothing
                    End If
                End Try
            End If

            ' Both handlers are detached before Close and Dispose, so the Smtp object no longer
            ' calls back into this instance.
            If Not objMail Is Nothing Then
                objMail.Close()
                objMail.Dispose()
                objMail = Nothing
            End If
            If Not objSmtp Is Nothing Then
                RemoveHandler objSmtp.Progress, AddressOf Me.Progress
                '非同期　送信完了通知イベント
                RemoveHandler objSmtp.EndSend, AddressOf Me.EndSend
                objSmtp.Close()
                objSmtp.Dispose()
                objSmtp = Nothing
            End If

            Me.ResultWrite.WriteResult("送信終了", True)

            ' A failed send still writes "送信終了" and returns False, but it leaves no database row
            ' and no stored file.
            If Me.SendResult Then
                SaveMailData(CustRow, EmlGuid, MailSubject)
            End If

            MailSend = Me.SendResult

        Catch ex As Exception
            cLog.WriteLog("【MailSend】" & ex.Message)
            ' Only the two part streams are released here before the exception is rethrown to the
            ' caller.
            If Not objText Is Nothing Then
                objText.Dispose()
                objText = Nothing
            End If
            If Not objHtml Is Nothing Then
                objHtml.Dispose()
                objHtml = Nothing
            End If
            Throw
        Finally
        End Try

    End Function

    '送信進捗イベント宣言
    Public Event OneMailProgressChange As OneMailProgressChangeEventHandler

    '非同期　データ送信進捗状況通知イベント
    Private Sub Progress(ByVal sender As Object, ByVal e As Dart.PowerTCP.SecureMail.ProgressEventArgs)
        ' Forwards the byte length and position with a first argument of 0. A subscriber's
        ' exception is logged and swallowed rather than raised on the thread that fires Progress.
        Try
            cLog.WriteLog("【Progress】[送信中]")
            RaiseEvent OneMailProgressChange(0, e.Length, e.Position)
        Catch ex As Exception
            cLog.WriteLog("【Progress】" & ex.Message)
        End Try
    End Sub
    '送信進捗ゼロイベント宣言
    Public Event OneMailProgressZero As OneMailProgressZeroEventHandler

    ''' <summary>
    ''' Completion handler for BeginSend. It may run on another thread while MailSend is polling.
    ''' </summary>
    Private Sub EndSend(ByVal sender As Object, ByVal e As Dart.PowerTCP.SecureMail.SmtpEventArgs)

        cLog.WriteLog("【EndSend】[送信後]")
        '非同期送信エラー
        If Not e.Exception Is Nothing Then
            cLog.WriteLog("【EndSend】[非同期送信エラー]" & e.Exception.Message)
            Me.ResultWrite.WriteResult("[非同期送信エラー]" & vbCrLf & e.Exception.Message, True)
            ' SendResult is set to False before SendWait is cleared. That way, when the wait loop
            ' exits, MailSend already reads the final result.
            Me.SendResult = False
        End If

        Me.SendWait = False

    End Sub

    ''' <summary>
    ''' Splits the text on CRLF and cuts every line longer than AutoReturn characters into chunks of
    ''' exactly AutoReturn characters. With AutoReturn 5, "abcdefghijkl" becomes "abcde", "fghij",
    ''' "kl". A line of exactly AutoReturn characters is kept whole, and lengths are counted in
    ''' characters, not bytes.
    ''' </summary>
    Private Function LineChangeSplit(ByVal MsgText As String) As String
        ' 改行で配列に格納する
        Dim MsgLine() As String = Nothing
        Dim BeBuffer As String = ""
        Dim Buffer As String = ""
        MsgLine = Split(MsgText, vbCrLf)
        '１行ごとに文字数オーバーで改行挿入
        For i As Integer = 0 To MsgLine.Length - 1
            ' The separator is added only once BeBuffer holds text. Leading empty lines therefore
            ' vanish, so "", "", "X" yields just "X".
            If Not BeBuffer = "" Then
                BeBuffer = BeBuffer & vbCrLf
            End If
            If MsgLine(i).Length > cIniString.Config.AutoReturn Then
                Buffer = MsgLine(i)
                '文字数オーバー分を字送りしながら表示
                Do While Buffer.Length > cIniString.Config.AutoReturn
                    BeBuffer = BeBuffer & Buffer.Substring(0, cIniString.Config.AutoReturn) & vbCrLf
                    Buffer = Buffer.Substring(cIniString.Config.AutoReturn)
                Loop
                '最後に残った最大文字数以内の文字列を表示
                BeBuffer = BeBuffer & Buffer
            Else
                BeBuffer = BeBuffer & MsgLine(i)
            End If
        Next
        Return BeBuffer
    End Function

    '半角カナを全角に置換する
    Private Function ReplacingProhibitionWord(ByRef word As String) As String
        ' Matches runs of half-width katakana and punctuation (U+FF61 to U+FF9F) and hands each
        ' run to HarfKanaReplacer. All other text passes through unchanged.
        Return Regex.Replace(word, "[\uFF61-\uFF9F]+", New MatchEvaluator(AddressOf HarfKanaReplacer))
    End Function

    Private Function HarfKanaReplacer(ByVal m As Match) As String
        ' Widens the whole matched run at once with StrConv, so "ｱｲ" becomes "アイ".
        Return StrConv(m.ToString(), VbStrConv.Wide, 0)
    End Function

    Private Sub AddAddresses(ByVal MailAddresses As Dart.PowerTCP.SecureMail.MailAddresses, ByVal AddressList As String)
        ' Each ";"-separated piece is trimmed and added as its own address, in the order given.
        Dim ArrAddress() As String = AddressList.Split(";")
        Dim Address As String
        For Each Address In ArrAddress
            MailAddresses.Add(New Dart.PowerTCP.SecureMail.MailAddress(Address.Trim()))
        Next
    End Sub

    ''' <summary>
    ''' Joins the 物件番号 of every row with commas in table order, so rows 10, 12 and 15 give
    ''' "10,12,15". A missing or empty table gives "", and so does any error, which is only logged.
    ''' </summary>
    Private Function GetSendBukkenNo(ByVal CustRow As DataRow, ByVal DtSend As DataTable) As String
        Dim SendBukkenNo As String = ""
        Try
            If Not DtSend Is Nothing AndAlso DtSend.Rows.Count > 0 Then
                For i As Integer = 0 To DtSend.Rows.Count - 1
                    If i = 0 Then
                        SendBukkenNo = DtSend.Rows(i)("物件番号").ToString
                    Else
                        SendBukkenNo = SendBukkenNo & "," & DtSend.Rows(i)("物件番号").ToString
                    End If
                Next
            End If
            Return SendBukkenNo

        Catch ex As Exception
            cLog.WriteLog("【GetSendBukkenNo】" & ex.Message)
            SendBukkenNo = ""
            Return SendBukkenNo
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row describing the sent mail into the table メールフォルダ followed by SelectNumString,
    ''' the same suffix used for the .eml folder.
    ''' </summary>
    Private Sub SaveMailData(ByVal CustRow As DataRow, ByVal myGuid As Guid, ByVal strSubject As String)
        Dim CnMailSend As OleDb.OleDbConnection = Nothing
        Dim strSQL As String = ""
        Dim blnRtn As Boolean
        ' Now is read once, so 受信日 and 受信時間 are taken from the same moment.
        Dim dtNow As DateTime = Now

        Try
            CnMailSend = clsDB.OpenDB(True)

            ' Text values have single quotes doubled before being quoted, while 顧客番号 and the
            ' account's 番号 go in unquoted. 保存フォルダ names the folder where MailSend stored the .eml
            ' file.
            strSQL = "INSERT INTO メールフォルダ" & _
                        cIniString.SelectNumString & _
                        " (GOID, 顧客番号, フラグ, 重要度, 受信日, 受信時間, 件名, 差出人, アドレス, 添付ファイル数, 保存フォルダ, アカウントID, 担当ID, 分類, PIN) VALUES ('" & _
                        myGuid.ToString("B") & "', " & _
                        CustRow("顧客番号").ToString & _
                        ", 3, 3, '" & _
                        Format(dtNow, "yyyy/MM/dd") & "', '" & _
                        Format(dtNow, "HH:mm:ss") & "', '" & _
                        Replace(strSubject, "'", "''") & "', '" & _
                        Replace(Me.cSendData.DtAccount.Rows(0)("名前").ToString(), "'", "''") & "', '" & _
                        Replace(Me.cSendData.DtAccount.Rows(0)("Email").ToString(), "'", "''") & "', " & _
                        "0, '送信済フォルダ\', " & _
                        Me.cSendData.DtAccount.Rows(0)("番号").ToString() & _
                        ", 0, 1, False)"

            blnRtn = clsDB.UpdateData(CnMailSend, strSQL)

        Catch ex As Exception
            cLog.WriteLog("【SaveMailData】" & ex.Message)
            Throw
        Finally
            If Not CnMailSend Is Nothing Then
                clsDB.CloseDB(CnMailSend)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Selects a template by SendType and MailType. SendType 0 with MailType 0 gives the text
    ''' template, and SendType 0 with any other MailType gives HTML. Any other SendType gives the
    ''' phone text template, whatever MailType is.
    ''' </summary>
    Private Function ReadTemplate(ByVal CustRow As DataRow, _
                                  ByVal DtEstate As DataTable, _
                                  ByVal SendType As Integer, _
                                  ByVal MailType As Integer, _
                                  ByVal MailCategory As Integer) As String

        Dim FixedKey As String
        Dim Replacement As String
        Dim Template As String
        Dim TemplateTitle As String
        Dim TemplateParts As String
        Dim i As Integer, ctr As Integer

        '読み込み
        If SendType = 0 Then
            If MailType = 0 Then
                'テキスト
                Template = Me.cHinagata.TextTemplates.Matching_c
                ' 全文表示の旧メールでは、１回目の挿入メールのみ２重になることがある
                Template = Template.Replace(vbCrLf & FIXED_KEY_TITLE & "様向け　物件情報" & vbCrLf, "")
                TemplateParts = Me.cHinagata.TextTemplates.Matching_parts
                TemplateTitle = ""
            Else
                'HTML
                Template = Me.cHinagata.HtmlTemplates.Matching_c
                ' Rewrites the charset declaration in the HTML template to match the iso-2022-jp
                ' encoding that MailSend gives the HTML part.
                Template = Template.Replace("Shift_JIS", "iso-2022-jp")
                ' 全文表示の旧メールでは、１回目の挿入メールのみ２重になることがある
                Template = Template.Replace(FIXED_KEY_TITLE & "様向け　物件情報", "")
                TemplateParts = Me.cHinagata.HtmlTemplates.Matching_parts
                TemplateTitle = ""
            End If
        Else
            'テキスト
            Template = Me.cHinagata.TextTemplates.Matching_ph
            TemplateParts = Me.cHinagata.TextTemplates.Matching_parts_ph
            TemplateTitle = ""
        End If

        ctr = 0
        ' Visits key indexes from 0 through KEY_INDEX_MIDDLE, one per pass, and stops early as
        ' soon as FixedKeyCheck returns False for the template as it stands.
        Do
            Replacement = ""
            FixedKey = ""
            'キーのみを置換する
            If FixedKeyCheck(Template) = False Then
                Exit Do
            End If

            ' Only the listed ctr values name a key. The three header cases do so only for HTML,
            ' so in text mail those keys survive until RePlaceDaedFixedKey removes them.
            Select Case ctr
                Case FIXED_KEY_INDEX.ENUM_KEY_TITLE
                    'ダイレクトメール名
                    Replacement = CustRow("氏名").ToString()
                    FixedKey = FIXED_KEY_TITLE
                Case FIXED_KEY_INDEX.ENUM_KEY_REQEST
                    '希望条件タイトル
                    Replacement = ""
                    FixedKey = FIXED_KEY_REQEST
                Case FIXED_KEY_INDEX.ENUM_KEY_PARTS
                    '物件情報
                    For i = 0 To DtEstate.Rows.Count - 1
                        GetFixedKeyFromText(TemplateParts)
                        Replacement = Replacement & GetBukkenFieldData(TemplateParts, DtEstate.Rows(i)("物件番号").ToString, i + 1, MailCategory, SendType, MailType)
                    Next
                    FixedKey = FIXED_KEY_PARTS
                Case FIXED_KEY_INDEX.ENUM_KEY_PARTS_HEADBACK_COLOR
                    ' The colour keys are replaced with "" in text mail and removed. In HTML mail
                    ' the configured value gets a "#" prefix, so "336699" becomes "#336699".
                    If MailType = 1 Then
                        Replacement = "#" & Me.cIniString.Config.EkiTitle
                    End If
                    FixedKey = FIXED_KEY_PARTS_HEADBACK_COLOR
                Case FIXED_KEY_INDEX.ENUM_KEY_PARTS_HEADFONT_COLOR
                    If MailType = 1 Then
                        Replacement = "#" & Me.cIniString.Config.EkiTitleFont
                    End If
                    FixedKey = FIXED_KEY_PARTS_HEADFONT_COLOR
                Case FIXED_KEY_INDEX.ENUM_KEY_MAIL
                    FixedKey = FIXED_KEY_MAIL
                    Replacement = Me.cIniString.Config.Email
                Case FIXED_KEY_INDEX.ENUM_KEY_SEND
                    FixedKey = FIXED_KEY_SEND
                Case FIXED_KEY_INDEX.ENUM_KEY_SEND_FORM
                    FixedKey = FIXED_KEY_SEND_FORM
                Case FIXED_KEY_INDEX.ENUM_KEY_ENSEN_HEADER
                    FixedKey = FIXED_KEY_ENSEN_HEADER
                    Replacement = Me.cIniString.Config.TrainNm
                Case FIXED_KEY_INDEX.ENUM_KEY_EKI_HEADER
                    FixedKey = FIXED_KEY_EKI_HEADER
                    Replacement = Me.cIniString.Config.StationNm
                Case FIXED_KEY_INDEX.ENUM_KEY_NUM_HEADER
                    FixedKey = FIXED_KEY_NUM_HEADER
                    ' BCodeMode 0 labels the column 物件番号, and any other value labels it 物件コード.
                    Replacement = IIf(Me.cIniString.Config.BCodeMode = 0, "物件番号", "物件コード").ToString()

                Case FIXED_KEY_INDEX.ENUM_KEY_SYOUSAI_HEADER
                    If MailType = 1 Then
                        FixedKey = FIXED_KEY_SYOUSAI_HEADER
                        Replacement = "<TH align=""middle""><FONT color=""#" & Me.cIniString.Config.EkiTitleFont & """ size=""2"">詳細</FONT></TH>"
                    End If
                Case FIXED_KEY_INDEX.ENUM_KEY_DYN_HEADER
                    If MailType = 1 Then
                        FixedKey = FIXED_KEY_DYN_HEADER
                        Replacement = "<TH align=""middle""><FONT color=""#" & Me.cIniString.Config.EkiTitleFont & """ size=""2"">詳細</FONT></TH>"
                    End If
                Case FIXED_KEY_INDEX.ENUM_KEY_SMF_HEADER
                    If MailType = 1 Then
                        FixedKey = FIXED_KEY_SMF_HEADER
                        Replacement = "<TH align=""middle""><FONT color=""#" & Me.cIniString.Config.EkiTitleFont & """ size=""2"">スマートフォン</FONT></TH>"
                    End If
            End Select


            ' Cases that leave FixedKey empty make this a no-op, because Replace with an empty
            ' search string returns the text unchanged. Otherwise every occurrence of the key is
            ' replaced.
            Template = Replace(Template, FixedKey, Replacement)
            ctr = ctr + 1


        Loop While ctr <= FIXED_KEY_INDEX.KEY_INDEX_MIDDLE

        ' Keys the loop never reached, or left untouched on purpose, are removed here so that no
        ' raw key reaches the mail.
        Template = Me.RePlaceDaedFixedKey(Template)

        ReadTemplate = Template

    End Function

    ''' <summary>
    ''' Once GetFixedKeyFromText reports that keys remain in buf, every string in m_MatchKey is
    ''' replaced with "". When it reports none, buf is returned unchanged.
    ''' </summary>
    Private Function RePlaceDaedFixedKey(ByVal buf As String) As String
        Dim i As Integer
        '未使用キーの置換
        If Me.GetFixedKeyFromText(buf) Then '未使用キーが残っている
            For i = 0 To UBound(Me.m_MatchKey)
                buf = Replace(buf, Me.m_MatchKey(i), "")
            Next
        End If

        RePlaceDaedFixedKey = buf

    End Function

End Class
