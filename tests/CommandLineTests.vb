''' <summary>
''' Checks how CommandLineArgs parses its input. Names ignore case and may start with one or two
''' dashes, and quotes are stripped from values and file names. Only the first = splits a name from
''' its value, and the first file also answers to InputFile. A leading slash marks a switch only
''' where it isn't the path separator.
''' </summary>
Public Class CommandLineTests

    <Fact>
    Public Sub ParsesSwitchesFlagsQuotesAndFiles()
        Dim Args As New CommandLineArgs({"-Format=png", "--Quality=""80""", "-?", "-Name=a=b", """my file.jpg""", "second.png"})
        Assert.Equal("png", Args("format"))
        Assert.Equal(80, Args.IntValue("Quality"))
        Assert.True(Args.HelpRequested)
        Assert.Equal("a=b", Args("Name"))
        Assert.Equal({"my file.jpg", "second.png"}, Args.InputFiles)
        Assert.Equal("my file.jpg", Args("InputFile"))
        Assert.Equal(7, Args.IntValue("Missing", 7))
    End Sub

    <Fact>
    Public Sub SlashIsASwitchOnlyWhereItIsNotTheSeparator()
        Dim Args As New CommandLineArgs({"/Reset", "/tmp/picture.png"})
        If IO.Path.DirectorySeparatorChar = "/"c Then
            Assert.Equal({"/Reset", "/tmp/picture.png"}, Args.InputFiles)
        Else
            Assert.True(Args.BoolValue("Reset"))
        End If
    End Sub

End Class
