' Starts the site with the start script for the tests and stops it afterwards
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' The fixture polls this address until the site answers, and every test sends its requests to
    ''' it.
    ''' </summary>
    Public Const Url As String = "http://127.0.0.1:8080/WebForm1.aspx"
    ''' <summary>
    ''' Because this is a field initializer, the site starts before the constructor's polling loop
    ''' runs; the script path is taken four folders up from the test output directory.
    ''' </summary>
    Private ReadOnly site As Process = Process.Start("bash", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../start"))

    Public Sub New()
        ' This makes up to 180 attempts one second apart, about three minutes in all; if none
        ' succeeds, the loop simply ends and the fixture is still built.
        For i As Integer = 1 To 180
            Try
                ' Only a WebException counts as the site not being up yet; any other exception
                ' escapes the constructor.
                Call New WebClient().DownloadString(Url)
                Return
            Catch ex As WebException
                Threading.Thread.Sleep(1000)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", site.Id.ToString()).WaitForExit()
        ' The shell process is killed by its id, then waited on so that it has exited before the
        ' fixture is done.
        site.WaitForExit()
    End Sub
End Class

Public Class WebForm1Tests
    Implements IClassFixture(Of SiteFixture)

    ' Posts the form with Send, as a browser would after loading it
    Private Function Send(ByVal port As String) As String
        Dim client As New WebClient() With {.Encoding = Encoding.UTF8}
        ' Field values are sent raw apart from spaces written as +, so the UTF-8 setting above
        ' decides the bytes of the Cyrillic and CJK text.
        Dim form As String = "buttonSend=Send&textSmtpServer=127.0.0.1&textSmtpPort=" & port & "&textSenderName=Jöns&textSenderEmail=jons@example.com" &
            "&textToEmail=to@example.com&textCcEmail=cc@example.com&textSubject=Привет,+世界&textHtmlBody=<b>Мир</b>&textBody=Мир,+世界"
        ' This picks out the hidden __ fields of the fetched page; it matches only when name, id
        ' and value appear in that order.
        For Each hidden As Match In Regex.Matches(client.DownloadString(SiteFixture.Url), "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            ' The values are escaped because a + in them would otherwise be read back as a space.
            form &= "&" & hidden.Groups(1).Value & "=" & Uri.EscapeDataString(hidden.Groups(2).Value)
        Next
        client.Headers("Content-Type") = "application/x-www-form-urlencoded"
        Return client.UploadString(SiteFixture.Url, form)
    End Function

    <Fact>
    Public Sub GetShowsTheForm()
        Dim page As String = New WebClient().DownloadString(SiteFixture.Url)
        Assert.Contains("id=""textSmtpServer""", page)
        Assert.Contains("id=""buttonSend""", page)
    End Sub

    <Fact>
    Public Sub SendDeliversTheUnicodeMessage()
        ' A fake SMTP server that keeps the one session it takes
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 2526)
        Dim session As New StringBuilder()
        listener.Start()
        Dim server As Task = Task.Run(
            Sub()
                Using client As Sockets.TcpClient = listener.AcceptTcpClient(), reader As New StreamReader(client.GetStream()), writer As New StreamWriter(client.GetStream())
                    writer.AutoFlush = True
                    writer.Write("220 ready" & vbCrLf)
                    Dim line As String, data As Boolean
                    Do
                        line = reader.ReadLine()
                        ' Inside DATA this undoes dot-stuffing: a line "..x" is recorded as ".x".
                        session.Append(If(data And line.StartsWith(".."), line.Substring(1), line) & vbLf)
                        ' Outside DATA every line gets "250 ok", except DATA itself, which gets
                        ' 354; inside DATA only the closing "." is answered.
                        If Not data Or line = "." Then writer.Write(If(line = "DATA", "354 go on", "250 ok") & vbCrLf)
                        ' The flag turns on after a DATA line and off at the lone ".".
                        data = If(data, line <> ".", line = "DATA")
                    Loop Until line = "QUIT"
                End Using
            End Sub)
        Assert.Contains("Sent successfully!", Send("2526"))
        ' Waiting for the listener task ensures the whole session, up to QUIT, is in the builder
        ' before it is read.
        server.Wait()
        listener.Stop()
        ' Lines were joined with LF, so the split yields the commands before DATA, the message
        ' itself and the commands after its end; a count of three means one message.
        Dim parts As String() = session.ToString().Split({"DATA" & vbLf, vbLf & "." & vbLf}, StringSplitOptions.None)
        Assert.Equal(3, parts.Length)
        ' The recipients must appear in this order: the To address first, then the Cc address.
        Assert.Equal({"<to@example.com>", "<cc@example.com>"}, Regex.Matches(parts(0), "RCPT TO:(\S+)").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
        ' Parsing the message with MimeKit decodes the encoded headers and bodies, so the asserts
        ' below compare the original Unicode text.
        Dim message As MimeKit.MimeMessage = MimeKit.MimeMessage.Load(New MemoryStream(Encoding.UTF8.GetBytes(parts(1))))
        Assert.Equal("""Jöns"" <jons@example.com>", message.From.ToString())
        Assert.Equal("to@example.com", message.To.ToString())
        Assert.Equal("cc@example.com", message.Cc.ToString())
        Assert.Equal("Привет, 世界", message.Subject)
        Assert.Equal("<b>Мир</b>", message.HtmlBody)
        Assert.Equal("Мир, 世界", message.TextBody)
    End Sub

    <Fact>
    Public Sub PortNotANumberShowsTheValidatorMessage()
        Assert.Contains("Input string was not in a correct format.", Send("twenty-five"))
    End Sub

    <Fact>
    Public Sub PortWithNoServerShowsTheError()
        ' With nothing listening, the connect fails with an error that is not an
        ' SmtpCommandException, so the stub's Send returns 1.
        Assert.Contains("<span id=""labelStatus"">Error 1. ", Send("2527"))
    End Sub
End Class
