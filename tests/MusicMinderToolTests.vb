Imports Music_Minder

''' <summary>
''' Finding, downloading and updating Music Minder's tools, against the stand-in release server
''' (stubs/release-server) on 127.0.0.1. These share the user's download folders, so they stay in one class.
''' </summary>
Public Class MusicMinderToolTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance has its own served folder and free port, so the release server and its
    ''' files last exactly as long as the instance.
    ''' </summary>
    Private ReadOnly Served As String = ScratchFolder()
    Private ReadOnly Port As Integer = FreePort()
    Private ReadOnly Server As Process

    Public Sub New()
        Dim Scripts = Path.Combine(StubsFolder(), "release-server")
        ' fill.sh must succeed before serve.sh starts, and WaitForPort holds the constructor until
        ' the server accepts connections.
        Assert.Equal(0, RunProgramPlain("bash", $"""{Path.Combine(Scripts, "fill.sh")}"" ""{Served}"" {Port}"))
        Server = Process.Start(New ProcessStartInfo("bash", $"""{Path.Combine(Scripts, "serve.sh")}"" ""{Served}"" {Port}") With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
        WaitForPort(Port)
        ' Removing the download folder means each test starts with no downloaded rsgain.
        If Directory.Exists(RsGain.DownloadFolder) Then Directory.Delete(RsGain.DownloadFolder, True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        ' Clearing both URL overrides keeps one test's server address from reaching the next test.
        Environment.SetEnvironmentVariable("MUSICMINDER_FFMPEG_URL", Nothing)
        Environment.SetEnvironmentVariable("MUSICMINDER_RSGAIN_RELEASES", Nothing)
    End Sub

    ''' <summary>
    ''' Runs a program with its output left on the console and returns its exit code once it ends.
    ''' </summary>
    Private Shared Function RunProgramPlain(Exe As String, Arguments As String) As Integer
        Using P = Process.Start(New ProcessStartInfo(Exe, Arguments) With {.UseShellExecute = False})
            P.WaitForExit()
            Return P.ExitCode
        End Using
    End Function

    <Fact>
    Public Sub DownloadsFfmpegFromTheReleaseServer()
        ' The environment variable points the download at the local server. A good fetch is then
        ' found by Locate as "downloaded", with a version starting "number.number" and ffprobe.exe
        ' unpacked beside ffmpeg.
        Environment.SetEnvironmentVariable("MUSICMINDER_FFMPEG_URL", $"http://127.0.0.1:{Port}/ffmpeg-release-essentials.zip")
        Dim Fetched = Ffmpeg.DownloadAsync(Nothing, Threading.CancellationToken.None).Result
        Assert.NotNull(Fetched.Ffmpeg)
        Dim Found = Ffmpeg.Locate(Nothing)
        Assert.Equal("downloaded", Found.Source)
        Assert.Matches("^\d+\.\d+", Found.Version)
        Assert.True(File.Exists(Path.Combine(Ffmpeg.DownloadFolder, "ffprobe.exe")))

        ' An archive without ffmpeg.exe yields no Ffmpeg, only the outcome message.
        Environment.SetEnvironmentVariable("MUSICMINDER_FFMPEG_URL", $"http://127.0.0.1:{Port}/rsgain-3.6-win64.zip")
        Fetched = Ffmpeg.DownloadAsync(Nothing, Threading.CancellationToken.None).Result
        Assert.Null(Fetched.Ffmpeg)
        Assert.Equal("The download did not contain ffmpeg.exe.", Fetched.Outcome)
    End Sub

    <Fact>
    Public Sub KeepsRsGainUpToDate()
        Environment.SetEnvironmentVariable("MUSICMINDER_RSGAIN_RELEASES", $"http://127.0.0.1:{Port}/latest.json")
        ' A fresh registry name gives the once-a-day check an empty start, and DeleteApp in
        ' Finally removes it even when an assertion fails.
        Using Registry As New SystemRegistry("Music Minder Test " & Guid.NewGuid().ToString("N"))
            Try
                Dim First = RsGainUpdater.CheckAsync(Nothing, Registry).Result
                Assert.Equal("rsgain updated to 3.6.", First.Message)
                Dim Found = RsGain.Locate(Nothing)
                Assert.Equal("downloaded", Found.Source)
                ' A fetched rsgain is installed under a folder named for its version.
                Assert.Equal(Path.Combine(RsGain.DownloadFolder, "3.6", "rsgain.exe"), Found.ExePath)

                ' An unforced check on the same registry is skipped as already done today; Force
                ' bypasses that and finds 3.6 current, and Refetch installs again.
                Assert.Equal("rsgain checked for updates today already.", RsGainUpdater.CheckAsync(Found, Registry).Result.Message)
                Assert.Equal("rsgain 3.6 is the latest.", RsGainUpdater.CheckAsync(Found, Registry, Force:=True).Result.Message)
                Dim Again = RsGainUpdater.CheckAsync(Found, Registry, Refetch:=True).Result
                Assert.NotNull(Again.Installed)
                ' The served zip for the installed version is replaced by one whose rsgain.exe is
                ' only text. A refetch must fail, keep the installed version, and leave it
                ' loadable through At.
                Dim Listed = Path.Combine(Served, $"rsgain-{Found.Version}-win64.zip")
                File.Delete(Listed)
                Using Broken = IO.Compression.ZipFile.Open(Listed, IO.Compression.ZipArchiveMode.Create), Text As New StreamWriter(Broken.CreateEntry($"rsgain-{Found.Version}-win64/rsgain.exe").Open())
                    Text.Write("not a program")
                End Using
                Assert.EndsWith($"still using {Found.Version}.", RsGainUpdater.CheckAsync(Found, Registry, Refetch:=True).Result.Message)
                Assert.NotNull(RsGain.At(Found.ExePath))

                ' A freshly chosen free port has nothing listening, so a forced check fails and
                ' its message starts with the error prefix.
                Environment.SetEnvironmentVariable("MUSICMINDER_RSGAIN_RELEASES", $"http://127.0.0.1:{FreePort()}/latest.json")
                Assert.StartsWith("Could not check for a newer rsgain: ", RsGainUpdater.CheckAsync(Found, Registry, Force:=True).Result.Message)
            Finally
                Registry.DeleteApp()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub LocateTriesRememberedThenNewestDownloadThenPath()
        ' The built program is copied into three version folders. 3.10 must win over 3.6 and 3.5,
        ' so versions are compared by number; as plain text "3.10" would sort before "3.5".
        Dim Built = Path.GetDirectoryName(RsGainStandIn())
        For Each Version In {"3.5", "3.6", "3.10"}
            Dim Folder = Path.Combine(RsGain.DownloadFolder, Version)
            Directory.CreateDirectory(Folder)
            For Each FilePath In Directory.GetFiles(Built)
                File.Copy(FilePath, Path.Combine(Folder, Path.GetFileName(FilePath)), True)
            Next
        Next
        ' A chosen path that works is used as given; a chosen path that is missing falls back to
        ' the newest download.
        Assert.Equal("chosen", RsGain.Locate(RsGainStandIn()).Source)
        Dim Newest = RsGain.Locate(Path.Combine(Served, "missing.exe"))
        Assert.Equal(Path.Combine(RsGain.DownloadFolder, "3.10", "rsgain.exe"), Newest.ExePath)
        ' At rejects a file that is not a working program and returns Nothing.
        Assert.Null(RsGain.At(Path.Combine(Built, "TagLibSharp.dll")))
        Directory.Delete(RsGain.DownloadFolder, True)
        ' Once the downloads are removed and no path is chosen, Locate returns Nothing.
        Assert.Null(RsGain.Locate(Nothing))
    End Sub

End Class
