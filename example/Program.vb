''' <summary>
''' A caller's part: activate, fill and send one message, and print what verzenden returns.
''' Arguments: CODE SENDER RECIPIENT SUBJECT SERVER PORT BODY [PICTUREFOLDER], where BODY is an HTML
''' file when one exists by that name, and the text of the message otherwise.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 7 Then
            Console.WriteLine("Usage: Example CODE SENDER RECIPIENT SUBJECT SERVER PORT BODY [PICTUREFOLDER]")
            Return 2
        End If
        Dim mail As New BelsaRio()
        mail.lverify(args(0))
        mail.setsender(args(1), "")
        mail.setrecip(args(2), "")
        mail.setsubj(args(3))
        mail.setserver(args(4))
        mail.setport(CInt(args(5)))
        If IO.File.Exists(args(6)) Then
            mail.setbodybestandslocatie(args(6))
            If args.Length > 7 Then mail.setplaatjesfolder(args(7))
        Else
            mail.setbody(args(6))
        End If
        Dim result As String = mail.verzenden()
        Console.WriteLine(If(result = "", "Sent.", result))
        Return If(result = "", 0, 1)
    End Function
End Module
