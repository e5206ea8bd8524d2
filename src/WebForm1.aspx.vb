Imports AddEmailLib

''' <summary>
''' Web page that collects SMTP settings, the sender, recipients and both HTML and plain-text bodies
''' from its controls, then builds and sends one message through AddEmailLib when the send button is
''' clicked.
''' </summary>
Public Class WebForm1
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents textSmtpServer As System.Web.UI.WebControls.TextBox
    Protected WithEvents textSmtpPort As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkSmtpSSL As System.Web.UI.WebControls.CheckBox
    Protected WithEvents textSmtpUsername As System.Web.UI.WebControls.TextBox
    Protected WithEvents textSmtpPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkSmtpSPA As System.Web.UI.WebControls.CheckBox
    Protected WithEvents textSenderName As System.Web.UI.WebControls.TextBox
    Protected WithEvents textSenderEmail As System.Web.UI.WebControls.TextBox
    Protected WithEvents buttonSend As System.Web.UI.WebControls.Button
    Protected WithEvents textToName As System.Web.UI.WebControls.TextBox
    Protected WithEvents textToEmail As System.Web.UI.WebControls.TextBox
    Protected WithEvents textCcName As System.Web.UI.WebControls.TextBox
    Protected WithEvents labelStatus As System.Web.UI.WebControls.Label
    Protected WithEvents textCcEmail As System.Web.UI.WebControls.TextBox
    Protected WithEvents textSubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents textHtmlBody As System.Web.UI.WebControls.TextBox
    Protected WithEvents textBody As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Used only to show exceptions thrown while the message is built or sent; the click handler
    ''' resets it at the start and marks it invalid on failure.
    ''' </summary>
    Protected WithEvents validator1 As System.Web.UI.WebControls.CustomValidator

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Nothing is set up here, so all the work happens in the click handler, and every value is
    ''' read fresh from the controls on each postback.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
    End Sub

    Private Sub buttonSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonSend.Click
        ' Clearing the validator and the status label first keeps a message from an earlier click
        ' from showing next to the new result.
        validator1.ErrorMessage = ""
        validator1.IsValid = True
        labelStatus.Text = ""


        Try
            ' SMTP
            Dim SmtpMail As AddEmailLib.SmtpMailClass
            SmtpMail = New AddEmailLib.SmtpMailClass()
            SmtpMail.SmtpServer = textSmtpServer.Text
            ' A blank or non-numeric port makes Integer.Parse throw, and a value beyond Integer
            ' range throws an overflow exception; both land in the Catch below and appear through
            ' the validator, so no send is attempted.
            SmtpMail.SmtpPort = Integer.Parse(textSmtpPort.Text)
            ' The flag is only ever set to True; when the box is unchecked, the property keeps
            ' whatever value the new object starts with. The same holds for SPA below.
            If chkSmtpSSL.Checked Then SmtpMail.SmtpSSL = True
            SmtpMail.SmtpUsername = textSmtpUsername.Text
            SmtpMail.SmtpPassword = textSmtpPassword.Text
            If chkSmtpSPA.Checked Then SmtpMail.SmtpSPA = True

            ' Create message
            Dim Message As AddEmailLib.MailMessageClass
            Message = New AddEmailLib.MailMessageClass()
            Message.MessageSubject = textSubject.Text
            Message.MessagePriority = AddEmailLib.MailPriority.mpHighest
            ' The HTML box fills the main body and the plain-text box fills the alternative body;
            ' both get the same charset and encoding below.
            Message.MessageBody = textHtmlBody.Text
            Message.MessageBodyFormat = AddEmailLib.MailFormat.mfHtml
            Message.AltMessageBody = textBody.Text
            Message.MessageBodyCharset = "unicode"
            Message.MessageBodyEncoding = AddEmailLib.MailEncoding.UUEncode
            Message.AltMessageBodyCharset = "unicode"
            Message.AltMessageBodyEncoding = AddEmailLib.MailEncoding.UUEncode

            ' Sender
            Dim senderAddress As AddEmailLib.MailAddressClass
            senderAddress = New AddEmailLib.MailAddressClass()
            senderAddress.Address = textSenderEmail.Text
            senderAddress.Name = textSenderName.Text
            ' The sender is set even when both sender fields are empty; no check is made here.
            Message.Sender = senderAddress

            ' Recipient
            If textToEmail.Text.Length > 0 Then
                ' A recipient is added only when an address was typed, so a name without an
                ' address is ignored. If both address boxes are empty, the message reaches Send
                ' with no recipients.
                Dim recipient As AddEmailLib.MailAddressClass
                recipient = New AddEmailLib.MailAddressClass()
                recipient.Address = textToEmail.Text
                recipient.Name = textToName.Text
                Message.AddRecipient(recipient)
            End If

            ' CC recipient
            If textCcEmail.Text.Length > 0 Then
                Dim ccrecipient As AddEmailLib.MailAddressClass
                ccrecipient = New AddEmailLib.MailAddressClass()
                ccrecipient.Address = textCcEmail.Text
                ccrecipient.Name = textCcName.Text
                Message.AddCcRecipient(ccrecipient)
            End If

            ' Send
            Dim ErrorMessage As String
            Dim ErrorCode As Integer
            ' Failures reported by the library come back as a return code plus the text in
            ' ErrorMessage and go to the status label, while thrown exceptions go to the validator
            ' instead.
            ErrorCode = SmtpMail.Send(Message, True, ErrorMessage)
            ' Zero is taken as success; any other value, positive or negative, is shown with its
            ' number.
            If ErrorCode = 0 Then
                labelStatus.Text = "Sent successfully!"
            Else
                labelStatus.Text = "Error " + ErrorCode.ToString() + ". " + ErrorMessage
            End If

        Catch ex As Exception
            ' Any exception message, such as a parse failure on the port, is shown by failing the
            ' validator; the status label stays empty, as cleared above.
            validator1.ErrorMessage = ex.Message
            validator1.IsValid = False
        End Try

    End Sub

End Class
