Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' A stand-in for rsgain, which this machine can't have. It answers only the command lines that
''' Music Minder's RsGain class gives:
'''   rsgain --version
'''   rsgain custom -s i -l TARGET [-a] [-t] -c p|n [-p] -O FILES...   measure and tag, print the table
'''   rsgain custom -s d [-p] FILES...                                  remove the ReplayGain tags
''' Loudness is measured by Debian's ffmpeg (the ebur128 filter) and the tags are written with TagLibSharp.
''' </summary>
Module Program

    Const Version As String = "3.6"
    Const Header As String = "Filename" & vbTab & "Loudness (LUFS)" & vbTab & "Gain (dB)" & vbTab & "Peak" & vbTab & " Peak (dB)" & vbTab & "Peak Type" & vbTab & "Clipping Adjustment?"

    Function Main(Args As String()) As Integer
        If Args.Length > 0 AndAlso Args(0) = "--version" Then
            Console.WriteLine("rsgain " & Version)
            Return 0
        End If
        If Args.Length = 0 OrElse Args(0) <> "custom" Then
            Console.Error.WriteLine("usage: rsgain custom [options] files...")
            Return 2
        End If

        Dim Mode As String = "", Target As Double = -18, AlbumGain, TruePeak, Protect, KeepDates, Table As Boolean
        Dim Files As New List(Of String)
        Dim I As Integer = 1
        Do While I < Args.Length
            Select Case Args(I)
                Case "-s" : I += 1 : Mode = Args(I)
                Case "-l" : I += 1 : Target = Double.Parse(Args(I), CultureInfo.InvariantCulture)
                ' Only p turns clipping protection on in this stub. rsgain also accepts a, its
                ' always-protect mode, which this stub treats as no protection at all.
                Case "-c" : I += 1 : Protect = Args(I) = "p"
                Case "-a" : AlbumGain = True
                Case "-t" : TruePeak = True
                Case "-p" : KeepDates = True
                Case "-O" : Table = True
                Case Else : Files.Add(Args(I))
            End Select
            I += 1
        Loop

        Try
            If Mode = "d" Then
                For Each File In Files
                    Retag(File, KeepDates, Sub(Tag)
                                               Tag.ReplayGainTrackGain = Double.NaN : Tag.ReplayGainTrackPeak = Double.NaN
                                               Tag.ReplayGainAlbumGain = Double.NaN : Tag.ReplayGainAlbumPeak = Double.NaN
                                           End Sub)
                Next
                Return 0
            End If
            ' Only i and d are accepted here. rsgain also takes s, which scans and prints without
            ' writing tags, but in this stub it stops with exit code 1.
            If Mode <> "i" Then Throw New ArgumentException("unknown scan mode '" & Mode & "'")

            ' Every file is measured before any is tagged, so a file that can't be read changes nothing.
            Dim Tracks = Files.Select(Function(F) Measure({F}, TruePeak)).ToList()
            Dim Whole = If(AlbumGain, Measure(Files, TruePeak), Nothing)
            Dim AlbumAdjusted As Boolean, AlbumDb As Double = If(Whole Is Nothing, 0, GainFor(Whole, Target, Protect, AlbumAdjusted))
            Dim Rows As New List(Of String)
            For Index = 0 To Files.Count - 1
                Dim Adjusted As Boolean, TrackDb = GainFor(Tracks(Index), Target, Protect, Adjusted)
                Dim Peak = Tracks(Index).Peak
                Retag(Files(Index), KeepDates, Sub(Tag)
                                                   Tag.ReplayGainTrackGain = TrackDb : Tag.ReplayGainTrackPeak = Linear(Peak)
                                                   If Whole IsNot Nothing Then Tag.ReplayGainAlbumGain = AlbumDb : Tag.ReplayGainAlbumPeak = Linear(Whole.Peak)
                                               End Sub)
                Rows.Add(Row(Files(Index), Tracks(Index), TrackDb, TruePeak, Adjusted))
            Next
            If Whole IsNot Nothing Then Rows.Add(Row("Album", Whole, AlbumDb, TruePeak, AlbumAdjusted))
            If Table Then
                Console.WriteLine(Header)
                Rows.ForEach(AddressOf Console.WriteLine)
            End If
            Return 0
        Catch Ex As Exception
            Console.Error.WriteLine("Error: " & Ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>Integrated loudness (LUFS) and peak (dBFS) of the files played one after another.</summary>
    Class Loudness
        Public Integrated As Double
        Public Peak As Double
    End Class

    Function Measure(Files As IList(Of String), TruePeak As Boolean) As Loudness
        Dim Inputs = String.Join(" ", Files.Select(Function(F) "-i """ & F & """"))
        Dim Streams = String.Concat(Enumerable.Range(0, Files.Count).Select(Function(N) $"[{N}:a]"))
        Dim Start As New ProcessStartInfo("ffmpeg", $"-nostdin -hide_banner -nostats {Inputs} -filter_complex ""{Streams}concat=n={Files.Count}:v=0:a=1,ebur128=peak={If(TruePeak, "true", "sample")}"" -f null -") With {
            .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True}
        Using Run As Process = Process.Start(Start)
            Run.StandardOutput.ReadToEndAsync()
            Dim Output = Run.StandardError.ReadToEnd()
            Run.WaitForExit()
            Dim Summary = Output.Substring(Math.Max(0, Output.LastIndexOf("Summary:")))
            Dim Integrated = Regex.Match(Summary, "I:\s+(-?[\d.]+|-inf) LUFS")
            Dim Peak = Regex.Match(Summary, "Peak:\s+(-?[\d.]+|-inf) dBFS")
            If Run.ExitCode <> 0 OrElse Not Integrated.Success OrElse Not Peak.Success Then
                Throw New Exception("cannot measure " & String.Join(", ", Files) & ": " & Output.Trim().Split({vbLf}, StringSplitOptions.None).Last())
            End If
            Return New Loudness With {.Integrated = Number(Integrated.Groups(1).Value), .Peak = Number(Peak.Groups(1).Value)}
        End Using
    End Function

    ''' <summary>The gain that brings the loudness to the target, lowered with -c p so that the peak stays under full scale.</summary>
    Function GainFor(Level As Loudness, Target As Double, Protect As Boolean, ByRef Adjusted As Boolean) As Double
        Dim Gain = Target - Level.Integrated
        Adjusted = Protect AndAlso Gain + Level.Peak > 0
        Return If(Adjusted, -Level.Peak, Gain)
    End Function

    Function Row(Name As String, Level As Loudness, Gain As Double, TruePeak As Boolean, Adjusted As Boolean) As String
        ' The ebur128 filter gates silence at -70 LUFS; rsgain shows it as -∞.
        Dim Shown = If(Level.Integrated <= -70, "-∞", Level.Integrated.ToString("0.00", CultureInfo.InvariantCulture))
        Return String.Join(vbTab, Name, Shown, Gain.ToString("0.00", CultureInfo.InvariantCulture),
                           Linear(Level.Peak).ToString("0.000000", CultureInfo.InvariantCulture), Level.Peak.ToString("0.00", CultureInfo.InvariantCulture),
                           If(TruePeak, "True", "Sample"), If(Adjusted, "Y", "N"))
    End Function

    Sub Retag(File As String, KeepDates As Boolean, Change As Action(Of TagLib.Tag))
        Dim Written = IO.File.GetLastWriteTime(File)
        Using Media = TagLib.File.Create(File)
            Change(Media.Tag)
            Media.Save()
        End Using
        If KeepDates Then IO.File.SetLastWriteTime(File, Written)
    End Sub

    Function Linear(Db As Double) As Double
        Return Math.Pow(10, Db / 20)
    End Function

    Function Number(Text As String) As Double
        Return If(Text = "-inf", -120, Double.Parse(Text, CultureInfo.InvariantCulture))
    End Function

End Module
