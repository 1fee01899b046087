Imports Dart.PowerTCP.SecureMail
Imports System.ComponentModel


Partial Public Class clsMailCreate
    Implements IDisposable

#Region "変数宣言"
    ''' <summary>
    ''' cHinagata, cIniString, cSendData and cLog are plain holders with no checks. StartProc,
    ''' CreateMailSend and GetLetter read all four without testing for Nothing, so the caller must
    ''' assign each one before StartProc runs.
    ''' </summary>
    Private _cHinagata As clsHinagata
    Public Property cHinagata() As clsHinagata
        Get
            Return Me._cHinagata
        End Get
        Set(ByVal Value As clsHinagata)
            Me._cHinagata = Value
        End Set
    End Property
    Private _cIniString As clsIniString
    Public Property cIniString() As clsIniString
        Get
            Return Me._cIniString
        End Get
        Set(ByVal Value As clsIniString)
            Me._cIniString = Value
        End Set
    End Property
    Private _cSendData As clsSendData
    Public Property cSendData() As clsSendData
        Get
            Return Me._cSendData
        End Get
        Set(ByVal Value As clsSendData)
            Me._cSendData = Value
        End Set
    End Property
    Private _cLog As clsLog
    Public Property cLog() As clsLog
        Get
            Return Me._cLog
        End Get
        Set(ByVal Value As clsLog)
            Me._cLog = Value
        End Set
    End Property
    ''' <summary>
    ''' StartProc replaces this with a new SendResult.txt log at the start of every run. It then
    ''' gets a header line for each customer, the address findings and any cancellation note.
    ''' </summary>
    Private ResultWrite As clsLog
    Private oFixedKey As clsFixedKey = New clsFixedKey

    '【エディション記号】
    Public Const Edition_Symbol As String = "B"

#End Region

#Region "イベント"
    ''' <summary>
    ''' StartProc takes a BackgroundWorker and DoWorkEventArgs. When it runs inside a DoWork
    ''' handler, these events are raised on the worker thread, so a handler that touches the UI has
    ''' to marshal the call.
    ''' </summary>
    Public Event ProgressZero As ProgressZeroEventHandler
    Public Event ProgressChange As ProgressChangeEventHandler
    Public Event CustSendChange As CustSendChangeEventHandler

    Private SendWait As Boolean     ' 非同期用最中フラグ
    Private SendResult As Boolean   ' 非同期結果用
#End Region


#Region "定数定義"
    '------------------------------------------------------------------------------------------------------ 
    'テンプレート内の文字
    Private Const FIXED_KEY_TITLE As String = "[[ %物件情報タイトル% ]]"
    ''' <summary>
    ''' Like FIXED_KEY_TITLE above, each key is matched as literal text, including the double
    ''' brackets, the spaces and the percent signs. A template must use exactly this spelling for a
    ''' replacement to happen. GetLetter replaces FIXED_KEY_TITLE with the customer's 氏名.
    ''' </summary>
    Private Const FIXED_KEY_REQEST As String = "[[ %希望条件% ]]"
    Private Const FIXED_KEY_PARTS As String = "[[ %物件情報% ]]"
    Private Const FIXED_KEY_PARTS_HEADBACK_COLOR As String = "[[ %物件情報ヘッダ背景色% ]]"
    Private Const FIXED_KEY_PARTS_BACK_COLOR As String = "[[ %物件情報背景色% ]]"
    Private Const FIXED_KEY_REQ_HEADBACK_COLOR As String = "[[ %希望条件ヘッダ背景色% ]]"
    Private Const FIXED_KEY_REQ_BACK_COLOR As String = "[[ %希望条件背景色% ]]"
    Private Const FIXED_KEY_PARTS_HEADFONT_COLOR As String = "[[ %物件情報ヘッダ文字色% ]]"
    Private Const FIXED_KEY_PARTS_FONT_COLOR As String = "[[ %物件情報文字色% ]]"
    Private Const FIXED_KEY_REQ_HEADFONT_COLOR As String = "[[ %希望条件ヘッダ文字色% ]]"
    Private Const FIXED_KEY_REQ_FONT_COLOR As String = "[[ %希望条件文字色% ]]"
    Private Const FIXED_KEY_MAIL As String = "[[ %自メールアドレス% ]]"
    Private Const FIXED_KEY_BUKKENNO As String = "[[ %物件番号チェック% ]]"
    Private Const FIXED_KEY_SEND As String = "[[ %送信ボタン% ]]"
    Private Const FIXED_KEY_SEND_FORM As String = "[[ %送信フォーム% ]]"
    Private Const FIXED_KEY_ENSEN_HEADER As String = "[[ %沿線名ヘッダ% ]]"
    Private Const FIXED_KEY_EKI_HEADER As String = "[[ %駅名ヘッダ% ]]"
    Private Const FIXED_KEY_NUM_HEADER As String = "[[ %物件番号ヘッダ% ]]"
    Private Const FIXED_KEY_NEAR_HEADER As String = "[[ %最寄施設ヘッダ% ]]"
    Private Const FIXED_KEY_SYOUSAI_HEADER As String = "[[ %詳細リンクヘッダ% ]]"
    Private Const FIXED_KEY_SYOUSAI_LINK As String = "[[ %詳細リンク% ]]"
    Private Const FIXED_KEY_DYN_HEADER As String = "[[ %動的リンクヘッダ% ]]"
    Private Const FIXED_KEY_DYN_LINK As String = "[[ %動的リンク% ]]"
    Private Const FIXED_KEY_SMF_HEADER As String = "[[ %スマートフォンリンクヘッダ% ]]"
    Private Const FIXED_KEY_SMF_LINK As String = "[[ %スマートフォンリンク% ]]"
    Private Const FIXED_KEY_ADDRESS As String = "[[ %住所1+2% ]]"
    Private Const FIXED_KEY_NEARFACILIITIES As String = "[[ %最寄施設% ]]"
    Private Const FIXED_KEY_LAYOUT As String = "[[ %間取内容% ]]"
    Private Const FIXED_KEY_BEFOREPAY As String = "[[ %変更前賃料% ]]"
    Private Const FIXED_KEY_DELIVERY As String = "[[ %引渡時期年月% ]]"
    Private Const FIXED_KEY_VEHICLE_RESTRICTION As String = "[[ %車両制限% ]]"

    Private Const FIXED_KEY_REQ_ITEM As String = "[[ %希望種目% ]]"
    Private Const FIXED_KEY_REQ_RAILWAY As String = "[[ %希望沿線名% ]]"
    Private Const FIXED_KEY_REQ_STATION As String = "[[ %希望駅名% ]]"
    Private Const FIXED_KEY_REQ_BUS As String = "[[ %希望バス% ]]"
    Private Const FIXED_KEY_REQ_WALK As String = "[[ %希望徒歩距離% ]]"
    Private Const FIXED_KEY_REQ_ADDRESS As String = "[[ %希望住所% ]]"
    Private Const FIXED_KEY_REQ_PAY As String = "[[ %希望賃料% ]]"
    Private Const FIXED_KEY_REQ_TUBOPAY As String = "[[ %希望坪賃料% ]]"
    Private Const FIXED_KEY_REQ_KAI As String = "[[ %希望階数% ]]"
    Private Const FIXED_KEY_REQ_TYPE As String = "[[ %希望タイプ% ]]"
    Private Const FIXED_KEY_REQ_MADORI As String = "[[ %希望間取% ]]"
    Private Const FIXED_KEY_REQ_AREA As String = "[[ %希望面積% ]]"
    Private Const FIXED_KEY_REQ_YEARSOFOLD As String = "[[ %希望築年月% ]]"
    Private Const FIXED_KEY_REQ_SYOUGAKU As String = "[[ %希望小学校区% ]]"
    Private Const FIXED_KEY_REQ_CHUUGAKU As String = "[[ %希望中学校区% ]]"
    Private Const FIXED_KEY_REQ_WALK_HEADER As String = "[[ %希望徒歩距離ヘッダ% ]]"
    Private Const FIXED_KEY_REQ_RANK As String = "[[ %希望区分% ]]"

    '------------------------------------------------------------------------------------------------------ 
    '物件用
    Private Const S_KYOJUU As Long = &H0&               '住居
    ''' <summary>
    ''' &amp;H0&amp;, &amp;H1&amp; and &amp;H2&amp; are hexadecimal Long literals with the values 0,
    ''' 1 and 2. P_PARKING is Public, while the other two are Private.
    ''' </summary>
    Private Const S_ZIGYOU As Long = &H1&               '事業用

    Public Const P_PARKING As Long = &H2&               '駐車場

    'フォルダ設定
    Private Const PATH_MEMBERS As String = "kaiin"
    ''' <summary>
    ''' These are relative folder names with no path separators.
    ''' </summary>
    Private Const SyouFilePath As String = "syousai"    '詳細リンク用ファイルの置かれている相対パス
    Private Const PhHtmlFolder As String = "PhHtml"    '詳細リンク用ファイルの置かれている相対パス
    Public Const PATH_MAIL As String = "mail"

    Private m_MatchKey() As String
    ''' <summary>
    ''' Converts square metres to tsubo: 1 ㎡ is 0.3025 tsubo, so 50 ㎡ × 0.3025 = 15.125 tsubo.
    ''' </summary>
    Private Const FUJITUBO As Single = 0.3025      '1坪は3.305785㎡     '0.3025坪　１㎡は1/0.3025坪

#End Region

    Private disposedValue As Boolean ' 重複する呼び出しを検出するには

    ''' <summary>
    ''' 自動送信を開始します
    ''' </summary>
    Public Function StartProc(ByVal sender As BackgroundWorker, ByRef e As DoWorkEventArgs) As Boolean
#Region "変数定義"
        ' Walks cnt from 0 to the DtCust row count in row order. For each customer it does the 帯
        ' send and then the change send, then writes the totals and the per-customer failure
        ' lists.
        Dim cnt As Integer = 0
        Dim NoAddressCount As Integer = 0
        Dim SendErrCount As Integer = 0
        Dim PcSuccCount As Integer = 0
#End Region
        ' Counters without the Re prefix belong to the 帯 send (SendKind 0), and those with Re
        ' belong to the change send (SendKind 1). Each CreateMailSend result updates exactly one
        ' of the two sets.
        Dim NoDataCount As Integer = 0
        Dim PhSuccCount As Integer = 0
        Dim DataErrCount As Integer = 0
        Dim ReSendErrCount As Integer = 0
        Dim ReNoDataCount As Integer = 0
        Dim RePhSuccCount As Integer = 0
        Dim ReDataErrCount As Integer = 0

        Dim RePcSuccCount As Integer = 0

        Dim ErrCellular As Integer = 0                  '携帯のみ失敗
        Dim ReErrCellular As Integer = 0                '携帯のみ変更送信失敗

        ' This is reused for both sends of a customer. Each CreateMailSend call overwrites it
        ' before its Select Case reads it, so no value carries over from one send or customer to
        ' the next.
        Dim ErrLevel As clsMailCreate.ErrLevel = clsMailCreate.ErrLevel.NoErr

        ' The loop, the result files and the DB log all sit in one Try. An exception from any
        ' customer therefore stops the loop and skips every summary step after it.
        Try

            '送信結果用ログ作成
            ResultWrite = New clsLog("SendResult.txt", True)
            ' Holds one row per failed or skipped send. タイプ is 0 for no address, 1 for the 帯 send
            ' and 2 for the change send. 理由 is -1 for no address, otherwise one of the codes set
            ' in the Select Case blocks. The Select filters below depend on these column names and
            ' values.
            Dim dtResult As DataTable = New DataTable
            dtResult.Columns.Add("顧客番号", GetType(Integer))
            dtResult.Columns.Add("氏名", GetType(String))
            dtResult.Columns.Add("タイプ", GetType(Integer))
            dtResult.Columns.Add("理由", GetType(Integer))
            Dim drs() As DataRow

            ' The total is raised first. ProgressChange then reports cnt against the same total
            ' after every finished customer, including those without an address.
            RaiseEvent ProgressZero(cSendData.DtCust.Rows.Count)

            For Each row As DataRow In cSendData.DtCust.Rows

                'キャンセル要求の確認
                If (sender.CancellationPending) Then
                    cLog.WriteLog("【StartProc】" & "キャンセル要求")
                    ResultWrite.WriteResult("キャンセル要求がありました", True)
                    'キャンセル要求がきていればキャンセルをTrueにして中止
                    e.Cancel = True
                    Exit For
                End If

                ' Every customer gets this header line in SendResult.txt before the address
                ' checks, including customers who are later skipped for having no address.
                ResultWrite.WriteResult("顧客番号[" & row("顧客番号").ToString & "] 氏名[" & row("氏名").ToString & "]", True)

                'email設定があるか
                Dim SendMail As Boolean = False
                ' Flag columns are read with CBool even when the address is blank, because And and
                ' Or do not short-circuit. A DBNull flag therefore throws, and the outer Catch
                ' ends the whole run. One of the three PC slots with a non-blank address and its
                ' flag set is enough.
                If (row("Email").ToString.Trim <> "" And CBool(row("Email送信"))) _
                        Or (row("Email2").ToString.Trim <> "" And CBool(row("Email送信2"))) _
                        Or (row("Email3").ToString.Trim <> "" And CBool(row("Email送信3"))) Then
                    SendMail = True
                    ResultWrite.WriteResult("Emailアドレス有", True)
                Else
                    ResultWrite.WriteResult("Emailアドレス無", True)
                End If

                '携帯email設定があるか
                Dim SendCellular As Boolean = False
                ' The same rule applies to the three mobile slots. A DBNull flag here also aborts
                ' the run.
                If (row("携帯Email").ToString.Trim <> "" And CBool(row("携帯送信"))) _
                        Or (row("携帯Email2").ToString.Trim <> "" And CBool(row("携帯送信2"))) _
                                            Or (row("携帯Email3").ToString.Trim <> "" And CBool(row("携帯送信3"))) Then
                    SendCellular = True
                    ResultWrite.WriteResult("携帯アドレス有", True)
                Else
                    ResultWrite.WriteResult("携帯アドレス無", True)
                End If

                'メールアドレスか携帯アドレスがあれば
                If SendMail Or SendCellular Then
                    ' This is raised only for customers with at least one usable address, and
                    ' before either send, so a handler sees the name of the customer currently
                    ' being processed.
                    RaiseEvent CustSendChange(row("氏名").ToString)

                    '帯送信があれば
                    If cIniString.Config.SendCategory0 = 1 Then
                        'メール作成
                        ErrLevel = CreateMailSend(row, SendMail, SendCellular, 0)
                        ' NoErr counts once as a PC success and once as a mobile success. PcOnly
                        ' and PhOnly count only their own side. The reason codes follow the
                        ' summary labels: 1 is a data update error after sending, 2 a send
                        ' failure, 3 no data to send, and 6 means PC sent but mobile failed.
                        Select Case ErrLevel
                            Case clsMailCreate.ErrLevel.NoErr
                                PcSuccCount += 1
                                PhSuccCount += 1
                            Case clsMailCreate.ErrLevel.DataErr
                                DataErrCount += 1
                                ' CInt throws on a non-numeric customer number. That exception
                                ' ends StartProc before any summary log or DB total is written.
                                dtResult.Rows.Add(CInt(row("顧客番号").ToString), row("氏名").ToString, 1, 1)
                            Case clsMailCreate.ErrLevel.ServerErr
                                SendErrCount += 1
                                dtResult.Rows.Add(CInt(row("顧客番号").ToString), row("氏名").ToString, 1, 2)
                            Case clsMailCreate.ErrLevel.NoSend
                                NoDataCount += 1
                                dtResult.Rows.Add(CInt(row("顧客番号").ToString), row("氏名").ToString, 1, 3)
                            Case clsMailCreate.ErrLevel.PcOnly
                                PcSuccCount += 1
                            Case clsMailCreate.ErrLevel.PhOnly
                                PhSuccCount += 1
                            ' ErrCellular adds to the PC success total and also writes a failure
                            ' row, so the customer appears both in a total and in the mobile-only
                            ' failure list.
                            Case clsMailCreate.ErrLevel.ErrCellular
                                PcSuccCount += 1
                                ErrCellular += 1

                                dtResult.Rows.Add(CInt(row("顧客番号").ToString), row("氏名").ToString, 1, 6)
                        End Select
                    End If

                    'キャンセル要求の確認
                    If (sender.CancellationPending) Then
                        cLog.WriteLog("【StartProc】" & "キャンセル要求")
                        ResultWrite.WriteResult("キャンセル要求がありました", True)
                        'キャンセル要求がきていればキャンセルをTrueにして中止
                        e.Cancel = True
                        Exit For
                    End If


                    '物件情報がある場合のみ
                    If (cIniString.Config.SendCategory1 = 1 Or cIniString.Config.SendCategory2 = 1 Or _
                        cIniString.Config.SendCategory3 = 1 Or cIniString.Config.SendCategory4 = 1) Then
                        'メール作成
                        ErrLevel = CreateMailSend(row, SendMail, SendCellular, 1)
                        ' Same mapping as the 帯 send, but with type 2 and the separate Re counters,
                        ' so the two sends never share totals.
                        Select Case ErrLevel
                            Case clsMailCreate.ErrLevel.NoErr
                                RePcSuccCount += 1
                                RePhSuccCount += 1
                            Case clsMailCreate.ErrLevel.DataErr
                                ReDataErrCount += 1
                                dtResult.Rows.Add(CInt(row("顧客番号").ToString), row("氏名").ToString, 2, 1)
                            Case clsMailCreate.ErrLevel.ServerErr
                                ReSendErrCount += 1
                                dtResult.Rows.Add(CInt(row("顧客番号").ToString), row("氏名").ToString, 2, 2)
                            Case clsMailCreate.ErrLevel.NoSend
                                ReNoDataCount += 1
                                dtResult.Rows.Add(CInt(row("顧客番号").ToString), row("氏名").ToString, 2, 3)
                            Case clsMailCreate.ErrLevel.PcOnly
                                RePcSuccCount += 1
                            Case clsMailCreate.ErrLevel.PhOnly
                                RePhSuccCount += 1
                            Case clsMailCreate.ErrLevel.ErrCellular
                                RePcSuccCount += 1
                                ReErrCellular += 1
                                dtResult.Rows.Add(CInt(row("顧客番号").ToString), row("氏名").ToString, 2, 6)
                        End Select
                    End If
                Else
                    NoAddressCount += 1

                    ' Customers with no usable address are counted in NoAddressCount and listed with
                    ' type 0 and reason -1. No send is attempted for them.
                    dtResult.Rows.Add(CInt(row("顧客番号").ToString), row("氏名").ToString, 0, -1)
                End If
                ' cnt counts processed customers, with or without an address. ProgressChange
                ' always passes 0 as its first argument.
                cnt += 1
                RaiseEvent ProgressChange(0, cSendData.DtCust.Rows.Count, cnt)
            Next



            ' The detail log, SendResultSimple.txt and the DB entry all use the same counter
            ' labels. Keep them in step when a counter is added or renamed. Totals count mails per
            ' send, not customers: a NoErr result adds one to both the PC and the mobile total.
            cLog.WriteLog("【StartProc】" & _
                          "[送信対象顧客数：" & cSendData.DtCust.Rows.Count & "]" & _
                          "[アドレス無：" & NoAddressCount & "]" & _
                          "[帯送信成功(PC)：" & PcSuccCount & "]" & _
                          "[帯送信成功(携帯)：" & PhSuccCount & "]" & _
                          "[携帯のみ失敗：" & ErrCellular & "]" & _
                          "[帯送信失敗：" & SendErrCount & "]" & _
                          "[帯送信データ無：" & NoDataCount & "]" & _
                          "[帯データ更新エラー：" & DataErrCount & "]" & _
                          "[変更送信成功(PC)：" & RePcSuccCount & "]" & _
                          "[変更送信成功(携帯)：" & RePhSuccCount & "]" & _
                          "[携帯のみ失敗：" & ReErrCellular & "]" & _
                          "[変更送信失敗：" & ReSendErrCount & "]" & _
                          "[変更送信データ無：" & ReNoDataCount & "]" & _
                          "[変更データ更新エラー：" & ReDataErrCount & "]")

            Using opw As New clsLog("SendResultSimple.txt", True)
                ' These are the same totals as the detail log, one per line, padded with
                ' full-width spaces so the colons line up.
                opw.WriteResult("[送信対象顧客数　　　：" & cSendData.DtCust.Rows.Count & "]", False)
                opw.WriteResult("[アドレス無　　　　　：" & NoAddressCount & "]", False)
                opw.WriteResult("[帯送信成功(PC)　　　：" & PcSuccCount & "]", False)
                opw.WriteResult("[帯送信成功(携帯)　　：" & PhSuccCount & "]", False)
                opw.WriteResult("[携帯のみ失敗　　　　：" & ErrCellular & "]", False)
                opw.WriteResult("[帯送信失敗　　　　　：" & SendErrCount & "]", False)
                opw.WriteResult("[帯送信データ無　　　：" & NoDataCount & "]", False)
                opw.WriteResult("[帯データ更新エラー　：" & DataErrCount & "]", False)
                opw.WriteResult("[変更送信成功(PC)　　：" & RePcSuccCount & "]", False)
                opw.WriteResult("[変更送信成功(携帯)　：" & RePhSuccCount & "]", False)
                opw.WriteResult("[携帯のみ失敗　　　　：" & ReErrCellular & "]", False)
                opw.WriteResult("[変更送信失敗　　　　：" & ReSendErrCount & "]", False)
                opw.WriteResult("[変更送信データ無　　：" & ReNoDataCount & "]", False)
                opw.WriteResult("[変更データ更新エラー：" & ReDataErrCount & "]", False)
            End Using

            ' Each section is written only when it has rows, so an empty category leaves no
            ' heading in SendResultCust.txt.
            Using opw As New clsLog("SendResultCust.txt", True)
                'メールアドレス無
                drs = Nothing
                ' dtResult.Select uses DataColumn expression syntax on the column names above.
                ' Reason -1 is written only for customers without an address, so no タイプ filter is
                ' needed here.
                drs = dtResult.Select("理由 = -1")
                If drs.Length > 0 Then
                    opw.WriteResult("【メールアドレス無】", False)
                    For Each dr As DataRow In drs
                        opw.WriteResult("顧客番号[" & dr("顧客番号").ToString & "]氏名[" & dr("氏名").ToString & "]", False)
                    Next
                End If
                '帯の送信データ無し
                drs = dtResult.Select("理由 = 3 AND タイプ = 1")
                If drs.Length > 0 Then
                    opw.WriteResult("【帯送信データ無】", False)
                    For Each dr As DataRow In drs
                        opw.WriteResult("顧客番号[" & dr("顧客番号").ToString & "]氏名[" & dr("氏名").ToString & "]", False)
                    Next
                End If

                '帯の送信失敗
                drs = dtResult.Select("理由 = 2 AND タイプ = 1")
                If drs.Length > 0 Then
                    opw.WriteResult("【帯送信失敗】", False)
                    For Each dr As DataRow In drs
                        opw.WriteResult("顧客番号[" & dr("顧客番号").ToString & "]氏名[" & dr("氏名").ToString & "]", False)
                    Next
                End If
                '携帯のみ送信失敗
                drs = dtResult.Select("理由 = 6 AND タイプ = 1")
                If drs.Length > 0 Then
                    opw.WriteResult("【携帯のみ帯送信失敗】", False)
                    For Each dr As DataRow In drs
                        opw.WriteResult("顧客番号[" & dr("顧客番号").ToString & "]氏名[" & dr("氏名").ToString & "]", False)
                    Next
                End If

                '帯の更新データ
                drs = dtResult.Select("理由 = 1 AND タイプ = 1")
                If drs.Length > 0 Then
                    opw.WriteResult("【帯送信後データ更新失敗】", False)
                    For Each dr As DataRow In drs
                        opw.WriteResult("顧客番号[" & dr("顧客番号").ToString & "]氏名[" & dr("氏名").ToString & "]", False)
                    Next
                End If

                '変更の送信データ無し
                drs = dtResult.Select("理由 = 3 AND タイプ = 2")
                If drs.Length > 0 Then
                    opw.WriteResult("【変更送信データ無】", False)
                    For Each dr As DataRow In drs
                        opw.WriteResult("顧客番号[" & dr("顧客番号").ToString & "]氏名[" & dr("氏名").ToString & "]", False)
                    Next
                End If

                '変更の送信失敗
                drs = dtResult.Select("理由 = 2 AND タイプ = 2")
                If drs.Length > 0 Then
                    opw.WriteResult("【変更送信失敗】", False)
                    For Each dr As DataRow In drs
                        opw.WriteResult("顧客番号[" & dr("顧客番号").ToString & "]氏名[" & dr("氏名").ToString & "]", False)
                    Next
                End If
                '携帯のみ変更送信失敗
                drs = dtResult.Select("理由 = 6 AND タイプ = 2")
                If drs.Length > 0 Then
                    opw.WriteResult("【携帯のみ変更送信失敗】", False)
                    For Each dr As DataRow In drs
                        opw.WriteResult("顧客番号[" & dr("顧客番号").ToString & "]氏名[" & dr("氏名").ToString & "]", False)
                    Next
                End If
                '変更の更新データ
                drs = dtResult.Select("理由 = 1 AND タイプ = 2")
                If drs.Length > 0 Then
                    opw.WriteResult("【変更送信後データ更新失敗】", False)
                    For Each dr As DataRow In drs
                        opw.WriteResult("顧客番号[" & dr("顧客番号").ToString & "]氏名[" & dr("氏名").ToString & "]", False)
                    Next
                End If
            End Using

            ' Only the four success totals are stored, under UniqueName, and only when Logging is
            ' 1. Failure counts stay in the text logs.
            If cIniString.Config.Logging = 1 Then
                ' UniqueName is the key passed to clsDB.LogWrite. The entry is one string made of
                ' the four bracketed success totals.
                Dim Str As String = cIniString.UniqueName
                clsDB.LogWrite(Str, "[帯送信成功(PC)：" & PcSuccCount & "]" & _
                          "[帯送信成功(携帯)：" & PhSuccCount & "]" & _
                          "[変更送信成功(PC)：" & RePcSuccCount & "]" & _
                          "[変更送信成功(携帯)：" & RePhSuccCount & "]")
            End If

            If Not sender.CancellationPending = True And e.Cancel = True Then
                ResultWrite.WriteResult("送信処理途中で終了しています", True)

            End If

            ' True means the loop finished or was cancelled. False means an exception was caught,
            ' and any summary step after the point of failure was not written.
            StartProc = True
        Catch ex As Exception
            ' Only ex.Message goes to cLog and SendResult.txt gets no line, so the False return
            ' value is the only signal the caller receives.
            cLog.WriteLog("【StartProc】" & ex.Message)
            StartProc = False
            Exit Try
        End Try
    End Function

    ''' <summary>
    ''' 1顧客分のメールを作成・送信し、送信後のデータを更新します
    ''' SendKind 0:帯送信(カテゴリ0)　1:変更送信(SendCategory1～4が1のカテゴリ)
    ''' </summary>
    Private Function CreateMailSend(ByVal CustRow As DataRow, ByVal SendMail As Boolean, ByVal SendCellular As Boolean, ByVal SendKind As Integer) As ErrLevel
        ' Sent and Failed are indexed by SendType and build up over every category in the loop. In
        ' a change send, one category sent by PC and another failed by PC leave both Sent(0) and
        ' Failed(0) True.
        Dim Sent(1) As Boolean          'SendType(0:PC 1:携帯)ごとの送信済
        Dim Failed(1) As Boolean        'SendType ごとの送信失敗
        Dim DataErr As Boolean = False
        ' Array index 0 to 4 maps directly to MailCategory, so SendCategory(MailCategory) is the
        ' on/off switch for that category.
        Dim SendCategory() As Integer = {cIniString.Config.SendCategory0, cIniString.Config.SendCategory1, cIniString.Config.SendCategory2, _
                                         cIniString.Config.SendCategory3, cIniString.Config.SendCategory4}

        ' IIf returns Object and evaluates both branches. The bounds become 0 To 0 for SendKind 0
        ' and 1 To 4 otherwise. SendCategory0 is not rechecked for SendKind 0, because StartProc
        ' only passes 0 when it is 1.
        For MailCategory As Integer = IIf(SendKind = 0, 0, 1) To IIf(SendKind = 0, 0, 4)
            ' In a change send, any category whose switch is not 1 is skipped before any data is
            ' fetched.
            If SendKind = 1 AndAlso SendCategory(MailCategory) <> 1 Then Continue For

            '送信後の更新に使う物件(PCが送信できればPCの物件)
            Dim DtRecord As DataTable = Nothing
            ' PC (0) runs before mobile (1), which is why the PC table wins for DtRecord. A type
            ' whose address flag is False is skipped and counts as neither sent nor failed.
            For SendType As Integer = 0 To 1
                If Not IIf(SendType = 0, SendMail, SendCellular) Then Continue For
                Try
                    Dim DtEstate As DataTable = GetSendData(CustRow, SendType, MailCategory)
                    ' Having no data for a type is not a failure, because neither flag is set. If
                    ' every enabled category and type ends here, the result is NoSend.
                    If DtEstate Is Nothing OrElse DtEstate.Rows.Count = 0 Then Continue For

                    ' GetLetter opens the database itself. Its exceptions, like those from
                    ' GetSendData, ReadTemplate and MailSend, land in the Catch below and mark
                    ' this SendType as failed rather than as DataErr.
                    Dim Letter() As String = GetLetter(CustRow, SendType, SendKind)
                    ' The plain body is the template body, then the estate list rendered with mode
                    ' 0, then the signature, joined by CRLF. Letter(0) is the subject.
                    Dim Body As String = Letter(1) & vbCrLf & ReadTemplate(CustRow, DtEstate, SendType, 0, MailCategory) & vbCrLf & Letter(2)
                    Dim HtmlBody As String = ""
                    ' An HTML part is built only for PC and only when the Matching_c HTML template
                    ' is not empty. It is rendered with SendType 0 and mode 1; otherwise an empty
                    ' HtmlBody is passed to MailSend.
                    If SendType = 0 AndAlso cHinagata.HtmlTemplates.Matching_c <> "" Then
                        HtmlBody = ReadTemplate(CustRow, DtEstate, 0, 1, MailCategory)
                    End If

                    If MailSend(CustRow, Letter(0), Body, HtmlBody, SendType) Then
                        Sent(SendType) = True
                        ' Only the first successful table in this category is kept for the
                        ' follow-up updates, so the mobile table is used only when PC did not
                        ' send.
                        If DtRecord Is Nothing Then DtRecord = DtEstate
                    Else
                        Failed(SendType) = True
                    End If
                Catch ex As Exception
                    cLog.WriteLog("【CreateMailSend】" & ex.Message)
                    Failed(SendType) = True
                End Try
            Next

            ' The database follow-ups run once per category and only when at least one type was
            ' sent in it. Any exception stops the remaining steps for that category and sets
            ' DataErr, but later categories are still sent.
            If DtRecord IsNot Nothing Then
                Try
                    Dim strBukkenNo As String = GetSendBukkenNo(CustRow, DtRecord)
                    ' The 帯 send adds a send record, updates the customer, schedules the 最終帯送信日
                    ' request and writes history, in that order. The change send edits the send
                    ' record for this MailCategory and then writes history.
                    If SendKind = 0 Then
                        SendDatabase_AddWrite(CustRow, DtRecord)
                        SendCust_Update(CustRow)
                        SchedulRequest("最終帯送信日", CustRow("顧客番号").ToString, CustRow("氏名").ToString, strBukkenNo)
                        ' The history text is the current date as yyyy/MM/dd, the send kind and
                        ' the result of GetSendBukkenNo, separated by single spaces.
                        UpCustHistory(CustRow, Format(Now, "yyyy/MM/dd") & " 自動帯送信 " & strBukkenNo)
                    Else
                        SendDatabase_EditWrite(CustRow, DtRecord, MailCategory)
                        UpCustHistory(CustRow, Format(Now, "yyyy/MM/dd") & " 自動変更送信 " & strBukkenNo)
                    End If
                Catch ex As Exception
                    cLog.WriteLog("【CreateMailSend】" & ex.Message)
                    DataErr = True
                End Try
            End If
        Next

        ' DataErr overrides any send outcome. For example, PC sent and mobile sent gives NoErr, PC
        ' sent and mobile failed gives ErrCellular, and PC sent with mobile skipped or empty gives
        ' PcOnly.
        If DataErr Then Return ErrLevel.DataErr
        ' This checks both types, but in a change send the two successes may come from different
        ' categories.
        If Sent(0) And Sent(1) Then Return ErrLevel.NoErr
        If Sent(0) And Failed(1) Then Return ErrLevel.ErrCellular
        If Sent(0) Then Return ErrLevel.PcOnly
        ' A mobile success counts as PhOnly only if PC never failed. PC failed with mobile sent
        ' falls through to ServerErr on the next line, and StartProc records it as a send failure.
        If Sent(1) And Not Failed(0) Then Return ErrLevel.PhOnly
        If Failed(0) Or Failed(1) Then Return ErrLevel.ServerErr
        ' This is reached when nothing was sent or failed, for example when every type was skipped
        ' or every data table was empty.
        Return ErrLevel.NoSend
    End Function

    ''' <summary>
    ''' 文面(件名, 本文, 署名)をメールデータベースのテンプレートマスタ・署名マスタから読みます
    ''' </summary>
    Private Function GetLetter(ByVal CustRow As DataRow, ByVal SendType As Integer, ByVal SendKind As Integer) As String()
        ' The three slots default to empty strings, so a missing template or signature row still
        ' yields a subject, body and signature that can be joined.
        Dim Letter() As String = {"", "", ""}
        Dim TemplateNo As Integer
        Dim SignatureNo As Integer
        Dim Cn As OleDb.OleDbConnection = Nothing
        Dim Dt As DataTable

        ' SendType picks the PC or mobile settings and SendKind picks normal or changed, giving
        ' four template and signature pairs. For example, SendType 1 with SendKind 0 uses
        ' PhNormalTemplateNo and PhNormalSignatureNo.
        With cIniString.Config
            If SendType = 0 Then
                TemplateNo = IIf(SendKind = 0, .PcNormalTemplateNo, .PcChangedTemplateNo)
                SignatureNo = IIf(SendKind = 0, .PcNormalSignatureNo, .PcChangedSignatureNo)
            Else
                TemplateNo = IIf(SendKind = 0, .PhNormalTemplateNo, .PhChangedTemplateNo)
                SignatureNo = IIf(SendKind = 0, .PhNormalSignatureNo, .PhChangedSignatureNo)
            End If
        End With

        Try
            ' The numbers are passed as query parameters for the ? placeholders. A number with no
            ' matching row leaves that part as its empty default.
            Cn = clsDB.OpenDB(True)
            Dt = clsDB.GetDataFromSql(Cn, "SELECT 件名, 本文 FROM テンプレートマスタ WHERE 番号 = ?", TemplateNo)
            If Dt.Rows.Count > 0 Then
                Letter(0) = Dt.Rows(0)("件名").ToString
                Letter(1) = Dt.Rows(0)("本文").ToString
            End If
            Dt = clsDB.GetDataFromSql(Cn, "SELECT 署名 FROM 署名マスタ WHERE 番号 = ?", SignatureNo)
            If Dt.Rows.Count > 0 Then
                Letter(2) = Dt.Rows(0)("署名").ToString
            End If
        Finally
            ' Finally closes the connection even when a query throws, and the exception still
            ' propagates to CreateMailSend.
            If Cn IsNot Nothing Then clsDB.CloseDB(Cn)
        End Try

        ' Only the subject and the body get the name substitution. The signature in Letter(2) is
        ' returned exactly as read.
        Letter(0) = RePlaceDaedFixedKey(Letter(0).Replace(FIXED_KEY_TITLE, CustRow("氏名").ToString))
        Letter(1) = Letter(1).Replace(FIXED_KEY_TITLE, CustRow("氏名").ToString)
        ' With CustHopeIn = 1, the body goes through GetKibouData with the customer's KBreadSet
        ' result and 0. Otherwise RePlaceDaedFixedKey is applied to it, as it is to the subject.
        If cIniString.Config.CustHopeIn = 1 Then
            Letter(1) = GetKibouData(Letter(1), KBreadSet(CustRow), 0)
        Else
            Letter(1) = RePlaceDaedFixedKey(Letter(1))
        End If
        Return Letter
    End Function

End Class
