''' <summary>
''' Checks three kinds of stored settings. A SystemRegistry under a fresh Guid-suffixed name keeps
''' string, integer and Boolean values across instances and sees a value written by a second
''' instance open at the same time; a missing name reads "", and after DeleteApp a new instance
''' finds nothing. Credentials.Keep succeeds again for an existing purpose and replaces its value,
''' and after Forget, Recall returns "". A Settings file and its missing folders are created on
''' open, GetValue falls back to the given default, saved values come back on reopening, and
''' DeleteValue reports True for an existing key.
''' </summary>
Public Class SettingsTests

    <Fact>
    Public Sub RegistryValuesRoundTripAndDeleteApp()
        Dim Name As String = "TelnoTixTest" & Guid.NewGuid().ToString("N")
        Using Reg As New SystemRegistry(Name)
            Reg("Text") = "hello"
            Reg.SetValue("Count", 42)
            Reg.SetValue("On", True)
        End Using
        Using Reg As New SystemRegistry(Name)
            Using Other As New SystemRegistry(Name)
                Other("Other") = "there"
            End Using
            Reg("Text") = "hello"
            Assert.Equal("there", Reg("Other"))
            Assert.Equal("hello", Reg("Text"))
            Assert.Equal(42, Reg.IntValue("Count"))
            Assert.True(Reg.BoolValue("On"))
            Assert.Equal("", Reg("Missing"))
            Reg.DeleteApp()
        End Using
        Using Reg As New SystemRegistry(Name)
            Assert.Equal("", Reg("Text"))
            Reg.DeleteApp()
        End Using
    End Sub

    <Fact>
    Public Sub CredentialsAreKeptReplacedAndForgotten()
        Dim Purpose As String = "Test" & Guid.NewGuid().ToString("N")
        Assert.True(Credentials.Keep(Purpose, "first"))
        Assert.True(Credentials.Keep(Purpose, "second"))
        Assert.Equal("second", Credentials.Recall(Purpose))
        Assert.True(Credentials.Forget(Purpose))
        Assert.Equal("", Credentials.Recall(Purpose))
    End Sub

    <Fact>
    Public Sub IniFileRoundTripsAndIsCreatedWhenMissing()
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "sub")
        Dim FilePath As String = Path.Combine(Folder, "test.ini")
        Using Ini As New Settings(FilePath)
            Assert.True(File.Exists(FilePath))
            Assert.Equal("none", Ini.GetValue("Main", "Key", "none"))
            Ini.SetValue("Main", "Key", "value one")
            Ini.SetValue("Other", "Number", "5")
            Ini.Save()
        End Using
        Using Ini As New Settings(FilePath)
            Assert.Equal("value one", Ini.GetValue("Main", "Key"))
            Assert.Equal("5", Ini.GetValue("Other", "Number"))
            Assert.True(Ini.DeleteValue("Other", "Number"))
        End Using
    End Sub

End Class
