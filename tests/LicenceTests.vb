''' <summary>
''' Checks that verzenden returns the same refusal text on a fresh object and after an invalid
''' activation code.
''' </summary>
Public Class LicenceTests
    <Fact>
    Public Sub VerzendenRefusesUntilAValidCodeIsGiven()
        Dim mail As New BelsaRio()
        Assert.Equal("Geen geldige activeringscode gevonden.", mail.verzenden())
        mail.lverify("made-up code")
        Assert.Equal("Geen geldige activeringscode gevonden.", mail.verzenden())
    End Sub
End Class
