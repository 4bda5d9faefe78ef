''' <summary>
''' Jobs 2, 3 and 8: verzenden to the mail-server stand-in, through MailKit and System.Net.Mail.
''' </summary>
Public Class SmtpTests
    Implements IClassFixture(Of SmtpStubFixture)

    ''' <summary>
    ''' One stub serves every test of this class; the constructor, which xUnit runs before each
    ''' test, empties its folder.
    ''' </summary>
    Private ReadOnly server As SmtpStubFixture

    Public Sub New(server As SmtpStubFixture)
        Me.server = server
        server.Clear()
    End Sub

    ''' <summary>
    ''' Every send in this class shares these settings. Only the port varies, so the failure test
    ''' can aim at a port where nothing listens.
    ''' </summary>
    Private Function MailTo(port As Integer) As BelsaRio
        Dim mail As BelsaRio = ActivatedMail()
        mail.setsender("sender@example.com", "Afzender")
        mail.setrecip("one@example.com", "Eerste Ontvanger")
        mail.setsubj("Onderwerp")
        mail.setbody("Hallo")
        mail.setserver("127.0.0.1")
        mail.setport(port)
        Return mail
    End Function

    <Fact>
    Public Sub MailKitSendsEverySetting()
        Dim attachment As String = Path.Combine(NewFolder(), "bijlage.txt")
        File.WriteAllText(attachment, "inhoud")
        Dim mail As BelsaRio = MailTo(server.Port)
        ' A recipient given without a display name shows up with its local part as the name, as
        ' the To assertion below expects.
        mail.setrecip("two@example.com", "")
        mail.setcc("cc@example.com", "Kopie")
        mail.setbcc("hidden@example.com", "")
        mail.setreplyto("reply@example.com", "Antwoord")
        mail.setpriority("Low")
        mail.setontvangstbevestiging(True)
        ' Copying oneself adds the sender as the last To address, not as a Cc.
        mail.setbmezelfinkopieren(True)
        mail.setattachment(attachment)
        ' With HTML mail off, the message has a text body and no HTML body.
        mail.sethtmlmail(False)

        Assert.Equal("", mail.verzenden())

        Dim message As MimeKit.MimeMessage = SingleMessage(server.Folder)
        Assert.Equal("""Eerste Ontvanger"" <one@example.com>, ""two"" <two@example.com>, ""Afzender"" <sender@example.com>", message.To.ToString())
        Assert.Equal("""Kopie"" <cc@example.com>", message.Cc.ToString())
        ' The Bcc address is left out of the headers, yet it still reaches the server as an
        ' envelope recipient, which the stub records.
        Assert.Empty(message.Bcc)
        Assert.Contains("hidden@example.com", message.Headers("X-Stub-Rcpt-To"))
        Assert.Equal("""Antwoord"" <reply@example.com>", message.ReplyTo.ToString())
        Assert.Equal(MimeKit.MessagePriority.NonUrgent, message.Priority)
        Assert.Equal("sender@example.com", message.Headers("Disposition-Notification-To"))
        Assert.Equal("Onderwerp", message.Subject)
        Assert.Equal("Hallo", message.TextBody.Trim())
        Assert.Null(message.HtmlBody)
        Dim part As MimeKit.MimePart = Assert.Single(message.Attachments.OfType(Of MimeKit.MimePart)())
        Assert.Equal("bijlage.txt", part.FileName)
        ' The single attachment gets att.0 as its Content-ID.
        Assert.Equal("att.0", part.ContentId)
        ' Without a login through Multipurpose2, MailKit offers the default credentials; the server
        ' refuses that empty login and the message goes out without one.
        Assert.Equal("", message.Headers("X-Stub-User"))
    End Sub

    <Fact>
    Public Sub MailKitLogsInWithTheMultipurposeUser()
        Dim mail As BelsaRio = MailTo(server.Port)
        ' Settings go in as KEY:value strings. The stub accepts any password, so only the user
        ' name is checked.
        mail.Multipurpose2("USER_EMAIL:jan")
        mail.Multipurpose2("ww_email:geheim")

        Assert.Equal("", mail.verzenden())
        Assert.Equal("jan", SingleMessage(server.Folder).Headers("X-Stub-User"))
    End Sub

    <Fact>
    Public Sub DomainLoginSendsThroughSystemNetMail()
        Dim mail As BelsaRio = MailTo(server.Port)
        mail.Multipurpose2("USER_EMAIL:piet")
        mail.Multipurpose2("WW_EMAIL:geheim")
        ' Adding a domain makes the send go through System.Net.Mail, and the stub still records
        ' the login user.
        mail.Multipurpose2("DOMEIN_EMAIL:kantoor")

        Assert.Equal("", mail.verzenden())
        Dim message As MimeKit.MimeMessage = SingleMessage(server.Folder)
        Assert.Equal("piet", message.Headers("X-Stub-User"))
        Assert.Equal("Onderwerp", message.Subject)
    End Sub

    <Fact>
    Public Sub FailedSendsReturnTheErrorAndClearTheSettings()
        ' Nothing listens on this port, so both send paths fail. The test checks the error text
        ' each returns and the settings it lists.
        Dim closedPort As Integer = FreePort()
        Dim mail As BelsaRio = MailTo(closedPort)
        Dim result As String = mail.verzenden()
        Assert.Contains("Fout op regel: 720" & vbCrLf, result)
        Assert.Contains("srecip = one@example.com", result)

        mail = MailTo(closedPort)
        ' The domain selects the other send path, and that path reports its failure in a different
        ' format.
        mail.Multipurpose2("DOMEIN_EMAIL:kantoor")
        result = mail.verzenden()
        Assert.StartsWith("Fout bij verzenden op regel 740 ", result)
        Assert.Contains("iport = " & closedPort, result)

        ' The failed send cleared every setting: with no setters the empty address fails.
        result = mail.verzenden()
        Assert.Contains("Fout op regel: 70" & vbCrLf, result)
        Assert.Contains("srecip = " & vbCrLf, result)
    End Sub
End Class
