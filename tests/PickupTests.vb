''' <summary>
''' Jobs 4 to 8 without a server: setpickupdir makes verzenden write the message as a .eml file.
''' </summary>
Public Class PickupTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test writes its files into a temporary
    ''' folder of its own.
    ''' </summary>
    Private ReadOnly folder As String = NewFolder()

    ''' <summary>
    ''' The name may hold a relative path such as pics/a.png. Its subfolders are created first, and
    ''' the full path is returned for use in setters and assertions.
    ''' </summary>
    Private Function Write(name As String, text As String) As String
        Dim file As String = Path.Combine(folder, name)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, text)
        Return file
    End Function

    ''' <summary>
    ''' Each call gets a fresh pickup folder, so the single .eml found there belongs to this send.
    ''' The empty string from verzenden means success.
    ''' </summary>
    Private Function SendToPickup(mail As BelsaRio) As MimeKit.MimeMessage
        Dim outbox As String = NewFolder()
        mail.setsender("sender@example.com", "")
        mail.setrecip("one@example.com", "")
        mail.setpickupdir(outbox)
        Assert.Equal("", mail.verzenden())
        Return SingleMessage(outbox)
    End Function

    ''' <summary>
    ''' Fails unless exactly one MIME part carries this Content-ID, so a duplicated or missing
    ''' inline part is caught.
    ''' </summary>
    Private Function PartWithId(message As MimeKit.MimeMessage, contentId As String) As MimeKit.MimePart
        Return Assert.Single(message.BodyParts.OfType(Of MimeKit.MimePart)().Where(Function(p) p.ContentId = contentId))
    End Function

    ''' <summary>
    ''' The type and decoded content of the one part with this Content-ID.
    ''' </summary>
    Private Function InlinePart(message As MimeKit.MimeMessage, contentId As String) As String
        Dim part As MimeKit.MimePart = PartWithId(message, contentId)
        Return part.ContentType.MimeType & " " & New StreamReader(part.Content.Open()).ReadToEnd()
    End Function

    <Fact>
    Public Sub PickupFolderGetsTheMessageWithTheBccList()
        Dim mail As BelsaRio = ActivatedMail()
        mail.setbody("Hallo")
        ' Two Bcc entries, one with a display name: the written Bcc header lists both addresses
        ' bare, without names.
        mail.setbcc("b1@example.com", "")
        mail.setbcc("b2@example.com", "Twee")

        Dim message As MimeKit.MimeMessage = SendToPickup(mail)
        Assert.Equal("<b1@example.com>, <b2@example.com>", message.Headers("Bcc"))
        Assert.Equal("one@example.com", message.To.Mailboxes.Single().Address)
    End Sub

    <Fact>
    Public Sub HtmlBodyFileGetsInlinePicturesAndZIndexCorrection()
        ' The picture lies outside the pictures folder and is referenced by absolute path, and it
        ' must stay unchanged in the HTML.
        Dim outside As String = Path.Combine(NewFolder(), "buiten.png")
        File.WriteAllText(outside, "PNGO")
        ' The expected numbers 0 to 3 follow the files' alphabetical order (a, b, s, u), not their
        ' order in the HTML, where the stylesheet comes first.
        Write("pics/a.png", "PNGA")
        Write("pics/b.gif", "GIFB")
        Write("pics/s.css", "p{}")
        Write("pics/u.png", "PNGU")
        ' Covers each kind of reference: a link href, an img src both quoted and unquoted, and a
        ' table background attribute.
        Dim body As String = Write("body.html", "<html><head><link href=""pics/s.css"" rel=stylesheet></head><body>" &
            "<p style=""z-index:5;"">Hallo</p><img src=""pics/a.png""><table background=""pics/b.gif""><tr><td>x</td></tr></table>" &
            "<img src=pics/u.png ><img src=""" & outside & """></body></html>")
        Dim mail As BelsaRio = ActivatedMail()
        mail.setbodybestandslocatie(body)
        mail.setplaatjesfolder(Path.Combine(folder, "pics"))
        mail.setstringvoorbody("VOOR")
        mail.setstringnabody("NA")

        Dim message As MimeKit.MimeMessage = SendToPickup(mail)
        Dim html As String = message.HtmlBody
        ' Only the href value becomes a cid reference; the link's other attributes stay as
        ' written.
        Assert.Contains("<link href=""cid:att-pic.2.css@IXTETIA"" rel=stylesheet>", html)
        Assert.Contains("<img src=""cid:att-pic.0.png@IXTETIA"">", html)
        Assert.Contains("<table background=""cid:att-pic.1.gif@IXTETIA"">", html)
        ' An unquoted src comes back as uppercase SRC with quotes added, and the space before the
        ' closing bracket is kept.
        Assert.Contains("<img SRC=""cid:att-pic.3.png@IXTETIA"" >", html)
        Assert.Contains("<img src=""" & outside & """>", html)
        ' Worked example with the firefox option left at its default: z-index 5 becomes 105, a
        ' style block with z-index 101 is inserted before body, the prefix string follows the body
        ' tag, and the paragraph text gets wrapped in a span.
        Assert.Contains("{position:relative;z-index:101   }  </STYLE>   <body>VOOR <p style=""z-index:105;""><span>Hallo</span></p>", html)
        Assert.Contains("<td><span>x</span></td>", html)
        ' The suffix string lands just before the closing body tag.
        Assert.Contains("  NA</body>", html)
        ' For each rewritten reference there is one inline part, whose MIME type matches the file
        ' extension and whose content is the file's.
        Assert.Equal("image/png PNGA", InlinePart(message, "att-pic.0.png@IXTETIA"))
        Assert.Equal("image/gif GIFB", InlinePart(message, "att-pic.1.gif@IXTETIA"))
        Assert.Equal("text/css p{}", InlinePart(message, "att-pic.2.css@IXTETIA"))
        Assert.Equal("image/png PNGU", InlinePart(message, "att-pic.3.png@IXTETIA"))
        ' After the send, the body file and the whole pictures folder are both gone.
        Assert.False(File.Exists(body))
        Assert.False(Directory.Exists(Path.Combine(folder, "pics")))
    End Sub

    <Fact>
    Public Sub ZIndexEntityAndEncodingRules()
        Const page As String = "<html><body><p style=""z-index:12345;"">Hallo daar</p></body></html>"
        ' Without the firefox correction a value longer than four characters becomes -1.
        Dim mail As BelsaRio = ActivatedMail()
        mail.setbodybestandslocatie(Write("een.html", page))
        ' The same instance sends four times, and the firefox option is set again before each
        ' later send.
        mail.setfirefoxzordercorrectie(False)
        Assert.Contains("<p style=""z-index:-1;""><span>Hallo daar</span></p>", SendToPickup(mail).HtmlBody)
        ' GEENZINDEXCORRECTIEW2010 leaves the body as written.
        mail.setbodybestandslocatie(Write("twee.html", page))
        mail.setfirefoxzordercorrectie(False)
        mail.Multipurpose1("GEENZINDEXCORRECTIEW2010")
        ' TrimEnd allows for a trailing line break in the written body; otherwise the page must
        ' come back exactly as written.
        Assert.Equal(page, SendToPickup(mail).HtmlBody.TrimEnd())
        ' The entity conversion turns a space between tags into &#32;.
        mail.setbodybestandslocatie(Write("drie.html", page))
        mail.setfirefoxzordercorrectie(False)
        mail.Multipurpose1("GEENZINDEXCORRECTIEW2010")
        mail.sethtmlconversie(True)
        Assert.Contains(">Hallo&#32;daar<", SendToPickup(mail).HtmlBody)
        ' The body file is read in the encoding chosen, here UTF-16 without a byte order mark.
        Dim utf16 As String = Path.Combine(folder, "vier.html")
        ' UnicodeEncoding(False, False) writes little-endian UTF-16 without a byte order mark, so
        ' nothing in the file marks its encoding and reading it depends on the setting given next.
        File.WriteAllText(utf16, page, New Text.UnicodeEncoding(False, False))
        mail.setbodybestandslocatie(utf16)
        mail.setinleesbestandconversie(4)
        Assert.Contains(">Hallo daar</span>", SendToPickup(mail).HtmlBody)
    End Sub

    <Fact>
    Public Sub AlternateViewsComeFromFiles()
        Dim text As String = Write("tekst.txt", "platte tekst")
        Dim rich As String = Write("rijk.rtf", "{\rtf1 rijk}")
        Dim mail As BelsaRio = ActivatedMail()
        mail.setbodybestandslocatie(Write("body.html", "<html><body><p>Hallo</p></body></html>"))
        ' A path with no prefix is the plain-text view. The ten-character prefixes RTFRTFRTF? and
        ' BACKGROUN? mark the rich-text view and the body's background picture.
        mail.setalternateviewbestand(text)
        mail.setalternateviewbestand("RTFRTFRTF?" & rich)
        mail.setalternateviewbestand("BACKGROUN?" & Write("achter.jpg", "JPG"))
        ' With this setting, the loop below requires each of the three alternate views to be
        ' base64-encoded.
        mail.settransenc(1)

        Dim message As MimeKit.MimeMessage = SendToPickup(mail)
        Assert.Equal("platte tekst", message.TextBody.Trim())
        ' The background picture becomes a BACKGROUND attribute on the body tag, with a named cid
        ' where the other pictures get numbered ones.
        Assert.Contains("<body BACKGROUND=""cid:att-pic.BACKGROUND.jpg@IXTETIA""  >", message.HtmlBody)
        Assert.Equal("text/plain platte tekst", InlinePart(message, "alternate-txt"))
        Assert.StartsWith("text/html ", InlinePart(message, "alternate-html"))
        Assert.Equal("text/richtext {\rtf1 rijk}", InlinePart(message, "alternate-rtf"))
        Assert.Equal("image/jpeg JPG", InlinePart(message, "att-pic.BACKGROUND.jpg@IXTETIA"))
        For Each view In {"alternate-txt", "alternate-html", "alternate-rtf"}
            Assert.Equal(MimeKit.ContentEncoding.Base64, PartWithId(message, view).ContentTransferEncoding)
        Next
        ' The send deletes the text and rich-text view files just as it deletes a body file.
        Assert.False(File.Exists(text))
        Assert.False(File.Exists(rich))
    End Sub

    <Fact>
    Public Sub TestbodyReturnsTheRewrittenBodyAndThePictures()
        Dim picture As String = Write("logo.png", "PNG")
        Dim mail As BelsaRio = ActivatedMail()
        mail.setbodybestandslocatie(Write("body.html", "<html><body><img src=""logo.png""></body></html>"))

        ' testbody returns the rewritten HTML, then a CRLF, then the full path of the one picture
        ' it found.
        Assert.Equal("<html><body><img src=""cid:att-pic.0.png@IXTETIA""></body></html>" & vbCrLf & picture, mail.testbody())
    End Sub

    <Fact>
    Public Sub MissingBodyFileIsReported()
        Dim mail As BelsaRio = ActivatedMail()
        Dim body As String = Path.Combine(folder, "weg.html")
        mail.setsender("sender@example.com", "")
        mail.setrecip("one@example.com", "")
        mail.setbodybestandslocatie(body)

        ' A missing body file is reported by its full path in the returned string, not thrown.
        Assert.Equal("Bestand: " & body & " niet gevonden.", mail.verzenden())
    End Sub
End Class
