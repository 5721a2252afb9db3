' Checks one audio file for leading and trailing silence and for stereo that is really mono, then
' rewrites it in place when options allow. Fix drives the work: Analyze runs ffmpeg over the track
' and parses its log into a TrackFix, Fix decides what may be done, and Rewrite writes and checks
' a temp file before replacing the original. ProbedAlac is written by Analyze and read by Fix for
' the same track, so Analyze must run first on each call.
Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Result of one Fix call. The silence fields first hold the measured amounts and, after a rewrite,
''' the amounts actually cut; Note carries the reason shown for the outcome.
''' </summary>
Public Class TrackFix
    Public Property Track As String
    Public Property Duration As Double
    Public Property Channels As Integer
    Public Property Lossless As Boolean
    Public Property LeadingSilence As Double
    Public Property TrailingSilence As Double
    Public Property IsMono As Boolean
    Public Property Trimmed As Boolean
    Public Property Folded As Boolean
    Public Property Note As String

    ''' <summary>
    ''' Trimmed and Folded are set only after Rewrite returns, so this is True only when the file
    ''' was really replaced.
    ''' </summary>
    Public ReadOnly Property Changed As Boolean
        Get
            Return Trimmed OrElse Folded
        End Get
    End Property
End Class

Public Class AudioFixer

    ''' <summary>
    ''' MinimumTrim means a cut shorter than a quarter second at either end is not worth a rewrite.
    ''' </summary>
    Public Const SilenceFloorDb As Double = -60
    Public Const MinimumTrim As Double = 0.25
    ''' <summary>
    ''' A stereo track counts as mono when its left-minus-right signal is at least 40 dB below the
    ''' mix's mean loudness and peaks no higher than -40 dB.
    ''' </summary>
    Const MonoMarginDb As Double = 40
    Const MonoCeilingDb As Double = -40

    ''' <summary>
    ''' Maps an extension to the encoder family chosen in LosslessEncoder; ".m4a" counts as lossless
    ''' only when Analyze found an ALAC stream.
    ''' </summary>
    Shared ReadOnly LosslessCodecs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {".flac", "flac"}, {".wav", "pcm"}, {".aiff", "pcm_be"}, {".aif", "pcm_be"}, {".m4a", "alac"}
    }

    ''' <summary>
    ''' Lossy formats that Rewrite can cut by stream copy with -ss and -to, without re-encoding.
    ''' </summary>
    Shared ReadOnly CuttableLossy As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        ".mp3", ".mp2", ".m4a", ".mp4", ".aac", ".ogg", ".oga", ".opus", ".wma"
    }

    ''' <summary>
    ''' Groups: 1 codec name, 2 sample rate, 3 channel layout text, 4 the count when the layout
    ''' reads "N channels".
    ''' </summary>
    Shared ReadOnly StreamLine As New Regex("Stream #\d+:\d+.*?: Audio: (\w+).*?, (\d+) Hz, (mono|stereo|(\d+) channels|[\d.]+\(.*?\))", RegexOptions.Compiled)
    Shared ReadOnly DurationLine As New Regex("Duration: (\d+):(\d+):([\d.]+)", RegexOptions.Compiled)
    Shared ReadOnly SilenceStart As New Regex("silence_start: ([\d.]+)", RegexOptions.Compiled)
    Shared ReadOnly SilenceEnd As New Regex("silence_end: ([\d.]+)", RegexOptions.Compiled)
    Shared ReadOnly MeanVolume As New Regex("mean_volume: (-?[\d.]+) dB", RegexOptions.Compiled)
    Shared ReadOnly MaxVolume As New Regex("max_volume: (-?[\d.]+) dB", RegexOptions.Compiled)

    Private ReadOnly Tool As Ffmpeg
    Private ReadOnly StripSilence As Boolean
    Private ReadOnly FoldMono As Boolean
    Private ReadOnly PreserveDates As Boolean
    Private ReadOnly TailPad As Double
    ''' <summary>
    ''' Set by Analyze for the track it just read and read by Fix.
    ''' </summary>
    Dim ProbedAlac As Boolean

    Sub New(Tool As Ffmpeg, Options As ScanOptions)
        Me.Tool = Tool
        StripSilence = Options.StripSilence
        FoldMono = Options.FoldMono
        PreserveDates = Options.PreserveDates
        TailPad = Options.TailPad
    End Sub

    ''' <summary>
    ''' With AllowTrim False, found silence is only reported in Note. Any failure other than
    ''' cancellation becomes "not changed" in Note with the file left as it was.
    ''' </summary>
    Function Fix(Folder As String, Track As String, AllowTrim As Boolean, Token As Threading.CancellationToken) As TrackFix

        Dim R As New TrackFix With {.Track = Track}
        Dim FullPath = IO.Path.Combine(Folder, Track)
        Dim Ext = IO.Path.GetExtension(Track)

        Try

            Analyze(FullPath, R, Token)

            ' For example, a ".m4a" holding AAC gives False, while ".flac" is lossless whatever
            ' the probe said.
            R.Lossless = LosslessCodecs.ContainsKey(Ext) AndAlso (Not Ext.Equals(".m4a", StringComparison.OrdinalIgnoreCase) OrElse ProbedAlac)
            ' TailPad seconds of trailing silence are kept: 3.0 s found with TailPad 1.0 gives a
            ' 2.0 s cut.
            Dim TrailCut = Math.Max(0, R.TrailingSilence - TailPad)
            Dim CanTrim = StripSilence AndAlso AllowTrim AndAlso (R.LeadingSilence >= MinimumTrim OrElse TrailCut >= MinimumTrim)

            If StripSilence AndAlso Not AllowTrim Then
                If R.LeadingSilence >= MinimumTrim OrElse TrailCut >= MinimumTrim Then R.Note = "silence left alone: classical"
            End If

            Dim CanFold = FoldMono AndAlso R.Channels = 2 AndAlso R.IsMono

            ' Folding needs a re-encode, which Rewrite only does for lossless files.
            If CanFold AndAlso Not R.Lossless Then
                R.Note = "mono, but lossy: left as is"
                CanFold = False
            End If

            ' This note replaces any earlier one, since only one reason is kept.
            If CanTrim AndAlso Not R.Lossless AndAlso Not CuttableLossy.Contains(Ext) Then
                R.Note = "silence found, but this format cannot be cut"
                CanTrim = False
            End If

            ' R goes back with the measured silences and any note, and the file is not touched.
            If Not CanTrim AndAlso Not CanFold Then Return R

            ' Each end is judged on its own: a 0.1 s lead with a 2.0 s trail cut gives Lead 0 and
            ' Trail 2.0.
            Dim Lead = If(CanTrim AndAlso R.LeadingSilence >= MinimumTrim, R.LeadingSilence, 0)
            Dim Trail = If(CanTrim AndAlso TrailCut >= MinimumTrim, TrailCut, 0)

            Rewrite(FullPath, R, Lead, Trail, CanFold, Token)

            R.Trimmed = CanTrim
            R.Folded = CanFold
            R.LeadingSilence = Lead
            R.TrailingSilence = Trail

            Dim Done As New List(Of String)
            If CanTrim Then Done.Add($"trimmed {Lead + Trail:0.0} s")
            If CanFold Then Done.Add("folded to mono")
            R.Note = String.Join(", ", Done)

        Catch Ex As OperationCanceledException

            ' Rethrown so a cancel stops the caller's run instead of being recorded as a note.
            Throw

        Catch Ex As Exception

            R.Note = "not changed: " & Ex.Message

        End Try

        Return R

    End Function

    Private Sub Analyze(FullPath As String, R As TrackFix, Token As Threading.CancellationToken)

        ' Invariant formatting keeps "-60" unaffected by the current culture; d=0.3 makes ffmpeg
        ' report only silences of at least 0.3 s.
        Dim Filter = $"silencedetect=noise={SilenceFloorDb.ToString(CultureInfo.InvariantCulture)}dB:d=0.3,volumedetect"

        Dim Result = Tool.Run({"-i", FullPath, "-vn", "-af", Filter, "-f", "null", "-"}, Nothing, Token)

        If Result.ExitCode <> 0 Then Throw New Exception("ffmpeg could not read it")

        Dim Output As String = Result.Output

        Dim Stream = StreamLine.Match(Output)

        If Not Stream.Success Then Throw New Exception("no audio stream")

        ' Reset on every call, so a value from an earlier track never carries over.
        ProbedAlac = Stream.Groups(1).Value.Equals("alac", StringComparison.OrdinalIgnoreCase)

        ' "mono" gives 1 and "stereo" gives 2. "N channels" gives N. Other layout text such as
        ' "5.1(side)" gives the sum of its numbers, 6.
        R.Channels = If(Stream.Groups(3).Value = "mono", 1,
                     If(Stream.Groups(3).Value = "stereo", 2,
                     If(Stream.Groups(4).Success, Integer.Parse(Stream.Groups(4).Value),
                        Stream.Groups(3).Value.Split("("c)(0).Split("."c).Sum(Function(Part) Integer.Parse(Part)))))

        Dim Dur = DurationLine.Match(Output)

        If Dur.Success Then
            ' "Duration: 00:03:25.50" gives 0*3600 + 3*60 + 25.5 = 205.5 s.
            R.Duration = Integer.Parse(Dur.Groups(1).Value) * 3600 + Integer.Parse(Dur.Groups(2).Value) * 60 + Double.Parse(Dur.Groups(3).Value, CultureInfo.InvariantCulture)
        End If

        Dim Starts As List(Of Double) = SilenceStart.Matches(Output).Cast(Of Match).Select(Function(M) Double.Parse(M.Groups(1).Value, CultureInfo.InvariantCulture)).ToList
        Dim Ends As List(Of Double) = SilenceEnd.Matches(Output).Cast(Of Match).Select(Function(M) Double.Parse(M.Groups(1).Value, CultureInfo.InvariantCulture)).ToList

        ' Leading silence counts only when the first silence begins within 0.05 s of the start;
        ' its end time is then its length.
        If Starts.Count > 0 AndAlso Starts(0) <= 0.05 AndAlso Ends.Count > 0 Then R.LeadingSilence = Ends(0)

        If Starts.Count > 0 Then

            Dim Tail = Starts(Starts.Count - 1)

            ' The last silence start is the tail unless a later silence_end falls before the end.
            ' With Duration 200 and a last start at 195 and no later end, TrailingSilence is 5; an
            ' end at 198 means the sound came back, so nothing is set.
            If Not (Ends.Count > 0 AndAlso Ends(Ends.Count - 1) > Tail AndAlso Ends(Ends.Count - 1) < R.Duration - 0.05) AndAlso R.Duration > 0 Then
                R.TrailingSilence = Math.Max(0, R.Duration - Tail)
            End If

        End If

        ' When silence covers all but half a second or less, nothing is cut, so an almost-silent
        ' track is not trimmed to nothing.
        If R.Duration > 0 AndAlso R.LeadingSilence + R.TrailingSilence >= R.Duration - 0.5 Then
            R.LeadingSilence = 0
            R.TrailingSilence = 0
        End If

        If FoldMono AndAlso R.Channels = 2 Then

            Dim MeanDb = ParseDb(MeanVolume, Output)
            ' The pan filter keeps half the left-minus-right difference; identical channels cancel
            ' and leave near silence. If this run fails, IsMono stays False.
            Dim CentreResult = Tool.Run({"-i", FullPath, "-vn", "-af", "pan=mono|c0=0.5*c0-0.5*c1,volumedetect", "-f", "null", "-"}, Nothing, Token)

            If CentreResult.ExitCode = 0 Then

                Dim CentreMean = ParseDb(MeanVolume, CentreResult.Output)
                Dim CentrePeak = ParseDb(MaxVolume, CentreResult.Output)
                ' Mean -20, centre mean -65 and centre peak -50 pass, since -65 <= -60 and -50 <=
                ' -40.
                R.IsMono = CentreMean <= MeanDb - MonoMarginDb AndAlso CentrePeak <= MonoCeilingDb

            End If

        End If

    End Sub

    ''' <summary>
    ''' A missing reading yields 0 dB, the loudest value, which makes the mono test fail rather than
    ''' pass.
    ''' </summary>
    Private Shared Function ParseDb(Pattern As Regex, Text As String) As Double
        Dim M = Pattern.Match(Text)
        Return If(M.Success, Double.Parse(M.Groups(1).Value, CultureInfo.InvariantCulture), 0)
    End Function

    ''' <summary>
    ''' Lossless files are re-encoded with an atrim filter; lossy ones are stream-copied, so only
    ''' cutting applies to them.
    ''' </summary>
    Private Sub Rewrite(FullPath As String, R As TrackFix, LeadCut As Double, TailCut As Double, Fold As Boolean, Token As Threading.CancellationToken)

        Dim Ext = IO.Path.GetExtension(FullPath)
        Dim TempPath = IO.Path.Combine(IO.Path.GetDirectoryName(FullPath), IO.Path.GetFileNameWithoutExtension(FullPath) & ".musicminder-tmp" & Ext)
        Dim Args As New List(Of String)
        Dim Cutting = LeadCut > 0 OrElse TailCut > 0
        Dim TrimFrom As Double = LeadCut
        ' TrimTo is an absolute end time, with 0 meaning the natural end. Duration 200, lead 1.5
        ' and tail 4 give 1.5 to 196.
        Dim TrimTo As Double = If(TailCut > 0, R.Duration - TailCut, 0)

        If R.Lossless Then

            ' -map 0 keeps every stream, embedded pictures included, and -c:v copy passes those
            ' through unchanged.
            Args.AddRange({"-i", FullPath, "-map", "0", "-map_metadata", "0", "-c:v", "copy"})

            If Cutting Then
                Dim Filter = "atrim=start=" & Fmt(TrimFrom)
                If TrimTo > 0 Then Filter &= ":end=" & Fmt(TrimTo)
                ' asetpts makes the trimmed audio's timestamps start again at zero.
                Args.AddRange({"-af", Filter & ",asetpts=PTS-STARTPTS"})
            End If

            If Fold Then Args.AddRange({"-ac", "1"})

            Args.AddRange(LosslessEncoder(Ext, FullPath, Token))

        Else
            If Cutting Then Args.AddRange({"-ss", Fmt(TrimFrom)})

            Args.AddRange({"-i", FullPath})

            ' With -ss as an input option, output -to works as a length: 196 - 1.5 gives 194.500.
            If Cutting AndAlso TrimTo > 0 Then Args.AddRange({"-to", Fmt(TrimTo - TrimFrom)})
            Args.AddRange({"-map", "0", "-map_metadata", "0", "-c", "copy"})

        End If

        ' The temp file sits beside the original and keeps its extension, so ffmpeg picks the same
        ' container from the name.
        Args.Add(TempPath)

        ' Until the Move, the original is never touched. Every failure, a cancel included,
        ' deletes the temp file and throws.
        Try

            If Tool.Run(Args, Nothing, Token).ExitCode <> 0 OrElse Not IO.File.Exists(TempPath) Then

                Try
                    IO.File.Delete(TempPath)
                Catch
                End Try

                Throw New Exception("ffmpeg failed to write it")

            End If

            ' An output under 1 KiB is taken as a failed write.
            If New IO.FileInfo(TempPath).Length < 1024 Then

                IO.File.Delete(TempPath)
                Throw New Exception("the result was empty")

            End If

            ' The new file must decode end to end before it may replace the original.
            If Tool.Run({"-i", TempPath, "-vn", "-f", "null", "-"}, Nothing, Token).ExitCode <> 0 Then

                IO.File.Delete(TempPath)
                Throw New Exception("the result would not play")

            End If

        Catch Ex As OperationCanceledException

            IO.File.Delete(TempPath)
            Throw

        End Try

        ' The timestamp is read before the delete, because it goes with the old file.
        Dim Stamp = IO.File.GetLastWriteTime(FullPath)

        ' Between these two calls the temp file is the only copy of the track.
        IO.File.Delete(FullPath)
        IO.File.Move(TempPath, FullPath)

        If PreserveDates Then IO.File.SetLastWriteTime(FullPath, Stamp)

    End Sub

    ''' <summary>
    ''' The codec comes from the extension; for PCM the probe keeps the source's sample format and
    ''' byte order.
    ''' </summary>
    Private Function LosslessEncoder(Ext As String, FullPath As String, Token As Threading.CancellationToken) As IEnumerable(Of String)

        Select Case LosslessCodecs(Ext)

            Case "flac"

                Return {"-c:a", "flac", "-compression_level", "8"}

            Case "alac"

                Return {"-c:a", "alac"}

            Case "pcm", "pcm_be"

                ' With -t 0 ffmpeg reads the header and prints the stream's codec, such as
                ' pcm_s24le, without decoding audio.
                Dim Probe = Tool.Run({"-i", FullPath, "-vn", "-f", "null", "-", "-t", "0"}, Nothing, Token)
                Dim Big = LosslessCodecs(Ext) = "pcm_be"
                Dim Bits = "pcm_s16" & If(Big, "be", "le")

                ' Checked in order, so the last format found wins; with none found the result
                ' stays 16-bit.
                If Probe.Output.Contains("pcm_s24") Then Bits = "pcm_s24" & If(Big, "be", "le")
                If Probe.Output.Contains("pcm_s32") Then Bits = "pcm_s32" & If(Big, "be", "le")
                If Probe.Output.Contains("pcm_f32") Then Bits = "pcm_f32" & If(Big, "be", "le")

                Return {"-c:a", Bits}

            Case Else

                Return {"-c:a", "flac"}

        End Select

    End Function

    ''' <summary>
    ''' Three decimals in invariant culture: 1.5 becomes "1.500".
    ''' </summary>
    Private Shared Function Fmt(Seconds As Double) As String
        Return Seconds.ToString("0.000", CultureInfo.InvariantCulture)
    End Function

End Class
