Imports System.Globalization
Imports System.Text.RegularExpressions

Public Class RsGain
    '    Locating and running rsgain, which measures loudness and writes the ReplayGain tags.

    Public ReadOnly Property ExePath As String
    Public ReadOnly Property Version As String
    Public ReadOnly Property Source As String   ' "chosen", "downloaded", "installed", "on PATH"

    Private Sub New(ExePath As String, Version As String, Source As String)
        Me.ExePath = ExePath
        Me.Version = Version
        Me.Source = Source
    End Sub

    ' Where RsGainUpdater installs versions, each in a folder named after it.
    Public Shared ReadOnly DownloadFolder As String =
        IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Zenratro", "Music Minder", "rsgain")

    '=== Locate ======================================================================================================================================

    ' Find a usable rsgain.exe or nothing: the user's chosen path, then the newest download, then PATH, then Program Files.  The first usable one wins.

    Public Shared Function Locate(RememberedPath As String) As RsGain
        For Each Candidate In Candidates(RememberedPath)
            Dim Runner As RsGain = At(Candidate.Path, Candidate.Source)
            If Runner IsNot Nothing Then
                Return Runner
            End If
        Next
        Return Nothing
    End Function

    ' Package up a specific executable, or nothing if it doesn't answer --version as rsgain does.

    Public Shared Function At(ExePath As String, Optional Source As String = "chosen") As RsGain
        If String.IsNullOrWhiteSpace(ExePath) OrElse Not IO.File.Exists(ExePath) Then
            Return Nothing
        End If
        Try
            Dim Output As String = Ffmpeg.RunRaw(ExePath, {"--version"}, Nothing, Threading.CancellationToken.None, 5000)
            Dim Match As Match = Regex.Match(If(Output, ""), "rsgain\s+v?(\d+(?:\.\d+)*)")
            Return If(Match.Success, New RsGain(IO.Path.GetFullPath(ExePath), Match.Groups(1).Value, Source), Nothing)
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Iterator Function Candidates(RememberedPath As String) As IEnumerable(Of (Path As String, Source As String))
        Yield (RememberedPath, "chosen")
        If IO.Directory.Exists(DownloadFolder) Then
            Dim Parsed As System.Version = Nothing
            For Each Folder In IO.Directory.GetDirectories(DownloadFolder).
                    Where(Function(F) System.Version.TryParse(IO.Path.GetFileName(F), Parsed)).
                    OrderByDescending(Function(F) System.Version.Parse(IO.Path.GetFileName(F)))
                Yield (IO.Path.Combine(Folder, "rsgain.exe"), "downloaded")
            Next
        End If
        Dim PathVariable As String = If(Environment.GetEnvironmentVariable("PATH"), "")
        For Each Dir As String In PathVariable.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            Yield (IO.Path.Combine(Dir.Trim(), "rsgain.exe"), "on PATH")
        Next
        Yield (IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "rsgain", "rsgain.exe"), "installed")
    End Function

    '=== Running =====================================================================================================================================

    ' Measure an album and tag it: rsgain custom mode, with its tab-separated table (-O) read back into the result.  A compilation is scanned without
    ' album gain (-a), so it gets track gains only.

    Public Function ScanAlbum(Album As Album, Options As ScanOptions, Progress As Action(Of Long), Token As Threading.CancellationToken) As AlbumResult
        Dim Args As New List(Of String) From {"custom", "-s", "i", "-l", Options.TargetLoudness.ToString(CultureInfo.InvariantCulture)}
        If Not Album.IsCompilation Then Args.Add("-a")
        If Options.TruePeak Then Args.Add("-t")
        Args.AddRange({"-c", If(Options.ClipProtection, "p", "n")})
        If Options.PreserveDates Then Args.Add("-p")
        Args.Add("-O")
        Args.AddRange(Album.Tracks)

        Dim Started = Date.Now
        Progress?.Invoke(0)
        Dim [Exit] As Integer = 0
        Dim Output As String = Ffmpeg.RunRaw(ExePath, Args, Album.Folder, Token, -1, [Exit])
        ' The table comes only once every track is measured; what remains is writing the tags.
        Progress?.Invoke(Album.TotalBytes)

        Dim Result As New AlbumResult With {.Album = Album, .ExitCode = [Exit], .Elapsed = Date.Now - Started}
        Dim Lines = Output.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        If [Exit] <> 0 Then
            Result.Outcome = AlbumOutcome.Failed
            Result.Warnings.AddRange(Lines.Skip(Math.Max(0, Lines.Length - 3)))
            Return Result
        End If

        For Each Row In Lines.SkipWhile(Function(L) Not L.StartsWith("Filename" & vbTab)).Skip(1).Select(Function(L) L.Split(ControlChars.Tab)).Where(Function(Cells) Cells.Length >= 7)
            Dim Loudness As Double = Number(Row(1)), Gain As Double = Number(Row(2))
            If Row(6).Trim() = "Y" Then Result.ClipAdjusted = True
            If Row(0) = "Album" AndAlso Not Album.IsCompilation Then
                Result.Gain = Gain
                Result.Loudness = Loudness
            Else
                Result.TrackGains.Add(Gain)
                Result.TracksScanned += 1
            End If
        Next
        Result.Outcome = If(Result.TracksScanned = Album.TrackCount, AlbumOutcome.Scanned, AlbumOutcome.ScannedWithWarnings)
        If Result.Outcome = AlbumOutcome.ScannedWithWarnings Then Result.Warnings.Add($"rsgain reported {Result.TracksScanned} of {Album.TrackCount} tracks")
        Return Result
    End Function

    ' Remove the ReplayGain tags from the given tracks, keeping their dates when asked (-p).  Returns rsgain's exit code, 0 for success.

    Public Function RemoveTags(Folder As String, Tracks As IEnumerable(Of String), PreserveDates As Boolean, Token As Threading.CancellationToken) As Integer
        Dim Args As New List(Of String) From {"custom", "-s", "d"}
        If PreserveDates Then Args.Add("-p")
        Args.AddRange(Tracks)
        Dim [Exit] As Integer = 0
        Ffmpeg.RunRaw(ExePath, Args, Folder, Token, -1, [Exit])
        Return [Exit]
    End Function

    ' A number from the table; silence gives "-∞".
    Private Shared Function Number(Text As String) As Double
        Dim Value As Double
        If Text.Trim().StartsWith("-∞") Then Return Double.NegativeInfinity
        Return If(Double.TryParse(Text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, Value), Value, Double.NaN)
    End Function

End Class
