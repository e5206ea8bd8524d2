' Stand-in for the AddEmailLib COM component, which is not to be had here:
' only the members that WebForm1 uses, handing the real work on to MailKit and MimeKit.

Public Enum MailPriority
    mpHighest = XMessagePriority.Highest
End Enum

Public Enum MailFormat
    mfHtml = Text.TextFormat.Html
End Enum

Public Enum MailEncoding
    UUEncode = ContentEncoding.UUEncode
End Enum

Public Class MailAddressClass
    Public Address As String
    Public Name As String

    Friend Function ToMailbox() As MailboxAddress
        Return New MailboxAddress(Name, Address)
    End Function
End Class

Public Class MailMessageClass
    Public MessageSubject As String
    Public MessagePriority As MailPriority
    Public MessageBody As String
    Public MessageBodyFormat As MailFormat
    Public AltMessageBody As String
    Public MessageBodyCharset As String
    Public MessageBodyEncoding As MailEncoding
    Public AltMessageBodyCharset As String
    Public AltMessageBodyEncoding As MailEncoding
    Public Sender As MailAddressClass
    Private Recipients As New InternetAddressList()
    Private CcRecipients As New InternetAddressList()

    Public Sub AddRecipient(ByVal address As MailAddressClass)
        Recipients.Add(address.ToMailbox())
    End Sub

    Public Sub AddCcRecipient(ByVal address As MailAddressClass)
        CcRecipients.Add(address.ToMailbox())
    End Sub

    Private Shared Function Part(ByVal format As Text.TextFormat, ByVal charset As String, ByVal text As String, ByVal encoding As MailEncoding) As TextPart
        Part = New TextPart(format)
        Part.SetText(charset, text)
        Part.ContentTransferEncoding = encoding
    End Function

    ' The HTML body with its plain-text alternative, from the sender to each recipient
    Friend Function ToMimeMessage() As MimeMessage
        Dim body As New MultipartAlternative()
        body.Add(Part(Text.TextFormat.Plain, AltMessageBodyCharset, AltMessageBody, AltMessageBodyEncoding))
        body.Add(Part(MessageBodyFormat, MessageBodyCharset, MessageBody, MessageBodyEncoding))
        ToMimeMessage = New MimeMessage()
        ToMimeMessage.From.Add(Sender.ToMailbox())
        ToMimeMessage.To.AddRange(Recipients)
        ToMimeMessage.Cc.AddRange(CcRecipients)
        ToMimeMessage.Subject = MessageSubject
        ToMimeMessage.XPriority = MessagePriority
        ToMimeMessage.Body = body
    End Function
End Class

Public Class SmtpMailClass
    Public SmtpServer As String
    Public SmtpPort As Integer
    Public SmtpSSL As Boolean
    Public SmtpUsername As String
    Public SmtpPassword As String
    Public SmtpSPA As Boolean

    ' Returns 0 once sent, else the server's reply code (1 where there is none) with the reason
    Public Function Send(ByVal message As MailMessageClass, ByVal synchronous As Boolean, ByRef errorMessage As String) As Integer
        Try
            Using client As New SmtpClient()
                client.Connect(SmtpServer, SmtpPort, If(SmtpSSL, SecureSocketOptions.SslOnConnect, SecureSocketOptions.None))
                If SmtpSPA And SmtpUsername <> "" Then
                    client.Authenticate(New SaslMechanismNtlm(SmtpUsername, SmtpPassword))
                ElseIf SmtpUsername <> "" Then
                    client.Authenticate(SmtpUsername, SmtpPassword)
                End If
                client.Send(message.ToMimeMessage())
                client.Disconnect(True)
            End Using
            Return 0
        Catch ex As SmtpCommandException
            errorMessage = ex.Message
            Return ex.StatusCode
        Catch ex As Exception
            errorMessage = ex.Message
            Return 1
        End Try
    End Function
End Class
