' The tests share the program's folder (databases, settings, result logs), so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The program's folder made ready for a run: sample databases, settings, result logs.
Public Module TestEnv

    ''' <summary>
    ''' Every database, settings file and result log the helpers touch is resolved against this
    ''' folder.
    ''' </summary>
    Public ReadOnly Folder As String = System.Windows.Forms.Application.StartupPath
    Public ReadOnly ShiftJis As Encoding = Encoding.GetEncoding("shift_jis")

    ' The databases from the schema (and the sample rows unless withSample is False); no result logs.
    Public Sub ResetData(Optional ByVal withSample As Boolean = True)
        ' File.Delete does nothing for a missing file, so the reset also works on a folder that
        ' has never been run.
        For Each name As String In {"Data.mdb", "Mail.mdb", "SendResult.txt", "SendResultSimple.txt", "SendResultCust.txt", "AutoSender.log"}
            File.Delete(Path.Combine(Folder, name))
        Next
        If Directory.Exists(Path.Combine(Folder, "mail")) Then Directory.Delete(Path.Combine(Folder, "mail"), True)
        ' Each database gets its schema script, with the sample script appended when requested,
        ' and the whole text runs as one command against a freshly created file, since the old one
        ' was deleted above.
        For Each db As String In {"Data", "Mail"}
            Dim sql As String = File.ReadAllText(Path.Combine(Folder, "db", db & ".sql"))
            If withSample Then sql &= File.ReadAllText(Path.Combine(Folder, "sample", db & ".sql"))
            Execute(db, sql)
        Next
    End Sub

    ''' <summary>
    ''' Opens a new connection for each call; "Mail" means Mail.mdb in the program's folder, opened
    ''' as SQLite despite the extension.
    ''' </summary>
    Public Sub Execute(ByVal db As String, ByVal sql As String)
        Using cn As New SqliteConnection("Data Source=" & Path.Combine(Folder, db & ".mdb"))
            cn.Open()
            Using cmd As SqliteCommand = cn.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function Query(ByVal db As String, ByVal sql As String) As DataTable
        Dim dt As New DataTable
        Using cn As New SqliteConnection("Data Source=" & Path.Combine(Folder, db & ".mdb"))
            ' The adapter opens and closes the connection itself during Fill.
            Using da As New SqliteDataAdapter(sql, cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' system\<account>SysMail.ini with the given [Parameter] lines (the account's own settings).
    Public Sub WriteAccount(ByVal account As String, ByVal ParamArray lines() As String)
        ' The fixed defaults are written first and the caller's lines follow them, so a test can
        ' add keys after the defaults.
        File.WriteAllLines(Path.Combine(Folder, "system", account & "SysMail.ini"),
                           {"[Parameter]", "SenderAccountNo=1", "PcNormalTemplateNo=1", "PcNormalSignatureNo=1",
                            "PhNormalTemplateNo=2", "PhNormalSignatureNo=2", "PcChangeTemplateNo=3", "PcChangeSignatureNo=1",
                            "PhChangeTemplateNo=4", "PhChangeSignatureNo=2", "SendTimeSpan=0"}.Concat(lines))
    End Sub

    Public Function ReadResult(ByVal name As String) As String
        Return File.ReadAllText(Path.Combine(Folder, name), ShiftJis)
    End Function

    Public Function FreePort() As Integer
        ' Port 0 makes the system choose an unused loopback port, which is released again before
        ' the number is returned so a server can bind it.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Public Sub PointSmtpAt(ByVal port As Integer)
        ' Without a WHERE clause, every mail account row is pointed at the port.
        Execute("Mail", "UPDATE メールアカウントマスタ SET SMTPポート番号 = " & port)
    End Sub

    ' AutoSender.exe started as a user starts it; returns its exit code.
    Public Function RunProgram(ByVal account As String) As Integer
        ' MONO_IOMAP set to all makes Mono map the program's file paths without regard to case or
        ' backslashes.
        Dim start As New ProcessStartInfo("mono", "AutoSender.exe 0 " & account & " -n -n") With {
            .WorkingDirectory = Folder, .UseShellExecute = False}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using program As Process = Process.Start(start)
            ' The wait lasts up to 120000 ms, two minutes; if it runs out, the assertion fails
            ' before ExitCode is read.
            Assert.True(program.WaitForExit(120000), "AutoSender.exe did not end")
            Return program.ExitCode
        End Using
    End Function

    ' Main run in this process, as AutoSender.exe 0 <account> -n -n; returns the exit code.
    Public Function RunMain(ByVal account As String) As Integer
        ' Uses the same arguments as RunProgram, but errors surface in the test process.
        Return modMain.Main({"0", account, "-n", "-n"})
    End Function

    ' The program joined as Main joins it, with the account's settings.
    Public Function Prepare(ByVal account As String) As clsMailCreate
        Return modMain.Prepare({"0", account, "-n", "-n"})
    End Function

    Public Function CallPrivate(ByVal target As Object, ByVal name As String, ByVal ParamArray args() As Object) As Object
        ' Finds a non-public instance method by name on the object's runtime type and invokes it
        ' with the given arguments.
        Return target.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, args)
    End Function

End Module

' A local SMTP server (aiosmtpd) that keeps each mail it receives as a file.
Public Class MailServer
    Implements IDisposable

    ''' <summary>
    ''' Field initializers run before the constructor body, so the port is chosen before the server
    ''' starts.
    ''' </summary>
    Public ReadOnly Port As Integer = FreePort()
    Private ReadOnly box As String = Path.Combine(Path.GetTempPath(), "autosender-mail-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly server As Process

    Public Sub New()
        ' The Mailbox handler stores each received mail as a file in a Maildir at the given path.
        server = Process.Start(New ProcessStartInfo("/usr/bin/python3",
            "-m aiosmtpd -n -l 127.0.0.1:" & Port & " -c aiosmtpd.handlers.Mailbox " & box) With {.UseShellExecute = False})
        ' Polls up to 100 times at 100 ms, about ten seconds, until a connection succeeds, then
        ' continues either way.
        For attempt As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        ' This writes to Mail.mdb, so the server must be created after ResetData, which recreates
        ' that file.
        PointSmtpAt(Port)
    End Sub

    Public Function Messages() As List(Of MimeMessage)
        Dim received As String = Path.Combine(box, "new")
        ' With no new subfolder, no mail has arrived yet, so the result is an empty list.
        If Not Directory.Exists(received) Then Return New List(Of MimeMessage)
        Return Directory.GetFiles(received).Select(Function(f) MimeMessage.Load(f)).ToList()
    End Function

    Public Function MessageTo(ByVal address As String, ByVal subjectPart As String) As MimeMessage
        ' Single throws unless exactly one mail matches both the recipient and the subject text.
        Return Messages().Single(Function(m) m.To.Mailboxes.Any(Function(a) a.Address = address) AndAlso m.Subject.Contains(subjectPart))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is stopped and awaited before its mailbox directory is deleted.
        server.Kill()
        server.WaitForExit()
        If Directory.Exists(box) Then Directory.Delete(box, True)
    End Sub

End Class
