' Stand-in for the Dart PowerTCP SecureMail library, which no package registry serves.
' Only the members that AutoSender calls are here; the MIME work and the SMTP/POP3
' dialogue are handed on to MimeKit and MailKit. Every text part, plain body, subject and
' friendly name goes out in ISO-2022-JP unless a part names another charset.

Namespace Dart.PowerTCP.SecureMail

    Public Enum ContentEncoding
        [Default]
        SevenBit
    End Enum

    Public Enum Security
        None
    End Enum

    Public Enum PopLoginMethod
        UserPass
    End Enum

    Public Class MailAddress
        Public Property Address As String
        Public Property Friendly As String = ""

        Public Sub New(ByVal address As String)
            Me.Address = address
        End Sub

        Friend Function ToMailbox(ByVal encoding As Encoding) As MailboxAddress
            Return New MailboxAddress(encoding, Friendly, Address)
        End Function
    End Class

    Public Class MailAddresses
        Inherits Collection(Of MailAddress)
    End Class

    Public Class MessagePartStream
        Implements IDisposable

        Public Property Charset As String = ""
        Public Property ContentEncoding As ContentEncoding = ContentEncoding.Default
        Public Property ContentType As String = "text/plain"
        Public Property Text As String = ""

        Friend Function ToMimePart() As MimePart
            Dim slash As Integer = ContentType.IndexOf("/"c)
            Dim part As New TextPart(ContentType.Substring(slash + 1))
            part.SetText(MessageStream.CharsetOf(Charset), Text)
            If ContentEncoding = ContentEncoding.SevenBit Then
                part.ContentTransferEncoding = MimeKit.ContentEncoding.SevenBit
            End If
            Return part
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class MessageParts
        Public ReadOnly Property Simple As New Collection(Of MessagePartStream)
    End Class

    Public Class MessageStream
        Implements IDisposable

        Private Const DefaultCharset As String = "iso-2022-jp"
        Private built As MimeMessage

        Public ReadOnly Property [To] As New MailAddresses
        Public ReadOnly Property CC As New MailAddresses
        Public ReadOnly Property Bcc As New MailAddresses
        Public ReadOnly Property Parts As New MessageParts
        Public ReadOnly Property Attachments As New Collection(Of MessagePartStream)
        Public ReadOnly Property Header As New Collection(Of String)
        Public Property From As MailAddress
        Public Property Subject As String = ""
        Public Property Position As Long
        Public Property Text As String = ""
        Public Property ContentType As String = "text/plain"

        Friend Shared Function CharsetOf(ByVal name As String) As Encoding
            Return Encoding.GetEncoding(If(String.IsNullOrEmpty(name), DefaultCharset, name))
        End Function

        ' The MIME message is made once, so the copy that is stored is the copy that was sent.
        Friend Function ToMimeMessage() As MimeMessage
            If built IsNot Nothing Then Return built
            Dim encoding As Encoding = CharsetOf("")
            Dim message As New MimeMessage()
            message.From.Add(From.ToMailbox(encoding))
            For Each address As MailAddress In [To]
                message.To.Add(address.ToMailbox(encoding))
            Next
            For Each address As MailAddress In CC
                message.Cc.Add(address.ToMailbox(encoding))
            Next
            For Each address As MailAddress In Bcc
                message.Bcc.Add(address.ToMailbox(encoding))
            Next
            message.Headers.Replace(HeaderId.Subject, encoding, Subject)
            For Each line As String In Header
                Dim colon As Integer = line.IndexOf(":"c)
                message.Headers.Add(line.Substring(0, colon).Trim(), line.Substring(colon + 1).Trim())
            Next
            If Parts.Simple.Count > 0 Then
                Dim slash As Integer = ContentType.IndexOf("/"c)
                Dim body As New Multipart(ContentType.Substring(slash + 1))
                For Each part As MessagePartStream In Parts.Simple
                    body.Add(part.ToMimePart())
                Next
                message.Body = body
            Else
                Dim body As New TextPart("plain")
                body.SetText(encoding, Text)
                message.Body = body
            End If
            built = message
            Return built
        End Function

        Public Sub Store(ByVal stream As Stream)
            ToMimeMessage().WriteTo(stream)
        End Sub

        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ProgressEventArgs
        Inherits EventArgs

        Public ReadOnly Property Length As Integer
        Public ReadOnly Property Position As Integer

        Public Sub New(ByVal length As Integer, ByVal position As Integer)
            Me.Length = length
            Me.Position = position
        End Sub
    End Class

    Public Class SmtpEventArgs
        Inherits EventArgs

        Public ReadOnly Property Exception As Exception

        Public Sub New(ByVal exception As Exception)
            Me.Exception = exception
        End Sub
    End Class

    Public Class Smtp
        Implements IDisposable

        Public Property Security As Security = Security.None
        Public Property Server As String = ""
        Public Property ServerPort As Integer = 25
        Public Property Username As String = ""
        Public Property Password As String = ""
        ' Milliseconds.
        Public Property Timeout As Integer = 30000

        Public Event Progress(ByVal sender As Object, ByVal e As ProgressEventArgs)
        Public Event EndSend(ByVal sender As Object, ByVal e As SmtpEventArgs)

        ' Returns at once; the send runs on another thread and ends in EndSend.
        Public Sub BeginSend(ByVal message As MessageStream, ByVal state As Object)
            Dim mime As MimeMessage = message.ToMimeMessage()
            Dim worker As New Thread(Sub() Send(mime))
            worker.IsBackground = True
            worker.Start()
        End Sub

        Private Sub Send(ByVal mime As MimeMessage)
            Dim failure As Exception = Nothing
            Try
                Using client As New MailKit.Net.Smtp.SmtpClient()
                    client.Timeout = Timeout
                    client.Connect(Server, ServerPort, SecureSocketOptions.None)
                    If Not String.IsNullOrEmpty(Username) Then
                        client.Authenticate(Username, Password)
                    End If
                    client.Send(mime, Nothing, New SendProgress(Me))
                    client.Disconnect(True)
                End Using
            Catch ex As Exception
                failure = ex
            End Try
            RaiseEvent EndSend(Me, New SmtpEventArgs(failure))
        End Sub

        Friend Sub OnProgress(ByVal length As Long, ByVal position As Long)
            RaiseEvent Progress(Me, New ProgressEventArgs(CInt(length), CInt(position)))
        End Sub

        Private Class SendProgress
            Implements ITransferProgress

            Private ReadOnly owner As Smtp

            Public Sub New(ByVal owner As Smtp)
                Me.owner = owner
            End Sub

            Public Sub Report(ByVal bytesTransferred As Long, ByVal totalSize As Long) Implements ITransferProgress.Report
                owner.OnProgress(totalSize, bytesTransferred)
            End Sub

            Public Sub Report(ByVal bytesTransferred As Long) Implements ITransferProgress.Report
                owner.OnProgress(bytesTransferred, bytesTransferred)
            End Sub
        End Class

        ''' <summary>
        ''' Close does nothing in this stub, because Send opens its own connection for each message
        ''' and disconnects when done; in the Dart library, Close ends the open SMTP session.
        ''' </summary>
        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Pop
        Implements IDisposable

        Private ReadOnly client As New MailKit.Net.Pop3.Pop3Client()

        Public Sub Login(ByVal server As String, ByVal user As String, ByVal password As String, ByVal method As PopLoginMethod)
            ' The method argument is ignored here. The port is always 110 with no TLS, and
            ' MailKit's Authenticate picks the login mechanism itself, whereas in the Dart library
            ' UserPass asks for a plain USER/PASS login.
            client.Connect(server, 110, SecureSocketOptions.None)
            client.Authenticate(user, password)
        End Sub

        Public Sub Logout()
            client.Disconnect(True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            client.Dispose()
        End Sub
    End Class

End Namespace
