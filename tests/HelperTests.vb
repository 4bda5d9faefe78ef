''' <summary>
''' Jobs 9 to 11: folder removal, the debug helpers on good input, and alsbestaatindex.
''' </summary>
Public Class HelperTests
    ''' <summary>
    ''' A whitespace-only path must leave the folder alone. The check reads the deepest file, so a
    ''' partial delete would also fail here.
    ''' </summary>
    <Fact>
    Public Sub DeldirRemovesAFolderWithItsContents()
        Dim folder As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(folder, "sub"))
        File.WriteAllText(Path.Combine(folder, "a.txt"), "a")
        File.WriteAllText(Path.Combine(folder, "sub", "b.txt"), "b")
        Dim mail As New BelsaRio()

        mail.deldir("  ")
        Assert.True(File.Exists(Path.Combine(folder, "sub", "b.txt")))
        ' A folder that holds a file and a subfolder with its own file is removed in one call,
        ' contents included.
        mail.deldir(folder)
        Assert.False(Directory.Exists(folder))
    End Sub

    <Fact>
    Public Sub DebugHelpersCreateCopyWriteAndMove()
        Dim folder As String = NewFolder()
        Dim source As String = Path.Combine(folder, "view.txt")
        File.WriteAllText(source, "zicht")
        Dim pictures As String = Path.Combine(folder, "pics")
        Directory.CreateDirectory(pictures)
        File.WriteAllText(Path.Combine(pictures, "a.png"), "PNG")
        Dim debugmap As String = Path.Combine(folder, "debug")
        Dim mail As New BelsaRio()

        ' The parent is given with a trailing backslash and the child name apart, and the result
        ' must be the debug folder directly under it.
        mail.createmap(folder & "\", "debug")
        Assert.True(Directory.Exists(debugmap))
        ' The file is copied under its own name into the target folder, and the source stays where
        ' it was.
        mail.kopiebestand(source, debugmap)
        Assert.Equal("zicht", File.ReadAllText(Path.Combine(debugmap, "view.txt")))
        Assert.True(File.Exists(source))
        mail.maakbestand("body", debugmap, "body1.txt")
        Assert.Equal("body", File.ReadAllText(Path.Combine(debugmap, "body1.txt")))
        ' Unlike kopiebestand, kopiefolder moves: the pictures end up in a Plaatjes subfolder of
        ' the first argument, and the source folder is gone.
        mail.kopiefolder(debugmap, pictures)
        Assert.Equal("PNG", File.ReadAllText(Path.Combine(debugmap, "Plaatjes", "a.png")))
        Assert.False(Directory.Exists(pictures))
    End Sub

    <Fact>
    Public Sub AlsbestaatindexGivesEmptyPastTheEnd()
        Dim mail As New BelsaRio()
        Dim list As String() = {"een", "twee"}

        ' With a count of 2, index 1 lies inside and index 2 lies past the end, which gives an
        ' empty string and no exception.
        Assert.Equal("twee", mail.alsbestaatindex(list, 1, 2))
        Assert.Equal("", mail.alsbestaatindex(list, 2, 2))
    End Sub
End Class
