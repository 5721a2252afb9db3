''' <summary>
''' Zenratro v8.2 - pure media operations on files, no video playback. Ripping extracts a
''' subtitle stream to its own .srt. Conversion is ffmpeg doing the codec work a player never
''' could: re-containering, stream edits, format change, codec transcode. Everything here is
''' remuxing or encoding; nothing plays.
''' This file is the engine: ffmpeg's console progress is pushed to the host as a percentage,
''' cancelling kills ffmpeg, and the arguments are built apart from running them so they can be
''' tested. ffmpeg is found on the PATH or the usual install spots - the files are never bundled.
''' Failures report as False/Nothing.
''' </summary>
Public NotInheritable Class VideoConvert
    Private Sub New()
    End Sub

    Private Shared Found As String = Nothing
    ''' <summary>Full path of ffmpeg, or "" when not installed - found once, cached.</summary>
    Public Shared ReadOnly Property Tool As String
        Get
            ' An empty result is cached as well, so a tool installed after the first lookup is not
            ' seen until the process restarts.
            If Found Is Nothing Then Found = Find("ffmpeg.exe")
            Return Found
        End Get
    End Property
    Private Shared Probe_ As String = Nothing
    ''' <summary>
    ''' Full path of ffprobe - ffmpeg's companion that describes a file as JSON.
    ''' </summary>
    Public Shared ReadOnly Property Prober As String
        Get
            If Probe_ Is Nothing Then Probe_ = Find("ffprobe.exe")
            Return Probe_
        End Get
    End Property

    ''' <summary>
    ''' Whether conversion is usable - both ffmpeg and ffprobe found.
    ''' </summary>
    Public Shared ReadOnly Property Ready As Boolean
        Get
            ' Convert itself needs only ffmpeg, but Describe needs ffprobe for lengths and
            ' subtitle lists.
            Return Tool <> "" AndAlso Prober <> ""
        End Get
    End Property

    ''' <summary>
    ''' What tool to name when not Ready, for the install message.
    ''' </summary>
    Public Shared ReadOnly Property Missing As String
        Get
            Return If(Ready, "", "ffmpeg")
        End Get
    End Property
    Private Shared Function Find(Name As String) As String
        Try
            ' PATH is split on the Windows separator, and empty entries are skipped. Any exception
            ' below ends the search with "".
            Dim Parts = (Environment.GetEnvironmentVariable("PATH") & "").Split(";"c)
            For Each Part In Parts
                If Part.Trim = "" Then Continue For
                Dim Obvious As String = IO.Path.Combine(Part.Trim, Name)
                If IO.File.Exists(Obvious) Then Return Obvious
            Next
            Dim Hiding(3) As String
            Hiding(0) = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "ffmpeg")
            Hiding(1) = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "ffmpeg", "bin")
            Hiding(2) = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Zenratro", "ffmpeg")
            Hiding(3) = "C:\ffmpeg\bin"
            For Each E In Hiding
                Dim PossiblyInThere As String = IO.Path.Combine(E, Name)
                If IO.File.Exists(PossiblyInThere) Then Return PossiblyInThere
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' What ffprobe says a file holds - one stream: what it is, what it is in, how it is called.
    ''' </summary>
    Public NotInheritable Class Stream_
        ''' <summary>
        ''' Index counts all streams of the file and goes into -map 0:N. Ordinal counts only within
        ''' one kind.
        ''' </summary>
        Public Index As Integer                                                                                            'which stream of the file, the number extraction and conversion address it by
        Public Kind As StreamKind                                                                                          'video, audio or subtitle, or something else
        Public Codec As String = ""                                                                                        'the codec's name as ffprobe knows it - h264, aac, subrip
        Public Language As String = ""                                                                                     'the language tag when the file carries one, "" when it does not
        Public Title As String = ""                                                                                        'the title tag, also "" when it does not
        Public Width, Height As Integer                                                                                    'a picture's pixel size - unknown for every other kind
        Public Channels As Integer                                                                                         'an audio stream's channel count - mono is 1, stereo is 2
        Public Ordinal As Integer                                                                                          'running number among the streams of the same kind

        ''' <summary>
        ''' A short description of the stream, for showing.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim Parts As New List(Of String)
            Parts.Add(Codec.ToUpperInvariant)
            ' Produces e.g. "H264, 1920x1080, eng" or "AAC, stereo, eng, "Commentary"". Zero sizes
            ' and channel counts are left out.
            If Kind = StreamKind.Video AndAlso Width > 0 Then Parts.Add(Width & "x" & Height)
            If Kind = StreamKind.Audio AndAlso Channels > 0 Then Parts.Add(If(Channels = 1, "mono", If(Channels = 2, "stereo", Channels & " channels")))
            If Language <> "" Then Parts.Add(Language)
            If Title <> "" Then Parts.Add("""" & Title & """")
            Return String.Join(", ", Parts)
        End Function
    End Class

    ''' <summary>
    ''' What ffprobe says about a file - its length and its streams.
    ''' </summary>
    Public NotInheritable Class Description
        Public ReadOnly Streams As New List(Of Stream_)                                                                    'every stream the file holds, in file order, whatever their kind
        Public Seconds As Double                                                                                           'the file's length in seconds - what the progress of a run compares against

        ''' <summary>
        ''' The video streams in file order.
        ''' </summary>
        Public ReadOnly Property Video As IEnumerable(Of Stream_)
            Get
                Return Streams.Where(Function(S) S.Kind = StreamKind.Video)
            End Get
        End Property
        ''' <summary>
        ''' The audio streams in file order.
        ''' </summary>
        Public ReadOnly Property Audio As IEnumerable(Of Stream_)
            Get
                Return Streams.Where(Function(S) S.Kind = StreamKind.Audio)
            End Get
        End Property
        ''' <summary>
        ''' The subtitle streams in file order - the ones extraction is for.
        ''' </summary>
        Public ReadOnly Property Subtitles As IEnumerable(Of Stream_)
            Get
                Return Streams.Where(Function(S) S.Kind = StreamKind.Subtitle)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The kind of stream, reduced to what a player needs.
    ''' </summary>
    Public Enum StreamKind
        Video
        Audio
        Subtitle
        Other
    End Enum

    ''' <summary>
    ''' Reads the streams out of a file. Nothing when ffprobe is not here; never throws.
    ''' </summary>
    Public Shared Function Describe(FullPath As String) As Description
        ' Any failure, including bad JSON, gives Nothing instead of a partial description.
        If Prober = "" OrElse Not IO.File.Exists(FullPath) Then Return Nothing
        Try
            Dim Out As String = Ran(Prober, "-v error -show_entries format=duration:stream=index,codec_type,codec_name,width,height,channels:stream_tags=language,title -of json """ & FullPath & """", 30000)
            If Out = "" Then Return Nothing
            Dim D As New Description
            Dim NextOrdinal As New Dictionary(Of StreamKind, Integer)
            Using Doc = System.Text.Json.JsonDocument.Parse(Out)
                Dim F, SArr As System.Text.Json.JsonElement
                If Doc.RootElement.TryGetProperty("format", F) Then
                    Dim LenElement As System.Text.Json.JsonElement
                    ' ffprobe gives the duration as text such as "123.456". It is read invariantly
                    ' so a comma-decimal culture does not misread it. When it is missing or
                    ' unreadable, Seconds stays 0.
                    If F.TryGetProperty("duration", LenElement) Then Double.TryParse(LenElement.GetString, System.Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, D.Seconds)
                End If
                If Doc.RootElement.TryGetProperty("streams", SArr) Then
                    For Each E In SArr.EnumerateArray
                        Dim S As New Stream_ With {.Index = Number(E, "index")}
                        Select Case Text(E, "codec_type")
                            Case "video" : S.Kind = StreamKind.Video
                            Case "audio" : S.Kind = StreamKind.Audio
                            Case "subtitle" : S.Kind = StreamKind.Subtitle
                            Case Else : S.Kind = StreamKind.Other
                        End Select
                        S.Codec = Text(E, "codec_name")
                        S.Width = Number(E, "width")
                        S.Height = Number(E, "height")
                        S.Channels = Number(E, "channels")
                        Dim Tags As System.Text.Json.JsonElement
                        If E.TryGetProperty("tags", Tags) Then
                            S.Language = Text(Tags, "language")
                            S.Title = Text(Tags, "title")
                        End If
                        ' TryGetValue leaves 0 for a kind not seen yet, so each kind counts from 0
                        ' in file order.
                        Dim Counted As Integer = 0
                        NextOrdinal.TryGetValue(S.Kind, Counted)
                        S.Ordinal = Counted
                        NextOrdinal(S.Kind) = Counted + 1
                        ' Video streams in mjpeg or png are left out of Streams. Their ordinal was
                        ' counted above, so later video streams keep the numbers counted over the
                        ' whole file.
                        If S.Kind = StreamKind.Video AndAlso (S.Codec = "mjpeg" OrElse S.Codec = "png") Then Continue For
                        D.Streams.Add(S)
                    Next
                End If
            End Using
            Return D
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Private Shared Function Text(From_ As System.Text.Json.JsonElement, Name As String) As String
        Dim E As System.Text.Json.JsonElement
        If Not From_.TryGetProperty(Name, E) Then Return ""
        ' Non-string values come back as their JSON text, so a number tag still reads as a string.
        Return If(E.ValueKind = System.Text.Json.JsonValueKind.String, E.GetString, E.ToString)
    End Function
    Private Shared Function Number(From_ As System.Text.Json.JsonElement, Name As String) As Integer
        Dim E As System.Text.Json.JsonElement
        If Not From_.TryGetProperty(Name, E) Then Return 0
        Dim Answer As Integer
        ' TryGetInt32 fails for fractions or values outside Integer. The text is then tried, so
        ' "1920" as a string still gives 1920. If both fail, Answer is 0.
        If E.ValueKind = System.Text.Json.JsonValueKind.Number AndAlso E.TryGetInt32(Answer) Then Return Answer
        Integer.TryParse(E.ToString, Answer)
        Return Answer
    End Function

    ''' <summary>
    ''' One container format a file can be converted into.
    ''' </summary>
    Public NotInheritable Class Container
        Public ReadOnly Extension As String                                                                                'the file extension including the dot - .mov, .webm
        Public ReadOnly Caption As String                                                                                  'what the picker shows
        Public ReadOnly SubtitleCodec As String                                                                            'the subtitle codec this container takes - "" when it takes none
        Public Sub New(NewExtension As String, NewCaption As String, NewSubtitleCodec As String)
            Extension = NewExtension
            Caption = NewCaption
            SubtitleCodec = NewSubtitleCodec
        End Sub
        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class
    ''' <summary>
    ''' How to treat one of the movie's streams - what it should look like in the new file.
    ''' </summary>
    Public Enum Treatment
        Copy                                                                                   'put through as it is - the quick and the lossless
        Encode                                                                                 'transcode to the codec and settings the options name
        Drop                                                                                   'leave out
    End Enum

    ''' <summary>
    ''' The formats conversion offers - short, because a player that plays everything needs
    ''' few containers.
    ''' </summary>
    Public Shared ReadOnly Containers As New List(Of Container) From
        {New Container(".mkv", "Matroska (.mkv)", "copy"),
         New Container(".mp4", "MP4 (.mp4)", "mov_text"),
         New Container(".mov", "QuickTime (.mov)", "mov_text"),
         New Container(".webm", "WebM (.webm)", "webvtt"),
         New Container(".avi", "AVI (.avi)", "")}                                                                           'AVI carries no subtitles - they are left out

    ''' <summary>
    ''' What a conversion should make - the picker fills this in, Convert reads it.
    ''' </summary>
    Public NotInheritable Class Options
        Public Target As String = ""                                                                                       'the file to be made; the conversion writes next to it and moves over it when done
        Public Video As Treatment = Treatment.Copy                                                                         'copied by default - no re-encoding without cause
        Public VideoCodec As String = "libx264"
        Public Quality As Integer = 23                                                                                     'crf - ffmpeg's default for libx264
        Public Audio As Treatment = Treatment.Copy
        Public AudioCodec As String = "aac"
        Public AudioKbps As Integer = 192
        Public ReadOnly KeptSubtitles As New List(Of Integer)                                                              'the file's subtitle streams to be kept, by stream index
        Public ReadOnly AddedSubtitles As New List(Of String)                                                              'subtitle files to be added as streams, by their paths
        ''' <summary>
        ''' An entry missing at the end counts as "".
        ''' </summary>
        Public ReadOnly AddedNames As New List(Of String)                                                                  'names for the added subtitles in the same order, "" for none
        Public ReadOnly Renamed As New Dictionary(Of Integer, String)                                                      'new names for the existing streams by stream index
        Public DropSubtitles As Boolean = False
    End Class

    ''' <summary>
    ''' The container a file name asks for, by its extension - Nothing when none is offered.
    ''' </summary>
    Public Shared Function ContainerOf(FullPath As String) As Container
        Dim Extension As String = IO.Path.GetExtension(If(FullPath, ""))
        Return Containers.FirstOrDefault(Function(C) C.Extension.Equals(Extension, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Makes the file Options talks about. Progress is put out as percent; cancellation kills
    ''' ffmpeg mid-task. True when a file came out.
    ''' </summary>
    Public Shared Function Convert(Source As String, Options As Options, Optional Progress As Action(Of Integer) = Nothing, Optional Cancel As Threading.CancellationToken = Nothing) As System.Boolean
        If Tool = "" OrElse Options Is Nothing OrElse String.IsNullOrEmpty(Options.Target) Then Return False
        Dim Told As Description = Describe(Source)
        Dim Wanted As Container = ContainerOf(Options.Target)
        If Wanted Is Nothing Then Return False
        ' "movie.mp4" is worked on as "movie.mp4.part.mp4". The trailing extension lets ffmpeg
        ' pick the muxer from the name, and an existing target is only replaced once the run
        ' succeeded.
        Dim WorkOn As String = Options.Target & ".part" & Wanted.Extension
        ' Describe may give Nothing. The run then goes ahead with length 0, so there is no
        ' progress and no kept subtitle is mapped.
        If Run(Arguments(Source, Options, Told, Wanted, WorkOn), If(Told Is Nothing, 0, Told.Seconds), Progress, Cancel) AndAlso IO.File.Exists(WorkOn) Then
            Try
                IO.File.Delete(Options.Target)
                IO.File.Move(WorkOn, Options.Target)
                Return True
            Catch ex As Exception
            End Try
        End If
        ' Reached on any failure, including a cancel or a failed move, so no half-written part
        ' file stays behind.
        Try : IO.File.Delete(WorkOn) : Catch ex As Exception : End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds ffmpeg's command line for a conversion - kept apart from running it so it can be tested.
    ''' </summary>
    Public Shared Function Arguments(Source As String, Options As Options, Told As Description, Wanted As Container, Target As String) As String
        Dim A As New List(Of String)
        ' -y lets ffmpeg overwrite the part file without a question, which -nostdin could not
        ' answer anyway.
        A.Add("-y -hide_banner -nostdin")
        A.Add("-i """ & Source & """")
        For Each SubtitleFile In Options.AddedSubtitles                                                                    'ffmpeg takes a subtitle file as an input just fine
            A.Add("-i """ & SubtitleFile & """")
        Next
        ' A dropped kind is not mapped, so it is left out of the new file.
        If Options.Video <> Treatment.Drop Then A.Add("-map 0:v")
        ' The ? lets a file without audio convert instead of failing on an empty map.
        If Options.Audio <> Treatment.Drop Then A.Add("-map 0:a?")
        If Not Options.DropSubtitles AndAlso Told IsNot Nothing Then
            For Each S In Told.Subtitles
                If Options.KeptSubtitles.Contains(S.Index) Then A.Add("-map 0:" & S.Index)
            Next
        End If
        ' Input 0 is the source and the added files are inputs 1..N in list order, so J addresses
        ' each added file.
        For J = 1 To Options.AddedSubtitles.Count
            A.Add("-map " & J & ":s")
        Next
        Select Case Options.Video
            Case Treatment.Copy : A.Add("-c:v copy")
            Case Treatment.Encode
                A.Add("-c:v " & Options.VideoCodec & " -crf " & Options.Quality & " -preset medium")
                ' Only libx264 gets yuv420p, the pixel format most players decode. Other encoders
                ' keep their own choice.
                If Options.VideoCodec = "libx264" Then A.Add("-pix_fmt yuv420p")
        End Select
        Select Case Options.Audio
            Case Treatment.Copy : A.Add("-c:a copy")
            Case Treatment.Encode : A.Add("-c:a " & Options.AudioCodec & " -b:a " & Options.AudioKbps & "k")
        End Select
        ' Containers with no subtitle codec get -sn in place of a -c:s.
        If Wanted.SubtitleCodec = "" Then A.Add("-sn") Else A.Add("-c:s " & Wanted.SubtitleCodec)
        ' Output subtitle positions follow the -map order above: kept streams in file order first,
        ' then added files. For example, keeping streams 3 and 5 and adding one file gives s:0 =
        ' 3, s:1 = 5 and s:2 = the file, so renaming stream 5 writes -metadata:s:s:1. Both loops
        ' must stay in step with the mapping loops.
        Dim Kept As Integer = 0                                                                                            'the kept subtitles by their new positions, not the input's
        If Not Options.DropSubtitles AndAlso Told IsNot Nothing Then
            For Each S In Told.Subtitles
                If Options.KeptSubtitles.Contains(S.Index) Then
                    Dim NewName As String = ""
                    If Options.Renamed.TryGetValue(S.Index, NewName) Then A.Add(Named(Kept, NewName))
                    Kept += 1
                End If
            Next
        End If
        ' A missing or blank name leaves the stream's tags alone but still takes its position.
        For J = 0 To Options.AddedSubtitles.Count - 1
            Dim NewName As String = If(J < Options.AddedNames.Count, Options.AddedNames(J), "")
            If NewName <> "" Then A.Add(Named(Kept, NewName))
            Kept += 1
        Next
        ' faststart moves the MP4/QuickTime index to the front so playback can begin before the
        ' whole file is read.
        If Wanted.Extension = ".mp4" OrElse Wanted.Extension = ".mov" Then A.Add("-movflags +faststart")
        ' -progress pipe:1 puts key=value lines on standard output for Run to read. -loglevel
        ' error keeps standard error to real errors for LastComplaint.
        A.Add("-progress pipe:1 -loglevel error")
        A.Add("""" & Target & """")
        Return String.Join(" ", A)
    End Function
    Private Shared Function Named(Ordinal As Integer, Name As String) As String
        Dim A As New List(Of String)
        ' Double quotes are removed so a name cannot end its quoted argument. A name that is blank
        ' after trimming yields no metadata.
        Dim CleanName As String = Name.Trim.Replace("""", "")
        If CleanName = "" Then Return ""
        A.Add("-metadata:s:s:" & Ordinal & " title=""" & CleanName & """")
        Dim Code As String = Languages.CodeOf(CleanName)
        ' The language tag is written only when CodeOf gives a code for the name.
        If Code <> "" Then A.Add("-metadata:s:s:" & Ordinal & " language=" & Code)
        Return String.Join(" ", A)
    End Function
    ''' <summary>
    ''' Pulls one subtitle stream out of a file as its own file; the words are what the file
    ''' holds. True when the file came out.
    ''' </summary>
    Public Shared Function ExtractSubtitle(Source As String, Stream As Stream_, Target As String) As Boolean
        If Tool = "" OrElse Stream Is Nothing OrElse Stream.Kind <> StreamKind.Subtitle Then Return False
        ' Like Convert, this writes to a part file with the same extension, e.g. "a.srt.part.srt",
        ' so ffmpeg picks the format from it.
        Dim WorkOn As String = Target & ".part" & IO.Path.GetExtension(Target)
        ' No -progress is passed, so Run only waits for the end and reports no percentage.
        If Run("-y -hide_banner -nostdin -i """ & Source & """ -map 0:" & Stream.Index & " -loglevel error """ & WorkOn & """", 0, Nothing, Nothing) AndAlso IO.File.Exists(WorkOn) Then
            Try
                IO.File.Delete(Target)
                IO.File.Move(WorkOn, Target)
                Return True
            Catch ex As Exception
            End Try
        End If
        Try : IO.File.Delete(WorkOn) : Catch ex As Exception : End Try
        Return False
    End Function
    ''' <summary>
    ''' Where a stream is ripped out to: the video's name, the language when the file names
    ''' it (or the stream's number), and always the srt extension.
    ''' </summary>
    Public Shared Function SubtitleFileFor(Source As String, Stream As Stream_) As String
        Dim Stem As String = IO.Path.Combine(IO.Path.GetDirectoryName(Source), IO.Path.GetFileNameWithoutExtension(Source))
        Dim Suffix As String
        ' The language is preferred. Otherwise the first stream of its kind (ordinal 0) gets no
        ' suffix and later ones are numbered from 2, e.g. ordinal 2 gives "movie.3.srt".
        If Stream.Language <> "" Then
            Suffix = "." & Stream.Language
            ' A language an earlier subtitle stream of the file carries too gets the number as
            ' well, e.g. "movie.eng.2.srt", so the two files stay apart.
            Dim Told As Description = Describe(Source)
            If Told IsNot Nothing AndAlso Told.Subtitles.Any(Function(S) S.Language = Stream.Language AndAlso S.Ordinal < Stream.Ordinal) Then Suffix &= "." & (Stream.Ordinal + 1)
        ElseIf Stream.Ordinal > 0 Then
            Suffix = "." & (Stream.Ordinal + 1)
        Else
            Suffix = ""
        End If
        Return Stem & Suffix & ".srt"
    End Function
    ''' <summary>
    ''' Whether a subtitle stream is text rather than pictures.
    ''' </summary>
    Public Shared Function IsText(Stream As Stream_) As Boolean
        If Stream Is Nothing Then Return False
        Select Case Stream.Codec.ToLowerInvariant
            ' Only these codecs count as text. Any other codec, including an empty one, counts as
            ' not text.
            Case "subrip", "srt", "ass", "ssa", "webvtt", "mov_text", "text"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Runs ffmpeg with the given arguments, without window, with standard error caught for
    ''' LastComplaint and standard output followed for the percentage done. Cancellation kills
    ''' ffmpeg.
    ''' </summary>
    Private Shared Function Run(Args As String, Seconds As Double, Progress As Action(Of Integer), Cancel As Threading.CancellationToken) As Boolean
        Try
            ' Standard error is read on its own through events while this loop reads standard
            ' output, so neither pipe can fill up and stall ffmpeg. Cancellation is checked only
            ' as each line arrives, so a cancel takes effect at ffmpeg's next line or at the end.
            Dim Start As New ProcessStartInfo(Tool, Args) With {.UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Using Proc = Process.Start(Start)
                Dim Complained As New System.Text.StringBuilder
                AddHandler Proc.ErrorDataReceived, Sub(s, e) If e.Data IsNot Nothing Then Complained.AppendLine(e.Data)
                Proc.BeginErrorReadLine()
                Dim FromClock As String = Proc.StandardOutput.ReadLine
                Do While FromClock IsNot Nothing                                                                           'ffmpeg writes the conversion's clock out on this
                    If Cancel.IsCancellationRequested Then
                        Try : Proc.Kill() : Catch ex As Exception : End Try
                        Return False
                    End If
                    Dim Microsecond As Long
                    ' Despite its name, out_time_ms counts microseconds, and 12 is the length of
                    ' "out_time_ms=". For example, out_time_ms=45000000 on a 180-second file gives
                    ' 45 / 180 * 100 = 25, clamped to 0..100. With no known length (Seconds 0) or
                    ' no callback, nothing is reported.
                    If FromClock.StartsWith("out_time_ms=", StringComparison.Ordinal) AndAlso Seconds > 0 AndAlso Progress IsNot Nothing AndAlso Long.TryParse(FromClock.Substring(12), Microsecond) Then
                        Progress(CInt(Math.Max(0, Math.Min(100, (Microsecond / 1000000.0) / Seconds * 100))))
                    End If
                    FromClock = Proc.StandardOutput.ReadLine
                Loop
                Proc.WaitForExit()
                LastComplaint = Complained.ToString.Trim 'what ffmpeg complained
                Return Proc.ExitCode = 0
            End Using
        Catch ex As Exception
            LastComplaint = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' What ffmpeg said on its last run - blank when it had nothing to complain about.
    ''' </summary>
    Public Shared Property LastComplaint As String = ""

    ''' <summary>
    ''' Runs a small program and gives what it says, never throwing; once its output is read it
    ''' is given Milliseconds to exit. Used only to ask ffprobe.
    ''' </summary>
    Private Shared Function Ran(Program As String, Args As String, Milliseconds As Integer) As String
        Try
            Dim Start As New ProcessStartInfo(Program, Args) With {.UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Using Proc = Process.Start(Start)
                ' Both outputs are read to the end before the timeout starts, so the 30 seconds
                ' Describe passes only bound the wait for exit.
                Dim Said As String = Proc.StandardOutput.ReadToEnd
                Proc.StandardError.ReadToEnd()
                ' On timeout ffprobe is killed and the caller gets "", the same as for no output.
                If Not Proc.WaitForExit(Milliseconds) Then
                    Proc.Kill()
                    Return ""
                End If
                Return Said
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
