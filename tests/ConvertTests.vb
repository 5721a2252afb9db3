''' <summary>
''' TelnoTix's picture and video conversion, and their dialogs. VideoConvert finds the stand-in ffmpeg.exe
''' and ffprobe.exe (stubs/ffmpeg) copied into LocalAppData\Zenratro\ffmpeg, which run Debian's ffmpeg.
''' </summary>
Public Class ConvertTests

    Private Shared ReadOnly Clips As String = MakeClips()

    ''' <summary>Installs the stand-ins where VideoConvert looks, and makes a 3-second MP4 (H.264, AAC, one English text subtitle) and a longer one.</summary>
    Private Shared Function MakeClips() As String
        Dim Install = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Zenratro", "ffmpeg")
        Directory.CreateDirectory(Install)
        Dim Built = Path.Combine(StubsFolder(), "ffmpeg", "bin", "Debug", "net48", "ffmpeg.exe")
        File.Copy(Built, Path.Combine(Install, "ffmpeg.exe"), True)
        File.Copy(Built, Path.Combine(Install, "ffprobe.exe"), True)

        Dim Folder = ScratchFolder()
        ' One cue runs from 0.5 s to 2 s, and its text is later checked in the extracted subtitle.
        File.WriteAllText(Path.Combine(Folder, "cues.srt"), "1" & vbLf & "00:00:00,500 --> 00:00:02,000" & vbLf & "Hello from the cue" & vbLf)
        ' All three inputs (test video, sine tone and the SRT) are mapped, so clip.mp4 has one
        ' stream of each kind, with the subtitle tagged eng.
        MakeWithFfmpeg($"-f lavfi -i testsrc=duration=3:size=160x120:rate=10 -f lavfi -i sine=duration=3 -i ""{Folder}/cues.srt"" " &
                       $"-map 0 -map 1 -map 2 -c:v libx264 -c:a aac -c:s mov_text -metadata:s:s:0 language=eng ""{Folder}/clip.mp4""")
        ' Two minutes at 640×480 gives a conversion long enough to be cancelled partway.
        MakeWithFfmpeg($"-f lavfi -i testsrc=duration=120:size=640x480:rate=25 -c:v libx264 -preset ultrafast ""{Folder}/long.mp4""")
        Return Folder
    End Function

    <Fact>
    Public Sub DescribesConvertsAndExtracts()
        Dim Clip = Path.Combine(Clips, "clip.mp4")
        Dim Told = VideoConvert.Describe(Clip)
        Assert.InRange(Told.Seconds, 2.9, 3.2)
        Assert.Equal("h264", Told.Video.Single().Codec)
        Assert.Equal("aac", Told.Audio.Single().Codec)
        Dim Cues = Told.Subtitles.Single()
        Assert.Equal("eng", Cues.Language)

        Dim Copied = Path.Combine(Clips, "copy.mkv")
        Dim Steps As New List(Of Integer)
        Dim Options As New VideoConvert.Options With {.Target = Copied}
        ' Options with only a Target copy the streams. Progress must reach 100, and the MKV keeps
        ' two streams, so the clip's text subtitle isn't carried over. LastComplaint serves as the
        ' failure message.
        Assert.True(VideoConvert.Convert(Clip, Options, AddressOf Steps.Add), VideoConvert.LastComplaint)
        Assert.Equal(100, Steps.Max())
        Assert.Equal(2, VideoConvert.Describe(Copied).Streams.Count)

        Dim Encoded = Path.Combine(Clips, "small.mp4")
        Dim Small As New VideoConvert.Options With {.Target = Encoded, .Video = VideoConvert.Treatment.Encode, .Quality = 40, .DropSubtitles = True, .Audio = VideoConvert.Treatment.Drop}
        ' Arguments gives the command line Convert would run, and Quality 40 appears in it as -crf
        ' 40.
        Assert.Contains("-crf 40", VideoConvert.Arguments(Clip, Small, Told, VideoConvert.ContainerOf(Encoded), Encoded))
        Assert.True(VideoConvert.Convert(Clip, Small))
        Assert.Empty(VideoConvert.Describe(Encoded).Subtitles)
        Assert.Empty(VideoConvert.Describe(Encoded).Audio)
        Dim Sound = Path.Combine(Clips, "sound.mkv")
        ' Dropping the video leaves only the audio stream.
        Assert.True(VideoConvert.Convert(Clip, New VideoConvert.Options With {.Target = Sound, .Video = VideoConvert.Treatment.Drop}))
        Assert.Empty(VideoConvert.Describe(Sound).Video)
        Assert.Single(VideoConvert.Describe(Sound).Audio)

        ' The subtitle file name is the clip's base name, then the language, then .srt.
        Dim Srt = VideoConvert.SubtitleFileFor(Clip, Cues)
        Assert.Equal(Path.Combine(Clips, "clip.eng.srt"), Srt)
        Assert.True(VideoConvert.ExtractSubtitle(Clip, Cues, Srt))
        Assert.Contains("Hello from the cue", File.ReadAllText(Srt))
        Dim Twice = Path.Combine(Clips, "twice.mkv")
        ' twice.mkv has two English subtitle streams. Their file names must differ so that neither
        ' extraction overwrites the other.
        MakeWithFfmpeg($"-i ""{Clip}"" -i ""{Clips}/cues.srt"" -map 0 -map 1 -c copy -c:s srt -metadata:s:s:1 language=eng ""{Twice}""")
        Dim Both = VideoConvert.Describe(Twice).Subtitles.ToList()
        Assert.NotEqual(VideoConvert.SubtitleFileFor(Twice, Both(0)), VideoConvert.SubtitleFileFor(Twice, Both(1)))
    End Sub

    <Fact>
    Public Sub CancellingKillsFfmpegAndLeavesNoFile()
        Dim Target = Path.Combine(Clips, "cancelled.mkv")
        Dim Stop_ As New Threading.CancellationTokenSource()
        Dim Options As New VideoConvert.Options With {.Target = Target, .Video = VideoConvert.Treatment.Encode, .Quality = 18}
        ' The progress callback cancels at its first report, and Convert must then return False.
        Assert.False(VideoConvert.Convert(Path.Combine(Clips, "long.mp4"), Options, Sub(Percent) Stop_.Cancel(), Stop_.Token))
        ' The pause gives the killed process and the clean-up time to finish before the checks
        ' run.
        Threading.Thread.Sleep(500)
        Assert.False(File.Exists(Target))
        Assert.Empty(Directory.GetFiles(Clips, "cancelled*"))
        ' Only ffmpeg processes started in the last minute are checked, so older unrelated ones
        ' don't fail the test.
        Assert.DoesNotContain(Process.GetProcessesByName("ffmpeg"), Function(P) P.StartTime > Date.Now.AddMinutes(-1) AndAlso Not P.HasExited)
    End Sub

    ''' <summary>Acts once, as the user does, on the first open form of the type.</summary>
    Private Shared Function WhenOpen(Of T As Form)(Act As Action(Of T)) As Timer
        ' Ask shows a modal dialog and doesn't return until it closes. A Windows Forms timer,
        ' whose ticks still run in the modal loop, therefore polls every 200 ms for the open form
        ' and acts on it once.
        Dim Watcher As New Timer With {.Interval = 200}
        AddHandler Watcher.Tick, Sub()
                                     Dim Open = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                                     If Open Is Nothing Then Return
                                     ' The timer stops before Act, so a slow action can't be
                                     ' started a second time by the next tick.
                                     Watcher.Stop()
                                     Act(Open)
                                 End Sub
        Watcher.Start()
        Return Watcher
    End Function

    <Fact>
    Public Sub ConvertDialogGivesTheChosenKindAndQuality()
        Dim Folder = ScratchFolder()
        Dim Picture = Path.Combine(Folder, "photo.png")
        Using Made As New Bitmap(40, 30)
            Made.Save(Picture, Imaging.ImageFormat.Png)
        End Using
        Dim Choice As ConvertDialog.Choice
        ' Disposing the returned timer ends the polling if the dialog never appeared.
        Using WhenOpen(Of ConvertDialog)(Sub(Dialog)
                                              Dim All = Everything(Dialog).ToList()
                                              ' Picking the JPEG kind and quality 70, then
                                              ' Convert, must change the target from photo.png to
                                              ' photo.jpg.
                                              All.OfType(Of ComboBox)().Single().SelectedItem = PictureConvert.KindOf("any.jpg")
                                              All.OfType(Of NumericUpDown)().Single().Value = 70
                                              All.OfType(Of Button)().Single(Function(B) B.Text = "Convert").PerformClick()
                                          End Sub)
            Choice = ConvertDialog.Ask(Nothing, Picture)
        End Using
        Assert.Equal(Path.Combine(Folder, "photo.jpg"), Choice.Target)
        Assert.Equal(70, Choice.Quality)
        Assert.Equal("JPEG", PictureConvert.KindOf(Choice.Target).Caption)

        Using WhenOpen(Of ConvertDialog)(Sub(Dialog)
                                              Dim All = Everything(Dialog).ToList()
                                              ' The target box is found by its .png ending. After
                                              ' the user types mine.png, choosing GIF keeps the
                                              ' typed name and swaps only the extension, giving
                                              ' mine.gif.
                                              Dim Where = All.OfType(Of TextBox)().First(Function(T) T.Text.EndsWith(".png"))
                                              Where.Focus()
                                              Where.Text = Path.Combine(Folder, "mine.png")
                                              All.OfType(Of ComboBox)().Single().SelectedItem = PictureConvert.KindOf("any.gif")
                                              All.OfType(Of Button)().Single(Function(B) B.Text = "Convert").PerformClick()
                                          End Sub)
            Choice = ConvertDialog.Ask(Nothing, Picture)
        End Using
        Assert.Equal(Path.Combine(Folder, "mine.gif"), Choice.Target)
    End Sub

    <Fact>
    Public Sub VideoConvertDialogWritesTheChosenWrapper()
        Dim Folder = ScratchFolder()
        Dim Film = Path.Combine(Folder, "film.mp4")
        MakeWithFfmpeg($"-f lavfi -i testsrc=duration=2:size=160x120:rate=10 -f lavfi -i sine=duration=2 -c:v libx264 -c:a aac ""{Film}""")
        Using WhenOpen(Of VideoConvertDialog)(Sub(Dialog)
                                                   Dim All = Everything(Dialog).ToList()
                                                   ' Only the combo box holding containers is used,
                                                   ' since the dialog may have others.
                                                   All.OfType(Of ComboBox)().First(Function(C) C.Items.OfType(Of VideoConvert.Container)().Any()).SelectedItem = VideoConvert.ContainerOf("any.mkv")
                                                   All.OfType(Of Button)().Single(Function(B) B.Text = "Convert").PerformClick()
                                               End Sub)
            Assert.True(VideoConvertDialog.Ask(Nothing, Film))
        End Using
        ' Choosing MKV writes film.mkv beside the film, keeping the H.264 video and the audio
        ' stream.
        Dim Made = VideoConvert.Describe(Path.Combine(Folder, "film.mkv"))
        Assert.Equal("h264", Made.Video.Single().Codec)
        Assert.Single(Made.Audio)
    End Sub

End Class
