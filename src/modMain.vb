'起動
'  AutoSender.exe <環境選択No> <アカウント識別文字列> <Popパス> <Smtpパス>
'  パスワードの "-n" は空を表す
Public Module modMain

    Public Function Main(ByVal args() As String) As Integer
        Dim cMailCreate As clsMailCreate = Prepare(args)
        ' When the send data cannot be loaded, no window opens and the exit code is 1.
        If cMailCreate Is Nothing Then Return 1

        Using Form As New frmProgress(cMailCreate)
            Application.Run(Form)
            ' The exit code is 0 only when StartProc returned True. A failure or a cancellation
            ' that leaves Result False gives 1.
            Return IIf(Form.Result, 0, 1)
        End Using
    End Function

    '設定・送信データ・雛形を読み込み、送信クラスを組み立てる (送信データが読めなければ Nothing)
    Public Function Prepare(ByVal args() As String) As clsMailCreate
        ' This one log and the settings object below are shared by every object built here.
        Dim cLog As New clsLog("AutoSender.log")

        Dim cIniString As New clsIniString
        cIniString.cLog = cLog
        ' There must be at least four arguments. Otherwise args(2) or args(3) throws
        ' IndexOutOfRangeException, and a non-numeric first argument makes CInt throw.
        cIniString.SelectNum = CInt(args(0))
        cIniString.UniqueName = args(1)
        cIniString.PopPass = args(2)
        cIniString.SmtpPass = args(3)
        cIniString.GetIni()

        Dim cSendData As New clsSendData
        cSendData.cIniString = cIniString
        cSendData.cLog = cLog
        If Not cSendData.Initialize() Then Return Nothing

        Dim cMailCreate As New clsMailCreate
        cMailCreate.cHinagata = New clsHinagata
        cMailCreate.cIniString = cIniString
        cMailCreate.cSendData = cSendData
        cMailCreate.cLog = cLog
        Return cMailCreate
    End Function

End Module
