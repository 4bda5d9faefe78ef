' Stands in for a mail server, for the tests and the README's example: there is none on these
' machines. Arguments: a port and a folder. It listens on this machine only, offers AUTH PLAIN and
' LOGIN on the plain connection and accepts any login with a user name, and writes each message it
' receives into the folder as a .eml file whose first lines, X-Stub-User and X-Stub-Rcpt-To, record
' the login user and the envelope recipients (RCPT TO).
Module Program
    Sub Main(args As String())
        Dim port As Integer = Integer.Parse(args(0))
        Dim folder As String = args(1)
        Directory.CreateDirectory(folder)
        Dim options = New SmtpServerOptionsBuilder().ServerName("localhost").Endpoint(
            Sub(b) b.Endpoint(New IPEndPoint(IPAddress.Loopback, port)).AllowUnsecureAuthentication(True)).Build()
        Dim services As New ComponentModel.ServiceProvider()
        services.Add(New FolderStore(folder))
        services.Add(New DelegatingUserAuthenticator(Function(user As String, password As String) user <> ""))
        Console.WriteLine("SmtpStub listening on 127.0.0.1:" & port & ", writing to " & folder)
        Dim server As New SmtpServer.SmtpServer(options, services)
        server.StartAsync(CancellationToken.None).Wait()
    End Sub

    Private Class FolderStore
        Inherits MessageStore

        Private ReadOnly folder As String

        Public Sub New(folder As String)
            Me.folder = folder
        End Sub

        Public Overrides Function SaveAsync(context As ISessionContext, transaction As IMessageTransaction,
                                            buffer As ReadOnlySequence(Of Byte), cancellationToken As CancellationToken) As Task(Of SmtpResponse)
            Dim recipients As New List(Of String)
            For Each mailbox In transaction.To
                recipients.Add(mailbox.User & "@" & mailbox.Host)
            Next
            Dim user As String = If(context.Authentication.IsAuthenticated, context.Authentication.User, "")
            Dim path As String = IO.Path.Combine(folder, Guid.NewGuid().ToString("N") & ".eml")
            Using output As New FileStream(path & ".part", FileMode.CreateNew)
                Dim head As Byte() = Encoding.UTF8.GetBytes("X-Stub-User: " & user & vbCrLf &
                                                            "X-Stub-Rcpt-To: " & String.Join(", ", recipients) & vbCrLf)
                output.Write(head, 0, head.Length)
                For Each segment In buffer
                    Dim bytes As Byte() = segment.ToArray()
                    output.Write(bytes, 0, bytes.Length)
                Next
            End Using
            ' Renamed only when complete, so a reader never sees half a message.
            File.Move(path & ".part", path)
            Return Task.FromResult(SmtpResponse.Ok)
        End Function
    End Class
End Module
