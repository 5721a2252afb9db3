Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports TelnoTix

''' <summary>
''' Keeps Music Minder's local copy of rsgain up to date with the latest release on GitHub
''' </summary>
Public Class RsGainUpdater

    ''' <summary>
    ''' The GitHub release endpoint that reports the latest version and where to download it; the
    ''' environment variable MUSICMINDER_RSGAIN_RELEASES points the check elsewhere
    ''' </summary>
    Private Const LatestRelease As String = "https://api.github.com/repos/complexlogic/rsgain/releases/latest"

    ''' <summary>
    ''' The registry key that remembers when we last consulted GitHub
    ''' </summary>
    Private Const LastCheckKey As String = "RsGainLastCheck"

    ''' <summary>
    ''' The result of a check: the newly installed copy, if any, and a note worth showing the user
    ''' </summary>
    Public Class Outcome

        ''' <summary>
        ''' The newly installed copy, or nothing when no update was installed
        ''' </summary>
        Public Property Installed As RsGain

        ''' <summary>
        ''' A note for the user about what happened
        ''' </summary>
        Public Property Message As String

    End Class

    ''' <summary>
    ''' Checks GitHub for a newer release of rsgain and installs it when there is one
    ''' </summary>
    ''' <param name="Current">The currently chosen copy of rsgain, or nothing when rsgain isn't installed at all</param>
    ''' <param name="Registry">Where we remember the date of the last check</param>
    ''' <param name="Force">True to check even when we already checked today</param>
    ''' <param name="Refetch">True to download the latest version even if our copy is current, replacing it with a fresh one from GitHub</param>
    ''' <returns>What happened, so the user can be told</returns>
    Public Shared Async Function CheckAsync(Current As RsGain, Registry As SystemRegistry,
            Optional Force As Boolean = False, Optional Refetch As Boolean = False) As Task(Of Outcome)

        Dim Today As String = Date.Today.ToString("yyyy-MM-dd")

        If Not Force AndAlso Not Refetch AndAlso Registry.Value(LastCheckKey) = Today Then
            Return New Outcome With {.Message = "rsgain checked for updates today already."}
        End If

        Try
            Using Http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(20)}
                Http.DefaultRequestHeaders.UserAgent.ParseAdd("MusicMinder/1.0 (+https://github.com/complexlogic/rsgain)")

                Dim Json As String = Await Http.GetStringAsync(If(Environment.GetEnvironmentVariable("MUSICMINDER_RSGAIN_RELEASES"), LatestRelease))
                Dim Latest = [Parse](Json)
                Registry.Value(LastCheckKey) = Today

                If Latest.Version Is Nothing OrElse Latest.Url Is Nothing Then
                    Return New Outcome With {.Message = "rsgain's release page did not list a Windows build."}
                End If

                Dim CurrentVersion As Version = If(Current Is Nothing, New Version(0, 0), [Normalize](Current.Version))
                If Latest.Version <= CurrentVersion AndAlso Not Refetch Then
                    Return New Outcome With {.Message = $"rsgain {Current?.Version} is the latest."}
                End If

                Dim Downloaded As RsGain = Await DownloadAsync(Http, Latest.Version, Latest.Url)
                If Downloaded Is Nothing Then
                    Return New Outcome With {.Message = $"rsgain {Latest.Version} is out, but the download did not work; still using {Current?.Version}."}
                End If

                RemoveOlderDownloads(Downloaded)
                Return New Outcome With {.Installed = Downloaded, .Message = $"rsgain updated to {Downloaded.Version}."}
            End Using

        Catch Ex As Exception
            Return New Outcome With {.Message = $"Could not check for a newer rsgain: {Ex.Message}"}
        End Try
    End Function

    ''' <summary>
    ''' Reads a release listing: the version it names and where to download its Windows build
    ''' </summary>
    ''' <param name="Json">The listing, as JSON</param>
    ''' <returns>The version and the Windows build, or nothing for a piece the listing doesn't give</returns>
    Private Shared Function [Parse](Json As String) As (Version As Version, Url As String)

        Using Document As JsonDocument = JsonDocument.Parse(Json)
            Dim Release As JsonElement = Document.RootElement
            Dim Version As Version = [Normalize](Release.GetProperty("tag_name").GetString())

            If Release.TryGetProperty("assets", Nothing) Then
                For Each Asset As JsonElement In Release.GetProperty("assets").EnumerateArray()
                    Dim Name As String = Asset.GetProperty("name").GetString()
                    If Name IsNot Nothing AndAlso Name.EndsWith("-win64.zip", StringComparison.OrdinalIgnoreCase) Then
                        Return (Version, Asset.GetProperty("browser_download_url").GetString())
                    End If
                Next
            End If

            Return (Version, Nothing)
        End Using
    End Function

    ''' <summary>
    ''' Reads a version out of a tag like v2.0.1 or 2.0.1-win64; the leading v and anything past the version are not part of it, and what we can't read is treated as nothing at all, older than every release
    ''' </summary>
    Private Shared Function [Normalize](Text As String) As Version
        If String.IsNullOrWhiteSpace(Text) Then Return New Version(0, 0)

        Dim Trimmed As String = Text.Trim().TrimStart("v"c, "V"c)
        Dim Parsed As Version = Nothing
        If Version.TryParse(Trimmed, Parsed) Then Return Parsed

        Dim Prefix = Regex.Match(Trimmed, "^\d+(\.\d+)*")
        If Prefix.Success AndAlso Version.TryParse(If(Prefix.Value.Contains("."c), Prefix.Value, Prefix.Value & ".0"), Parsed) Then Return Parsed

        Return New Version(0, 0)
    End Function

    ''' <summary>
    ''' Downloads a release build and unpacks it where rsgain is looked for; nothing when the download or the archive turns out to be no good
    ''' </summary>
    Private Shared Async Function DownloadAsync(Http As HttpClient, Ver As Version, Url As String) As Task(Of RsGain)
        Dim Folder As String = Path.Combine(RsGain.DownloadFolder, Ver.ToString())
        Dim Staging As String = Folder & ".partial"
        Dim Archive As String = Folder & ".zip"

        Try
            Directory.CreateDirectory(RsGain.DownloadFolder)
            If Directory.Exists(Staging) Then Directory.Delete(Staging, True)

            Using Response As HttpResponseMessage = Await Http.GetAsync(Url, HttpCompletionOption.ResponseHeadersRead)
                Response.EnsureSuccessStatusCode()
                Using Download As New FileStream(Archive, FileMode.Create, FileAccess.Write, FileShare.None)
                    Await Response.Content.CopyToAsync(Download)
                End Using
            End Using

            ZipFile.ExtractToDirectory(Archive, Staging)
            Dim Found As String = Directory.GetFiles(Staging, "rsgain.exe", SearchOption.AllDirectories).FirstOrDefault()
            If Found Is Nothing Then Return Nothing

            Dim Contents As String = Path.GetDirectoryName(Found)
            ' The fresh copy is tried where it was unpacked, so one that fails leaves the working
            ' copy of the same version in place.
            If RsGain.At(Found, "chosen") Is Nothing Then Return Nothing
            If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
            Directory.Move(Contents, Folder)

            Dim Installed = RsGain.At(Path.Combine(Folder, "rsgain.exe"), "chosen")
            If Installed Is Nothing Then Directory.Delete(Folder, True)

            Return Installed

        Catch Ex As Exception
            Return Nothing

        Finally
            Try
                If File.Exists(Archive) Then File.Delete(Archive)
                If Directory.Exists(Staging) Then Directory.Delete(Staging, True)
            Catch Ex As Exception
                ' ignore
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Deletes kept builds of rsgain other than the one we are about to use
    ''' </summary>
    Private Shared Sub RemoveOlderDownloads(Keep As RsGain)
        Try
            Dim InUse As String = Path.GetDirectoryName(Keep.ExePath)
            For Each Folder As String In Directory.GetDirectories(RsGain.DownloadFolder)
                If Not String.Equals(Folder, InUse, StringComparison.OrdinalIgnoreCase) Then
                    Try
                        Directory.Delete(Folder, True)
                    Catch Ex As Exception
                        ' ignore
                    End Try
                End If
            Next
        Catch Ex As Exception

        End Try
    End Sub

End Class
