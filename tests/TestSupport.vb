Module TestSupport
    ''' <summary>
    ''' A BelsaRio behind the licence check: no valid code is made, the test sets the private field.
    ''' </summary>
    Function ActivatedMail() As BelsaRio
        Dim mail As New BelsaRio()
        GetType(BelsaRio).GetField("verifiedlic", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(mail, True)
        Return mail
    End Function

    Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "belsario-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' A port of this machine where nothing listens, at least for now.
    ''' </summary>
    Function FreePort() As Integer
        Dim probe As New TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
    End Function

    ''' <summary>
    ''' Waits for the single .eml that a send left in the folder and parses it.
    ''' </summary>
    Function SingleMessage(folder As String) As MimeKit.MimeMessage
        Dim deadline As Date = Now.AddSeconds(10)
        Do While Directory.GetFiles(folder, "*.eml").Length = 0 And Now < deadline
            Threading.Thread.Sleep(50)
        Loop
        Return MimeKit.MimeMessage.Load(Assert.Single(Directory.GetFiles(folder, "*.eml")))
    End Function
End Module

''' <summary>
''' Runs the mail-server stand-in (stubs/SmtpStub, built with the tests) on a free port of this
''' machine, writing into a folder of its own, for as long as the tests of one class run.
''' </summary>
Public Class SmtpStubFixture
    Implements IDisposable

    Public ReadOnly Port As Integer
    Public ReadOnly Folder As String = NewFolder()
    Private ReadOnly stub As Process

    Public Sub New()
        Port = FreePort()
        Dim root As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(root.FullName, "stubs"))
            root = root.Parent
        Loop
        Dim dll As String = Path.Combine(root.FullName, "stubs", "SmtpStub", "bin", "Debug", "net10.0", "SmtpStub.dll")
        stub = Process.Start(New ProcessStartInfo("dotnet", """" & dll & """ " & Port & " """ & Folder & """") With {.UseShellExecute = False})
        Dim deadline As Date = Now.AddSeconds(60)
        Do
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                End Using
                Exit Do
            Catch ex As SocketException When Now < deadline And Not stub.HasExited
                Threading.Thread.Sleep(200)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Clears the folder, so that each test finds only its own message.
    ''' </summary>
    Public Sub Clear()
        For Each file In Directory.GetFiles(Folder)
            IO.File.Delete(file)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not stub.HasExited Then stub.Kill()
        stub.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub
End Class
