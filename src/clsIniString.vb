' Reads mail-sending settings from several INI files through Windows profile APIs into two
' structures, MailConfig and DynConfig, which callers read back through the Config and Dyn
' properties. The caller sets cLog, SelectNum (or SelectNumString) and UniqueName first, then
' calls GetIni. The selection text is appended to the SysCfg and SysDat file names and to the
' template and signature key names, and UniqueName is put in front of the SysMail file name. The
' private ReadIni overloads wrap the string and integer API calls, turning any exception into a
' log entry and a fallback value of "" or -1. GetIni does not touch the Pop and Smtp password
' properties, which only hold values for a settings screen.
Imports System.Text
Imports System.Runtime.InteropServices

'各Iniファイルの読み書き処理クラス
Public Class clsIniString
    Implements IDisposable

#Region "WindowsAPI"

    'MEMO:パスは絶対パス指定

    '文字列書込み
    Public Declare Ansi Function WritePrivateProfileString Lib "KERNEL32.DLL" Alias "WritePrivateProfileStringA" ( _
        ByVal lpAppName As String, _
        ByVal lpKeyName As String, _
        ByVal lpString As String, _
        ByVal lpFileName As String _
        ) As Integer

    'MEMO:サーバー・サンバでは文字列読込みできない模様　解決策未定
    '文字列読込み
    Public Declare Auto Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileString" ( _
        ByVal lpApplicationName As _
        String, ByVal lpKeyName As String, _
        ByVal lpDefault As String, _
        ByVal lpReturnedString As System.Text.StringBuilder, _
        ByVal nSize As UInteger, _
        ByVal lpFileName As String _
        ) As UInteger

    '数値書込み
    Public Declare Ansi Function WritePrivateProfileInt Lib "KERNEL32.DLL" Alias "WritePrivateProfileIntA" ( _
        ByVal lpAppName As String, _
        ByVal lpKeyName As String, _
        ByVal lpInt As Integer, _
        ByVal lpFileName As String _
        ) As Integer

    '数値読込み
    Public Declare Auto Function GetPrivateProfileInt Lib "kernel32" Alias "GetPrivateProfileInt" ( _
    ByVal lpApplicationName As _
    String, ByVal lpKeyName As String, _
    ByVal intDefault As Integer, _
    ByVal lpFileName As String _
    ) As UInteger

#End Region

#Region "変数定義(宣言)"

    ''' <summary>
    ''' Every catch block in this class writes through this log, so it must be assigned before
    ''' GetIni or ReadIni can fail; otherwise the logging call itself throws from inside the Catch.
    ''' </summary>
    Private _cLog As clsLog                          'ログ管理クラス
    ''' <summary>
    ''' Kept in step with _SelectNumString only when set through the SelectNum property; assigning
    ''' SelectNumString directly leaves this number unchanged.
    ''' </summary>
    Private _SelectNum As Integer                    '環境選択No(数値)
    ''' <summary>
    ''' Suffix appended to the SysCfg and SysDat file names and to the template and signature key
    ''' names in SysMail; empty for selection 0.
    ''' </summary>
    Private _SelectNumString As String               '環境選択No(文字列)
    ''' <summary>
    ''' Put in front of the SysMail file name, so a value of "A" makes GetIni read
    ''' system\ASysMail.ini.
    ''' </summary>
    Private _UniqueName As String                    'アカウント識別文字列
    Private _PopPass As String                       'Popパス(設定画面入力用)
    Private _SmtpPass As String                      'Smtpパス(設定画面入力用)
    ''' <summary>
    ''' Filled field by field by GetIni; fields whose keys are missing take the defaults that GetIni
    ''' passes to ReadIni, not their previous values.
    ''' </summary>
    Private _Config As MailConfig                    'アプリ全般系
    ''' <summary>
    ''' Filled only when dyn_srv.ini exists beside the executable; otherwise it keeps whatever it
    ''' held before.
    ''' </summary>
    Private _Dyn As DynConfig                        'ダイナミックieア全般系
#End Region

#Region "プロパティ"

    'Logクラスの利用
    Public Property cLog() As clsLog
        Get
            Return Me._cLog
        End Get
        Set(ByVal value As clsLog)
            Me._cLog = value
        End Set
    End Property
    '選択No(数値へのアクセス)(選択No変数への代入)
    Public Property SelectNum() As Integer
        Get
            Return Me._SelectNum
        End Get
        Set(ByVal value As Integer)
            ' Zero maps to an empty suffix rather than "0": SelectNum = 0 reads system\SysCfg.ini,
            ' while SelectNum = 3 reads system\SysCfg3.ini and the key PcNormalTemplateNo3.
            Me._SelectNum = value
            If value = 0 Then
                Me._SelectNumString = ""
            Else
                Me._SelectNumString = value.ToString
            End If

        End Set
    End Property
    '選択No(文字列)
    Public Property SelectNumString() As String
        Get
            Return Me._SelectNumString
        End Get
        Set(ByVal value As String)
            ' Stores the suffix as given without parsing it, so SelectNum keeps its old value;
            ' GetIni uses only this text.
            Me._SelectNumString = value
        End Set
    End Property
    'アカウント識別文字列
    Public Property UniqueName() As String
        Get
            Return Me._UniqueName
        End Get
        Set(ByVal value As String)
            Me._UniqueName = value
        End Set
    End Property
    'Pop(PC)パス
    Public Property PopPass() As String
        Get
            Return Me._PopPass
        End Get
        Set(ByVal value As String)
            ' The literal "-n" is stored as an empty password: "-n" gives "", and any other text
            ' is stored unchanged.
            If value = "-n" Then
                Me._PopPass = ""
            Else
                Me._PopPass = value
            End If
        End Set
    End Property
    'Smtp(PC)パス
    Public Property SmtpPass() As String
        Get
            Return Me._SmtpPass
        End Get
        Set(ByVal value As String)
            ' Same mapping as PopPass: "-n" becomes "", and everything else is kept as is.
            If value = "-n" Then
                Me._SmtpPass = ""
            Else
                Me._SmtpPass = value
            End If
        End Set
    End Property
    'MailConfig構造体
    Public Property Config() As MailConfig
        Get
            ' MailConfig is a Structure, so this returns a copy; to change one field a caller must
            ' read Config, edit the copy and assign it back through the setter.
            Return Me._Config
        End Get
        Set(ByVal value As MailConfig)
            Me._Config = value
        End Set
    End Property
    'DynConfig構造体
    Public Property Dyn() As DynConfig
        Get
            ' Returns a copy of the DynConfig structure, as Config does for MailConfig.
            Return Me._Dyn
        End Get
        Set(ByVal value As DynConfig)
            Me._Dyn = value
        End Set
    End Property

#End Region

#Region "構造体"
    'アプリケーション全般系ini構造体
    '最後の構造体に要素を追加する場合、必ず下部に追加すること
    Public Structure MailConfig
        ''' <summary>
        ''' This field through StationNm are read from SysCfg plus the selection suffix; strings
        ''' default to "", integers default to 0, and MailMax defaults to 100.
        ''' </summary>
        Dim BCodeMode As Integer                '物件のみ場合のシステム共有リンク設定ON/OFF
        Dim MailMax As Integer                  '最大送信件数
        Dim BukkenAddMode As Integer            '物件案内文追加
        Dim AddText As String                   '追加文字列
        '項目ゼロ
        Dim intTikunenNoInput As Integer
        Dim strTikunenNoInput As String
        Dim ChangingChinryo As String           '名称変更:賃料
        Dim ChangingTuboChinryo As String       '名称変更:坪単価
        ''' <summary>
        ''' Each str...Zero field pairs with an int...Zero field below for the same item, and both
        ''' are read from keys of the same name in the Option section.
        ''' </summary>
        Dim strShikikinZero As String           '項目ゼロ処理:敷金
        Dim strReikinZero As String             '項目ゼロ処理:礼金
        Dim strHosyoukinZero As String          '項目ゼロ処理:保証金
        Dim strShikibkiZero As String           '項目ゼロ処理:敷引き
        Dim strTyuukaiZero As String            '項目ゼロ処理:仲介手数料
        Dim strKoukokuZero As String            '項目ゼロ処理:広告費用
        Dim strTyuusyaZero As String            '項目ゼロ処理:休業補償
        Dim strKanrihiZero As String            '項目ゼロ処理:管理費
        Dim strTsuboKanrihiZero As String       '項目ゼロ処理:坪当たり管理費
        Dim strSyohiyouZero As String           '項目ゼロ処理:消費税
        Dim intShikikinZero As Integer          '項目ゼロ確認:敷金
        Dim intReikinZero As Integer            '項目ゼロ確認:礼金
        Dim intHosyoukinZero As Integer         '項目ゼロ確認:保証金
        Dim intShikibkiZero As Integer          '項目ゼロ確認:敷引き
        Dim intTyuukaiZero As Integer           '項目ゼロ確認:仲介手数料
        Dim intKoukokuZero As Integer           '項目ゼロ確認:広告費用
        Dim intTyuusyaZero As Integer           '項目ゼロ確認:休業補償
        Dim intKanrihiZero As Integer           '項目ゼロ確認:管理費
        Dim intTsuboKanrihiZero As Integer      '項目ゼロ確認:坪当たり管理費
        Dim intSyohiyouZero As Integer          '項目ゼロ確認:消費税

        '会社名
        Dim Company As String
        '住所
        Dim Address As String
        '電話番号
        Dim Tel As String
        'FAX番号
        Dim Fax As String
        'URL
        Dim URL As String
        'モバイルURL
        Dim PhURL As String
        'Email
        Dim Email As String
        '免許番号
        Dim License As String
        'Other
        Dim Member1 As String
        Dim Member2 As String
        Dim Member3 As String
        Dim Member4 As String
        Dim Member5 As String
        'エリアｰ--------------------------------
        Dim WalkMode As Integer                 '物件検索時、徒歩分数でも検索をおこない、メールの追加をする。
        Dim TrainNm As String                   '会社の登録(沿線)
        Dim StationNm As String                 '会社の登録(駅)
        '--------------------------------初期指定PC/Phメール設定項目
        Dim Logging As Integer                  'ログ保存期間
        Dim LogErrMode As Integer               '開発モード－－－＞ログの内容をイベントログに書き込むか
        Dim InHPUp As Integer                   'ホームページUpload機能の有効化
        Dim TodayStyle As Integer               '本日公開物件情報

        Dim MailSendType As Integer             '送信実行方式　メタ判定か？メーカー判定か？

        Dim CustHopeIn As Integer               '希望条件を挿入するか？　しないか？
        '↓送信件数の個別項目に変更
        Dim CustHopeNum As Integer               '希望条件を挿入する時送信件数設定も有効
        ''' <summary>
        ''' MailCount and MailCountPh both come from a key named MailCount, read from the PcMail and
        ''' PhMail sections respectively.
        ''' </summary>
        Dim MailCount As Integer                '設定した送信件数
        Dim MailCountPh As Integer              '設定した送信件数

        ''' <summary>
        ''' This field through EkiEvenLineFont are read from SysHp.ini, which has no selection
        ''' suffix and so is shared by every selection; NewUpdate defaults to 1 and the other
        ''' integers here to 0.
        ''' </summary>
        Dim Syousai As String                 '詳細画面から送信
        Dim Cellular As Integer               '携帯OPEN後の接続状態
        Dim PhDescriptionPageMake As Integer  '携帯説明ページ作成自動


        Dim AttestMode As Integer             '送信する時の認証方法

        Dim NewUpdate As Integer              '前回お知らせ以降のみ対象にする＞True

        ''' <summary>
        ''' The six Eki colour strings come from the Kyojyu section and fall back to the
        ''' six-character defaults given in GetIni when missing.
        ''' </summary>
        Dim EkiTitle As String                '駅　見出し行　背景色
        Dim EkiTitleFont As String            '駅　見出し行　文字色

        Dim EkiOddLine As String              '駅　奇数行　背景色
        Dim EkiOddLineFont As String          '駅　奇数行　文字色
        Dim EkiEvenLine As String             '駅　偶数行　背景色
        Dim EkiEvenLineFont As String         '駅　偶数行　文字色
        '--------------------------------共通設定項目
        Dim AutoReturn As Integer                 '自動戻し処理
        ''' <summary>
        ''' Together with AutoReturn above, this group is read from system\{UniqueName}SysMail.ini.
        ''' AutoReturn defaults to 75, SendTimeSpan and RequestMax to 1, the remaining integers to 0
        ''' and the strings to "".
        ''' </summary>
        Dim BccAddress As String                  'BCC自動挿入
        Dim SendOpenConfirm As Integer            '開封確認送信
        Dim SenderAccountNo As Integer            '差出元アカウント番号
        '--------------------------------選択環境依存設定項目
        Dim PcNormalTemplateNo As Integer         '通常メールテンプレート(PC)
        ''' <summary>
        ''' The eight template and signature numbers are read from keys ending in the selection
        ''' suffix, so each selection keeps its own choice in one shared SysMail file. The Changed
        ''' fields use keys spelled with "Change", for example PcChangeTemplateNo3 for selection 3.
        ''' </summary>
        Dim PcNormalSignatureNo As Integer        '通常メール署名
        Dim PcChangedTemplateNo As Integer        '変更メールテンプレート(PC)
        Dim PcChangedSignatureNo As Integer       '変更メール署名

        Dim PhNormalTemplateNo As Integer         '通常メールテンプレート(Ph)
        Dim PhNormalSignatureNo As Integer        '通常メール署名
        Dim PhChangedTemplateNo As Integer        '変更メールテンプレート(Ph)
        Dim PhChangedSignatureNo As Integer       '変更メール署名

        Dim SendTimeSpan As Integer               '送信間隔

        ''' <summary>
        ''' The five SendCategory values are read from keys SendCategory0 to SendCategory4, which
        ''' have no selection suffix.
        ''' </summary>
        Dim SendCategory0 As Integer              '条件種類変更:賃貸
        Dim SendCategory1 As Integer              '条件種類変更:事務所
        Dim SendCategory2 As Integer              '条件種類変更:売マン
        Dim SendCategory3 As Integer              '条件種類変更:売土地
        Dim SendCategory4 As Integer              '条件種類変更:駐車場
        '--------------------------------
        Dim RequestMax As Integer                 '個別要望ごとの通数
        '--------------------------------項目整理タブ機能
        Dim SortItem As String
        Dim SortMode As String
        '--------------------------------
        Dim ScheduleRule As Integer              'スケジュール設定形態　毎日、曜日、月日

    End Structure

    'ダイナミックieアプリケーション全般系ini構造体
    '最後の構造体に要素を追加する場合、必ず下部に追加すること
    Public Structure DynConfig
        'アカウント情報
        Dim Domain As String
        ''' <summary>
        ''' Domain comes from srv/domain in dyn_srv.ini, and PC_Detail and SMF_Detail come from the
        ''' detail key of the pc and smf sections.
        ''' </summary>
        Dim PC_Detail As String
        Dim SMF_Detail As String
        ''' <summary>
        ''' Set from the account key of dyn_srv.ini; when that file is absent it keeps its previous
        ''' value, which is False for a new instance.
        ''' </summary>
        Dim AccountShow As Boolean
    End Structure

#End Region


#Region "関数　Private形"

    '文字列読込み
    Private Function ReadIni(ByVal SectionName As String, ByVal KeyName As String, ByVal Defaults As String, ByVal FileName As String) As String
        ' The buffer's capacity (255 here) is passed as nSize, so the API copies at most that many
        ' characters, terminator included, and cuts longer values off.
        Dim ret As New StringBuilder(255)

        Try
            ' The API's count of copied characters is ignored; when the key or the file is missing
            ' the buffer receives Defaults, so the default is what comes back.
            GetPrivateProfileString(SectionName, KeyName, Defaults, ret, CUInt(ret.Capacity), FileName)
            ReadIni = ret.ToString()
        Catch e As Exception
            ' Failure yields "" rather than Defaults, so a caller cannot tell a failed call from
            ' an empty value.
            Me.cLog.WriteLog("【ReadIni】" & e.Message)
            ReadIni = ""
        End Try

    End Function

    '数値読込み
    Private Function ReadIni(ByVal SectionName As String, ByVal KeyName As String, ByVal Defaults As Integer, ByVal FileName As String) As Integer
        Try
            ' A missing key or file gives Defaults. CInt converts the unsigned result and throws
            ' if it exceeds Integer.MaxValue; that exception is caught below.
            ReadIni = CInt(GetPrivateProfileInt(SectionName, KeyName, Defaults, FileName))
        Catch e As Exception
            Me.cLog.WriteLog("【ReadIni】" & e.Message)
            ' -1 marks a failed read. It is stored in the structure like any other value, so
            ' callers see -1 rather than the default.
            ReadIni = -1
        End Try
    End Function

    '書込み
    Private Function WriteIni(ByVal SectionName As String, ByVal KeyName As String, ByVal Param As String, ByVal FileName As String) As Boolean
        Try
            ' Only an exception makes this return False; the API's own integer result is not
            ' examined.
            WritePrivateProfileString(SectionName, KeyName, Param, FileName)
            WriteIni = True
        Catch e As Exception
            Me.cLog.WriteLog("【WriteIni】" & e.Message)
            WriteIni = False
        End Try

    End Function


    ''' <summary>
    ''' Reads every MailConfig field and, when dyn_srv.ini exists, the DynConfig fields, in five
    ''' passes over separate INI files under the startup folder. Returns True when no exception
    ''' escapes, and False after logging one; fields assigned before the failure keep their new
    ''' values.
    ''' </summary>
    Public Function GetIni() As Boolean
        Dim FileName As String
        Try
            '通常ファイルの読み込み

            '共通設定項目
            '--------------------------------メールファイルから取得
            'メール作成システム系設定
            FileName = System.Windows.Forms.Application.StartupPath & "\system\SysCfg" & Me._SelectNumString & ".ini"

            ' Keys missing from SysCfg{suffix}.ini, or a missing file, leave these fields at the
            ' defaults passed here rather than at their previous values.
            Me._Config.BCodeMode = ReadIni("Option", "BCodeMode", 0, FileName)                                  '物件のみ場合のシステム共有リンク設定ON/OFF
            Me._Config.MailMax = ReadIni("Option", "MailMax", 100, FileName)                                    '最大送信件数
            Me._Config.BukkenAddMode = ReadIni("Option", "BukkenAddMode", 0, FileName)                          '物件案内文追加
            Me._Config.AddText = ReadIni("Option", "AddText", "", FileName)                                     '追加文字列
            '項目ゼロ処理
            Me._Config.ChangingChinryo = ReadIni("Option", "ChangingChinryo", "", FileName)                     '名称変更:賃料
            Me._Config.ChangingTuboChinryo = ReadIni("Option", "ChangingTuboChinryo", "", FileName)             '名称変更:坪単価
            Me._Config.intTikunenNoInput = ReadIni("Option", "intTikunenNoInput", 0, FileName)
            Me._Config.strTikunenNoInput = ReadIni("Option", "strTikunenNoInput", "", FileName)
            Me._Config.strShikikinZero = ReadIni("Option", "strShikikinZero", "", FileName)                     '項目ゼロ処理:敷金
            Me._Config.strReikinZero = ReadIni("Option", "strReikinZero", "", FileName)                         '項目ゼロ処理:礼金
            Me._Config.strHosyoukinZero = ReadIni("Option", "strHosyoukinZero", "", FileName)                   '項目ゼロ処理:保証金
            Me._Config.strShikibkiZero = ReadIni("Option", "strShikibkiZero", "", FileName)                     '項目ゼロ処理:敷引き
            Me._Config.strTyuukaiZero = ReadIni("Option", "strTyuukaiZero", "", FileName)                       '項目ゼロ処理:仲介手数料
            Me._Config.strKoukokuZero = ReadIni("Option", "strKoukokuZero", "", FileName)                       '項目ゼロ処理:広告費用
            Me._Config.strTyuusyaZero = ReadIni("Option", "strTyuusyaZero", "", FileName)                       '項目ゼロ処理:休業補償
            Me._Config.strKanrihiZero = ReadIni("Option", "strKanrihiZero", "", FileName)                       '項目ゼロ処理:管理費
            Me._Config.strTsuboKanrihiZero = ReadIni("Option", "strTsuboKanrihiZero", "", FileName)             '項目ゼロ処理:坪当たり管理費
            Me._Config.strSyohiyouZero = ReadIni("Option", "strSyohiyouZero", "", FileName)                     '項目ゼロ処理:消費税
            Me._Config.intShikikinZero = ReadIni("Option", "intShikikinZero", 0, FileName)                      '項目ゼロ確認:敷金
            Me._Config.intReikinZero = ReadIni("Option", "intReikinZero", 0, FileName)                          '項目ゼロ確認:礼金
            Me._Config.intHosyoukinZero = ReadIni("Option", "intHosyoukinZero", 0, FileName)                    '項目ゼロ確認:保証金
            Me._Config.intShikibkiZero = ReadIni("Option", "intShikibkiZero", 0, FileName)                      '項目ゼロ確認:敷引き
            Me._Config.intTyuukaiZero = ReadIni("Option", "intTyuukaiZero", 0, FileName)                        '項目ゼロ確認:仲介手数料
            Me._Config.intKoukokuZero = ReadIni("Option", "intKoukokuZero", 0, FileName)                        '項目ゼロ確認:広告費用
            Me._Config.intTyuusyaZero = ReadIni("Option", "intTyuusyaZero", 0, FileName)                        '項目ゼロ確認:休業補償
            Me._Config.intKanrihiZero = ReadIni("Option", "intKanrihiZero", 0, FileName)                        '項目ゼロ確認:管理費
            Me._Config.intTsuboKanrihiZero = ReadIni("Option", "intTsuboKanrihiZero", 0, FileName)              '項目ゼロ確認:坪当たり管理費
            Me._Config.intSyohiyouZero = ReadIni("Option", "intSyohiyouZero", 0, FileName)                      '項目ゼロ確認:消費税

            '印字レイアウトタブ設定
            Me._Config.Company = ReadIni("Printer", "Company", "", FileName)
            Me._Config.Address = ReadIni("Printer", "Address", "", FileName)
            Me._Config.Tel = ReadIni("Printer", "Tel", "", FileName)
            Me._Config.Fax = ReadIni("Printer", "Fax", "", FileName)
            Me._Config.URL = ReadIni("Printer", "URL", "", FileName)
            Me._Config.PhURL = ReadIni("Printer", "PhURL", "", FileName)
            Me._Config.Email = ReadIni("Printer", "Email", "", FileName)
            Me._Config.License = ReadIni("Printer", "License", "", FileName)

            Me._Config.Member1 = ReadIni("Printer", "Member1", "", FileName)
            Me._Config.Member2 = ReadIni("Printer", "Member2", "", FileName)
            Me._Config.Member3 = ReadIni("Printer", "Member3", "", FileName)

            Me._Config.Member4 = ReadIni("Printer", "Member4", "", FileName)
            Me._Config.Member5 = ReadIni("Printer", "Member5", "", FileName)
            'エリア
            Me._Config.WalkMode = ReadIni("Area", "WalkMode", 0, FileName)
            Me._Config.TrainNm = ReadIni("Area", "TrainNm", "", FileName)
            Me._Config.StationNm = ReadIni("Area", "StationNm", "", FileName)

            'システム全般系ini
            FileName = System.Windows.Forms.Application.StartupPath & "\system\SysDat" & Me._SelectNumString & ".ini"

            ' SysDat also carries the selection suffix, so each selection has its own file.
            Me._Config.Logging = ReadIni("System", "Logging", 1, FileName)
            Me._Config.LogErrMode = ReadIni("System", "LogErrMode", 1, FileName)
            Me._Config.InHPUp = ReadIni("CustomFixedProperty", "InHPUp", 0, FileName)
            Me._Config.TodayStyle = ReadIni("CustomFixedProperty", "TodayStyle", 0, FileName)

            Me._Config.MailSendType = ReadIni("MatchingProperty", "MailSendType", 0, FileName)

            Me._Config.CustHopeIn = ReadIni("MatchingProperty", "CustHopeIn", 0, FileName)
            Me._Config.CustHopeNum = ReadIni("MatchingProperty", "CustHopeNum", 1, FileName)


            Me._Config.MailCount = ReadIni("PcMail", "MailCount", 5, FileName)
            Me._Config.MailCountPh = ReadIni("PhMail", "MailCount", 2, FileName)

            '----------------------------------------------------------------
            FileName = System.Windows.Forms.Application.StartupPath & "\system\SysHp.ini"
            ' SysHp.ini is read the same way for every selection. The key NewUpDate differs in
            ' case from the field name, which is harmless because profile key lookup ignores case.
            Me._Config.Syousai = ReadIni("HomePage", "Syousai", "", FileName)
            Me._Config.Cellular = ReadIni("HomePage", "Cellular", 0, FileName)
            Me._Config.PhDescriptionPageMake = ReadIni("HomePage", "PhDescriptionPageMake", 0, FileName)
            Me._Config.AttestMode = ReadIni("HomePage", "AttestMode", 0, FileName)
            Me._Config.NewUpdate = ReadIni("HomePage", "NewUpDate", 1, FileName)

            Me._Config.EkiTitle = ReadIni("Kyojyu", "EkiTitle", "FF962D", FileName)
            Me._Config.EkiTitleFont = ReadIni("Kyojyu", "EkiTitleFont", "FFFFFF", FileName)

            Me._Config.EkiOddLine = ReadIni("Kyojyu", "EkiOddLine", "FFFFFF", FileName)
            Me._Config.EkiOddLineFont = ReadIni("Kyojyu", "EkiOddLineFont", "000000", FileName)
            Me._Config.EkiEvenLine = ReadIni("Kyojyu", "EkiEvenLine", "E6E6E6", FileName)
            Me._Config.EkiEvenLineFont = ReadIni("Kyojyu", "EkiEvenLineFont", "000000", FileName)

            'ユニーク導入メールファイル
            '--------------------------------ユニーク導入メールファイル
            FileName = System.Windows.Forms.Application.StartupPath & "\system\" & Me._UniqueName & "SysMail.ini"

            ' UniqueName is part of the file name, so separate accounts read separate SysMail
            ' files. AutoReturn, BccAddress and SendOpenConfirm come from the Property section,
            ' and SenderAccountNo from Parameter, all without a selection suffix.
            Me._Config.AutoReturn = ReadIni("Property", "AutoReturn", 75, FileName)                                 '自動戻し処理
            Me._Config.BccAddress = ReadIni("Property", "BccAddress", "", FileName)                                 'BCC自動挿入
            Me._Config.SendOpenConfirm = ReadIni("Property", "SendOpenConfirm", 0, FileName)                        '開封確認送信
            Me._Config.SenderAccountNo = ReadIni("Parameter", "SenderAccountNo", 0, FileName)                       '差出元アカウント番号

            ' With SelectNumString "2" this reads the key PcNormalTemplateNo2; with selection 0
            ' the key is plain PcNormalTemplateNo.
            Me._Config.PcNormalTemplateNo = ReadIni("Parameter", "PcNormalTemplateNo" & Me._SelectNumString, 0, FileName)       '通常メールテンプレート(PC)
            Me._Config.PcNormalSignatureNo = ReadIni("Parameter", "PcNormalSignatureNo" & Me._SelectNumString, 0, FileName)     '通常メール署名

            Me._Config.PcChangedTemplateNo = ReadIni("Parameter", "PcChangeTemplateNo" & Me._SelectNumString, 0, FileName)   '変更メールテンプレート(PC)
            Me._Config.PcChangedSignatureNo = ReadIni("Parameter", "PcChangeSignatureNo" & Me._SelectNumString, 0, FileName)  '変更メール署名

            Me._Config.PhNormalTemplateNo = ReadIni("Parameter", "PhNormalTemplateNo" & Me._SelectNumString, 0, FileName)     '通常メールテンプレート(Ph)
            Me._Config.PhNormalSignatureNo = ReadIni("Parameter", "PhNormalSignatureNo" & Me._SelectNumString, 0, FileName)   '通常メール署名

            Me._Config.PhChangedTemplateNo = ReadIni("Parameter", "PhChangeTemplateNo" & Me._SelectNumString, 0, FileName)   '変更メールテンプレート(Ph)
            Me._Config.PhChangedSignatureNo = ReadIni("Parameter", "PhChangeSignatureNo" & Me._SelectNumString, 0, FileName) '変更メール署名

            Me._Config.SendTimeSpan = ReadIni("Parameter", "SendTimeSpan", 1, FileName)                              '送信間隔

            Me._Config.SendCategory0 = ReadIni("Parameter", "SendCategory0", 0, FileName)                           '条件種類
            Me._Config.SendCategory1 = ReadIni("Parameter", "SendCategory1", 0, FileName)                           '条件種類
            Me._Config.SendCategory2 = ReadIni("Parameter", "SendCategory2", 0, FileName)                           '条件種類
            Me._Config.SendCategory3 = ReadIni("Parameter", "SendCategory3", 0, FileName)                           '条件種類
            Me._Config.SendCategory4 = ReadIni("Parameter", "SendCategory4", 0, FileName)                           '条件種類
            '-------------------------------------------------------------------------
            Me._Config.RequestMax = ReadIni("Parameter", "RequestMax", 1, FileName)
            '-------------------------------------------------------------------------
            Me._Config.SortItem = ReadIni("Parameter", "SortItem", "", FileName)
            Me._Config.SortMode = ReadIni("Parameter", "SortMode", "", FileName)
            Me._Config.ScheduleRule = ReadIni("Parameter", "ScheduleRule", 0, FileName)

            'ダイナミックie接続設定
            FileName = System.Windows.Forms.Application.StartupPath & "\dyn_srv.ini"
            ' The existence check means a missing file leaves the earlier Dyn values in place
            ' instead of replacing them with the empty defaults the API would return.
            If System.IO.File.Exists(FileName) = True Then
                Me._Dyn.Domain = ReadIni("srv", "domain", "", FileName)
                Me._Dyn.PC_Detail = ReadIni("pc", "detail", "", FileName)
                Me._Dyn.SMF_Detail = ReadIni("smf", "detail", "", FileName)
                ' A missing or empty account key means False.
                Dim strAccount As String = ReadIni("account", "account", "", FileName)
                ' AndAlso stops before CBool when the text is empty. Text such as "True" or
                ' "False" converts directly; text CBool cannot convert throws, and the outer Catch
                ' then returns False after Domain and the detail fields have already been updated.
                Me._Dyn.AccountShow = strAccount <> "" AndAlso CBool(strAccount)
            End If

            Return True

        Catch e As Exception
            ' Reached mainly through failures outside ReadIni, such as the CBool conversion,
            ' because each ReadIni call catches its own exceptions.
            Me.cLog.WriteLog("【GetIni】" & e.Message)
            Return False
        End Try

    End Function

#End Region


#Region " リソースの破棄を検知する "

    Private disposedValue As Boolean = False        ' 重複する呼び出しを検知するには

    ''' <summary>
    ''' No resources are held, so disposing releases nothing; the flag only records that Dispose
    ''' ran.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        ' Assigned outside the If, so it is set on every call; repeated calls do no other work.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' このコードは Visual Basic によって正しく実装されたり Dispose パターン(後述)を実装です。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードをこのメソッドの 
        ' Dispose(ByVal disposing As Boolean) に入力してください。
        Dispose(True)
        ' Tells the garbage collector not to run a finalizer for this instance once Dispose has
        ' been called.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
