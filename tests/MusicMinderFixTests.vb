Imports Music_Minder

''' <summary>Music Minder's audio fixes, quality grading, credits, preview, compilations and drop preview, through the code a run calls.</summary>
Public Class MusicMinderFixTests

    ''' <summary>
    ''' Every test here shares Tool and Audio, and Audio points at a fixed ffmpeg path, so the trim
    ''' and fold tests need ffmpeg installed there.
    ''' </summary>
    Private Shared ReadOnly Tool As RsGain = RsGain.At(RsGainStandIn())
    Private Shared ReadOnly Audio As Ffmpeg = Ffmpeg.At("/usr/bin/ffmpeg")

    ''' <summary>
    ''' Runs one NormalizeJob over a single root the way a run does. It records every update and
    ''' keeps only the results of the AlbumFinished updates, one per album found, in the order they
    ''' were recorded.
    ''' </summary>
    Private Shared Function Run(Root As String, Options As ScanOptions) As List(Of AlbumResult)
        Dim Updates As New Recorder(Of JobUpdate)
        Call New NormalizeJob(Tool, Options, Audio).Run({Root}, Updates, Threading.CancellationToken.None)
        Return Updates.Updates.Where(Function(U) U.Kind = JobUpdate.Kinds.AlbumFinished).Select(Function(U) U.Result).ToList()
    End Function

    ''' <summary>
    ''' Reads the length that TagLib gets from the file's header, so a trim is judged by what the
    ''' rewritten file now reports rather than by decoding the audio.
    ''' </summary>
    Private Shared Function Duration(FilePath As String) As Double
        Using Media = TagLib.File.Create(FilePath)
            Return Media.Properties.Duration.TotalSeconds
        End Using
    End Function

    ''' <summary>
    ''' Reads the channel count from the file's header, which is how the fold test tells which files
    ''' were rewritten.
    ''' </summary>
    Private Shared Function Channels(FilePath As String) As Integer
        Using Media = TagLib.File.Create(FilePath)
            Return Media.Properties.AudioChannels
        End Using
    End Function

    ''' <summary>
    ''' Each file is one second of silence, two seconds of tone and two more of silence. Leading
    ''' silence goes, and the trailing silence is cut back to the 0.5 s TailPad, so a trimmed file
    ''' should last about 2 + 0.5 = 2.5 s. The FLAC range allows 2.3 to 2.7 and the MP3 range, after
    ''' re-encoding, 2.2 to 2.8, while the classical copy stays near 5 s.
    ''' </summary>
    <Fact>
    Public Sub StripsSilenceUnlessClassical()
        Dim Root = ScratchFolder()
        ' Both albums get identical files, so the folder name is the only thing that separates the
        ' album to trim from the one to leave alone.
        For Each Folder In {"Pop", "Classical"}
            Directory.CreateDirectory(Path.Combine(Root, Folder))
            For Each Name In {"a.flac", "b.mp3"}
                ' One second of silence, two of tone, two of silence.
                MakeWithFfmpeg("-f lavfi -i anullsrc=r=44100:cl=stereo:d=1 -f lavfi -i sine=frequency=440:duration=2 -f lavfi -i anullsrc=r=44100:cl=stereo:d=2 " &
                               $"-filter_complex ""[1:a]aformat=channel_layouts=stereo[t];[0:a][t][2:a]concat=n=3:v=0:a=1"" ""{Path.Combine(Root, Folder, Name)}""")
            Next
        Next
        ' Only Pop/a.flac gets a known write time, so PreserveDates is checked on a file that
        ' really is rewritten.
        Dim Stamp = New Date(2020, 5, 6, 7, 8, 9)
        File.SetLastWriteTime(Path.Combine(Root, "Pop", "a.flac"), Stamp)
        ' LeaveTags keeps gain tagging out of the run, so the Fixed and AlreadyTagged outcomes
        ' below come from the silence option alone.
        Dim Results = Run(Root, New ScanOptions With {.Action = TagAction.LeaveTags, .StripSilence = True, .TailPad = 0.5, .PreserveDates = True})
        Dim Pop = Results.Single(Function(R) R.Album.Folder.EndsWith("Pop"))
        Assert.Equal(AlbumOutcome.Fixed, Pop.Outcome)
        ' Both Pop tracks count toward "2 trimmed"; the FLAC rewrite is flagged lossless and the
        ' MP3 re-encode is not.
        Assert.Equal("2 trimmed", Pop.FixSummary)
        Assert.True(Pop.Fixes.Single(Function(F) F.Track = "a.flac").Lossless)
        Assert.False(Pop.Fixes.Single(Function(F) F.Track = "b.mp3").Lossless)
        Assert.InRange(Duration(Path.Combine(Root, "Pop", "a.flac")), 2.3, 2.7)
        Assert.Equal(Stamp, File.GetLastWriteTime(Path.Combine(Root, "Pop", "a.flac")))
        Assert.InRange(Duration(Path.Combine(Root, "Pop", "b.mp3")), 2.2, 2.8)

        Dim Classical = Results.Single(Function(R) R.Album.Folder.EndsWith("Classical"))
        ' Nothing in the classical album is rewritten, so it keeps the AlreadyTagged outcome and
        ' its first fix entry carries only the explanatory note.
        Assert.Equal(AlbumOutcome.AlreadyTagged, Classical.Outcome)
        Assert.Equal("silence left alone: classical", Classical.Fixes(0).Note)
        Assert.InRange(Duration(Path.Combine(Root, "Classical", "a.flac")), 4.8, 5.2)

        ' A run stopped while a track is rewritten leaves no temp file beside it.
        Dim Slow = Path.Combine(Root, "Slow")
        ' The slow file holds 121 seconds of audio, so the rewrite lasts long enough for the
        ' watcher to see the job's temp file and cancel while it is still being written.
        Directory.CreateDirectory(Slow)
        MakeWithFfmpeg("-f lavfi -i anullsrc=r=44100:cl=stereo:d=1 -f lavfi -i sine=frequency=440:duration=120 " &
                       $"-filter_complex ""[1:a]aformat=channel_layouts=stereo[t];[0:a][t]concat=n=2:v=0:a=1"" ""{Path.Combine(Slow, "a.flac")}""")
        Dim Stop_ As New Threading.CancellationTokenSource()
        ' The watcher polls every 5 ms for a file with "musicminder-tmp" in its name, then cancels
        ' the token the job is running under.
        Dim Watch = Task.Run(Sub()
                                 Do Until Directory.GetFiles(Slow, "*musicminder-tmp*").Any() OrElse Stop_.IsCancellationRequested
                                     Threading.Thread.Sleep(5)
                                 Loop
                                 Stop_.Cancel()
                             End Sub)
        ' Run returns only once the job has dealt with the cancellation, so any temp file it
        ' leaves would still be there when the folder is checked.
        Call New NormalizeJob(Tool, New ScanOptions With {.Action = TagAction.LeaveTags, .StripSilence = True}, Audio).Run({Slow}, New Recorder(Of JobUpdate), Stop_.Token)
        ' Waiting for the watcher ensures it has stopped polling before the leftover check.
        Watch.Wait()
        Assert.Empty(Directory.GetFiles(Slow, "*musicminder-tmp*"))
    End Sub

    <Fact>
    Public Sub FoldsOnlyStereoThatIsReallyMono()
        Dim Root = ScratchFolder()
        ' Here the one tone is copied to both channels, so left equals right and this is the file
        ' expected to fold.
        MakeWithFfmpeg($"-f lavfi -i sine=frequency=440:duration=2 -ac 2 ""{Path.Combine(Root, "same.flac")}""")
        ' amerge puts a 440 Hz tone and a 1500 Hz tone on separate channels, so the two sides
        ' differ and the file must stay stereo.
        MakeWithFfmpeg($"-f lavfi -i sine=frequency=440:duration=2 -f lavfi -i sine=frequency=1500:duration=2 -filter_complex amerge=inputs=2 ""{Path.Combine(Root, "wide.flac")}""")
        ' Six channels fed from one source at different levels; the fold applies to stereo only,
        ' so all 6 channels must survive.
        MakeWithFfmpeg($"-f lavfi -i sine=frequency=440:duration=2 -af ""pan=5.1(side)|FL=c0|FR=c0|FC=c0|LFE=c0|SL=0.3*c0|SR=0.6*c0"" ""{Path.Combine(Root, "surround.flac")}""")
        Dim Result = Run(Root, New ScanOptions With {.Action = TagAction.LeaveTags, .FoldMono = True}).Single()
        ' Exactly one of the three files is folded, and the channel counts read from disk below
        ' confirm which one.
        Assert.Equal("1 folded to mono", Result.FixSummary)
        Assert.Equal(1, Channels(Path.Combine(Root, "same.flac")))
        Assert.Equal(2, Channels(Path.Combine(Root, "wide.flac")))
        Assert.Equal(6, Channels(Path.Combine(Root, "surround.flac")))
    End Sub

    ''' <summary>
    ''' One 320 kb/s MP3 and one 64 kb/s MP3 in the same album should be counted once under the SQ
    ''' key and once under the LQ key of the album's desktop.ini. The LQ count should then roll up
    ''' to each parent folder, but not past the scanned root.
    ''' </summary>
    <Fact>
    Public Sub GradesQualityIntoFolderIconsAndRollsUp()
        Dim Root = ScratchFolder()
        Dim Album = Path.Combine(Root, "Artist", "Album")
        Directory.CreateDirectory(Album)
        MakeWithFfmpeg($"-f lavfi -i sine=frequency=440:duration=2 -b:a 320k ""{Path.Combine(Album, "a.mp3")}""")
        MakeWithFfmpeg($"-f lavfi -i sine=frequency=440:duration=2 -b:a 64k ""{Path.Combine(Album, "b.mp3")}""")
        Dim Updates As New Recorder(Of JobUpdate)
        ' Grading runs with no Ffmpeg given, and the root gets a trailing separator, so the rollup
        ' must still stop at the root when the path ends in one.
        Call New NormalizeJob(Tool, New ScanOptions With {.Action = TagAction.LeaveTags, .GradeQuality = True}, Nothing).
            Run({Root & Path.DirectorySeparatorChar}, Updates, Threading.CancellationToken.None)

        Using Ini As New Settings(Path.Combine(Album, "desktop.ini"))
            Assert.Equal("1", Ini.GetValue("ZenratroAudio", "SQ"))
            Assert.Equal("1", Ini.GetValue("ZenratroAudio", "LQ"))
            ' InfoTip must be non-empty.
            Assert.NotEqual("", Ini.GetValue(".ShellClassInfo", "InfoTip"))
        End Using
        Using Icon As New BinaryReader(File.OpenRead(Path.Combine(Album, "Folder.ico")))
            ' The first three 16-bit fields of the ICO header should be reserved zero, type one
            ' for an icon, and an image count of 6.
            Assert.Equal({0US, 1US, 6US}, {Icon.ReadUInt16(), Icon.ReadUInt16(), Icon.ReadUInt16()})
        End Using
        ' Loading at 32 by 32 shows that System.Drawing can read the written icon and pick a size
        ' from it.
        Using Loaded As New Icon(Path.Combine(Album, "Folder.ico"), 32, 32)
            Assert.Equal(32, Loaded.Width)
        End Using
        ' Both ancestors, up to and including the scanned root, carry the album's LQ count.
        For Each Parent In {Path.Combine(Root, "Artist"), Root}
            Using Ini As New Settings(Path.Combine(Parent, "desktop.ini"))
                Assert.Equal("1", Ini.GetValue("ZenratroAudio", "LQ"))
            End Using
        Next
        ' The folder above the root is outside the run and must get no desktop.ini.
        Assert.False(File.Exists(Path.Combine(Path.GetDirectoryName(Root), "desktop.ini")))
    End Sub

    <Fact>
    Public Sub FormatsArtistCredits()
        ' The "featuring" credit joins the artist list with "; ", while AC/DC is left whole and
        ' AlbumArtistChanged stays False, so a slash is not taken as a separator.
        Dim Out = ArtistCredits.Normalize({"Simon & Garfunkel featuring X"}, {"AC/DC"}, "Song")
        Assert.Equal(("Simon & Garfunkel; X", True, "AC/DC", False), (Out.Artist, Out.ArtistChanged, Out.AlbumArtist, Out.AlbumArtistChanged))
        ' With Nothing for album artist, the credit "(feat. Guest)" moves from the title into the
        ' artist and the title becomes plain "Song".
        Out = ArtistCredits.Normalize({"Main"}, Nothing, "Song (feat. Guest)")
        Assert.Equal(("Main; Guest", "Song", True), (Out.Artist, Out.Title, Out.TitleChanged))
        ' Two artist values are joined with "; ", "One;Two" in the album artist gets its space,
        ' and the bracketed "[ft. Three]" credit is appended to the artist.
        Out = ArtistCredits.Normalize({"One", "Two"}, {"One;Two"}, "Song [ft. Three]")
        Assert.Equal(("One; Two; Three", "One; Two", "Song"), (Out.Artist, Out.AlbumArtist, Out.Title))
        ' A credit already in joined form, with a plain title, reports no change.
        Assert.False(ArtistCredits.Normalize({"Main; Guest"}, {"Main"}, "Song").Changed)

        Dim Root = ScratchFolder()
        Dim Track = Path.Combine(Root, "a.mp3")
        MakeWithFfmpeg($"-f lavfi -i sine=frequency=440:duration=1 -metadata artist=""Main ft. Guest"" -metadata title=Song ""{Track}""")
        Dim Stamp = New Date(2020, 5, 6, 7, 8, 9)
        File.SetLastWriteTime(Track, Stamp)
        ' On a real MP3 tagged "Main ft. Guest", the fix rewrites the performer list, and the last
        ' assertion checks that the tag rewrite kept the file's write time.
        Dim Fix = CreditFixer.Fix(Root, "a.mp3", True, Threading.CancellationToken.None)
        Assert.True(Fix.Changed)
        Using Media = TagLib.File.Create(Track)
            Assert.Equal({"Main; Guest"}, Media.Tag.Performers)
        End Using
        Assert.Equal(Stamp, File.GetLastWriteTime(Track))
    End Sub

    <Fact>
    Public Sub PreviewListsAlbumsAndWritesNothing()
        Dim Root = ScratchFolder()
        Directory.CreateDirectory(Path.Combine(Root, "One"))
        Directory.CreateDirectory(Path.Combine(Root, "Two"))
        MakeWithFfmpeg($"-f lavfi -i sine=duration=1 ""{Path.Combine(Root, "One", "a.flac")}""")
        MakeWithFfmpeg($"-f lavfi -i sine=duration=1 ""{Path.Combine(Root, "Two", "b.flac")}""")
        Dim Before = File.ReadAllBytes(Path.Combine(Root, "One", "a.flac"))
        ' Preview is run with grading and silence stripping switched on, yet it must change
        ' nothing: both albums are reported, a.flac stays byte-for-byte the same, and no
        ' desktop.ini appears anywhere.
        Dim Results = Run(Root, New ScanOptions With {.PreviewOnly = True, .GradeQuality = True, .StripSilence = True})
        Assert.Equal(2, Results.Count)
        Assert.Equal(Before, File.ReadAllBytes(Path.Combine(Root, "One", "a.flac")))
        Assert.Empty(Directory.GetFiles(Root, "desktop.ini", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub DropPreviewListsContentsAndFindsTheFirstCover()
        Dim Root = ScratchFolder()
        Directory.CreateDirectory(Path.Combine(Root, "Disc 1"))
        File.WriteAllText(Path.Combine(Root, "notes.txt"), "")
        Using Cover As New Bitmap(20, 10)
            Cover.Save(Path.Combine(Root, "Disc 1", "cover.png"), Imaging.ImageFormat.Png)
        End Using
        ' Folder entries are listed with a trailing backslash, and the empty notes file is listed
        ' too.
        Assert.Equal({"Disc 1\", "notes.txt"}, DropPreview.Contents(Root))
        ' The only cover sits one level down in "Disc 1", so FirstCover must search subfolders; a
        ' width of 20 rather than 10 shows the image came back in its saved orientation.
        Using Found = DropPreview.FirstCover({Root})
            Assert.Equal(20, Found.Width)
        End Using
        Dim Icon = DropPreview.FolderIcon(32)
        ' FolderIcon may return Nothing, so it is disposed only when present.
        Icon?.Dispose()
    End Sub

End Class
