<%@ Page Language="C#" AutoEventWireup="false" Inherits="UnicodeMail.WebForm1" ValidateRequest="false" %>
<html>
<body>
<form id="Form1" runat="server">
SMTP server <asp:TextBox id="textSmtpServer" runat="server" /><br>
Port <asp:TextBox id="textSmtpPort" runat="server" /><br>
SSL <asp:CheckBox id="chkSmtpSSL" runat="server" /><br>
Username <asp:TextBox id="textSmtpUsername" runat="server" /><br>
Password <asp:TextBox id="textSmtpPassword" runat="server" TextMode="Password" /><br>
Secure password authentication <asp:CheckBox id="chkSmtpSPA" runat="server" /><br>
Sender name <asp:TextBox id="textSenderName" runat="server" /><br>
Sender e-mail <asp:TextBox id="textSenderEmail" runat="server" /><br>
To name <asp:TextBox id="textToName" runat="server" /><br>
To e-mail <asp:TextBox id="textToEmail" runat="server" /><br>
Cc name <asp:TextBox id="textCcName" runat="server" /><br>
Cc e-mail <asp:TextBox id="textCcEmail" runat="server" /><br>
Subject <asp:TextBox id="textSubject" runat="server" /><br>
HTML body<br><asp:TextBox id="textHtmlBody" runat="server" TextMode="MultiLine" /><br>
Plain-text body<br><asp:TextBox id="textBody" runat="server" TextMode="MultiLine" /><br>
<asp:Button id="buttonSend" runat="server" Text="Send" /><br>
<asp:Label id="labelStatus" runat="server" /><br>
<asp:CustomValidator id="validator1" runat="server" />
</form>
</body>
</html>
