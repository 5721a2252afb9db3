Imports Music_Minder

''' <summary>Music Minder's normalize and remove-tags runs, through NormalizeJob as the window starts it, with the rsgain stand-in.</summary>
Public Class MusicMinderTests

    ''' <summary>An album: a.flac, a tone at -6 dB, and "Disc 1/b.flac", a tone at -20 dB.</summary>
    Private Shared Function MakeAlbum() As String
        Dim Root = ScratchFolder()
        Dim Folder = Path.Combine(Root, "Artist", "Album")
        Directory.CreateDirectory(Path.Combine(Folder, "Disc 1"))
        ' The two levels differ by 14 dB, which the gain check below expects back as the
        ' difference between the two track gains.
        MakeWithFfmpeg($"-f lavfi -i sine=frequency=440:duration=2 -af volume=-6dB ""{Path.Combine(Folder, "a.flac")}""")
        MakeWithFfmpeg($"-f lavfi -i sine=frequency=660:duration=2 -af volume=-20dB ""{Path.Combine(Folder, "Disc 1", "b.flac")}""")
        Return Root
    End Function

    ''' <summary>
    ''' Audio defaults to Nothing, so runs go without ffmpeg unless a test passes one. The whole
    ''' update list is returned, so tests can inspect progress and start events as well as results.
    ''' </summary>
    Private Shared Function Run(Root As String, Options As ScanOptions, Optional Audio As Ffmpeg = Nothing) As List(Of JobUpdate)
        Dim Tool = RsGain.At(RsGainStandIn())
        Assert.NotNull(Tool)
        Dim Updates As New Recorder(Of JobUpdate)
        Call New NormalizeJob(Tool, Options, Audio).Run({Root}, Updates, Threading.CancellationToken.None)
        Return Updates.Updates
    End Function

    Private Shared Function Results(Updates As List(Of JobUpdate)) As List(Of AlbumResult)
        Return Updates.Where(Function(U) U.Kind = JobUpdate.Kinds.AlbumFinished).Select(Function(U) U.Result).ToList()
    End Function

    Private Shared Function Tag(FilePath As String) As TagLib.Tag
        Using Media = TagLib.File.Create(FilePath)
            Return Media.Tag
        End Using
    End Function

    <Fact>
    Public Sub NormalizesSkipsTaggedAndRemovesTags()
        Dim Root = MakeAlbum()
        Dim Album = Path.Combine(Root, "Artist", "Album")
        ' The same Options object is changed in place across the four runs below, so each later
        ' run inherits the earlier settings.
        Dim Options As New ScanOptions With {.Compilations = CompilationHandling.NoneAreCompilations}
        Dim Updates = Run(Root, Options)
        Dim Result = Results(Updates).Single()
        Assert.Equal(AlbumOutcome.Scanned, Result.Outcome)
        Assert.Equal(2, Result.TracksScanned)
        ' The quieter track needs about 14 dB more.
        Assert.InRange(Result.TrackGains(1) - Result.TrackGains(0), 12.0, 16.0)
        Assert.NotNull(Result.Gain)
        Assert.InRange(Result.Loudness.Value, -40.0, -20.0)
        ' At least one progress update must report bytes done reaching the album's total size, so
        ' progress has to count every track.
        Assert.True(Updates.Any(Function(U) U.Kind = JobUpdate.Kinds.AlbumProgress AndAlso U.BytesDone >= Result.Album.TotalBytes))
        Dim First = Tag(Path.Combine(Album, "a.flac"))
        ' The gains written into the file must match the reported ones to one decimal place.
        Assert.Equal(Result.TrackGains(0), First.ReplayGainTrackGain, 1)
        Assert.Equal(Result.Gain.Value, First.ReplayGainAlbumGain, 1)

        ' A second run with unchanged options finds the gains already written and reports
        ' AlreadyTagged.
        Dim Again = Results(Run(Root, Options)).Single()
        Assert.Equal(AlbumOutcome.AlreadyTagged, Again.Outcome)
        Options.FoldMono = True
        ' With FoldMono on and ffmpeg given, the already-tagged album is started exactly once and
        ' both tracks get a fix entry, so a fix option makes a tagged album be opened again.
        Dim Looked = Run(Root, Options, Ffmpeg.At("/usr/bin/ffmpeg"))
        Assert.Single(Looked, Function(U) U.Kind = JobUpdate.Kinds.AlbumStarted)
        Assert.Equal(2, Results(Looked).Single().Fixes.Count)
        Options.FoldMono = False

        ' RemoveTags with PreserveDates on: the track gain afterwards reads NaN, and the write
        ' time set just before it survives.
        Options.Action = TagAction.RemoveTags
        Options.PreserveDates = True
        Dim Stamp = New Date(2020, 5, 6, 7, 8, 9)
        File.SetLastWriteTime(Path.Combine(Album, "Disc 1", "b.flac"), Stamp)
        Assert.Equal(AlbumOutcome.TagsRemoved, Results(Run(Root, Options)).Single().Outcome)
        Assert.True(Double.IsNaN(Tag(Path.Combine(Album, "Disc 1", "b.flac")).ReplayGainTrackGain))
        Assert.Equal(Stamp, File.GetLastWriteTime(Path.Combine(Album, "Disc 1", "b.flac")))
    End Sub

    <Fact>
    Public Sub CompilationHandlingPicksTrackGainsOnly()
        Dim Root = ScratchFolder()
        Dim Album = Path.Combine(Root, "Various Artists", "Summer")
        Directory.CreateDirectory(Album)
        MakeWithFfmpeg($"-f lavfi -i sine=duration=1 ""{Path.Combine(Album, "a.flac")}""")
        ' SkipTagged is False, so each of the three runs rescans the same file. Under Detect the
        ' album counts as a compilation, the only hint being its "Various Artists" parent folder.
        For Each Choice In {CompilationHandling.Detect, CompilationHandling.AllAreCompilations, CompilationHandling.NoneAreCompilations}
            Dim Result = Results(Run(Root, New ScanOptions With {.Compilations = Choice, .SkipTagged = False})).Single()
            Dim Compilation As Boolean = Choice <> CompilationHandling.NoneAreCompilations
            Assert.Equal(Compilation, Result.Album.IsCompilation)
            ' A compilation gets track gains only: no album Gain, and an album-gain tag that reads
            ' NaN.
            Assert.Equal(Compilation, Result.Gain Is Nothing)
            Assert.Single(Result.TrackGains)
            Assert.Equal(Compilation, Double.IsNaN(Tag(Path.Combine(Album, "a.flac")).ReplayGainAlbumGain))
        Next
    End Sub

    <Fact>
    Public Sub ATrackThatIsNotAudioFailsTheScan()
        Dim Root = MakeAlbum()
        ' A text file with an .mp3 name fails the whole album, with a nonzero exit code and at
        ' least one warning.
        File.WriteAllText(Path.Combine(Root, "Artist", "Album", "c.mp3"), "not audio at all")
        Dim Result = Results(Run(Root, New ScanOptions)).Single()
        Assert.Equal(AlbumOutcome.Failed, Result.Outcome)
        Assert.NotEqual(0, Result.ExitCode)
        Assert.NotEmpty(Result.Warnings)
    End Sub

    <Fact>
    Public Sub AlbumFinderMergesDiscsOnlyWhenAsked()
        Dim Root = MakeAlbum()
        ' A file named like the job's own temp file must not be picked up as a track.
        File.WriteAllText(Path.Combine(Root, "Artist", "Album", "a.musicminder-tmp.flac"), "")
        ' True merges "Disc 1" into its parent, giving one album whose tracks are paths relative
        ' to it; False keeps two albums. The root, Artist, Album and Disc 1 folders make
        ' FoldersSeen at least 4.
        Dim Merged = AlbumFinder.Find({Root}, True, Nothing, Threading.CancellationToken.None)
        Dim Album = Merged.Albums.Single()
        Assert.Equal({"a.flac", Path.Combine("Disc 1", "b.flac")}, Album.Tracks)
        Assert.True(Merged.FoldersSeen >= 4)
        Dim Apart = AlbumFinder.Find({Root}, False, Nothing, Threading.CancellationToken.None)
        Assert.Equal(2, Apart.Albums.Count)
    End Sub

End Class
