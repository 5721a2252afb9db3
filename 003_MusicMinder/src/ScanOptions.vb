Imports TelnoTix

''' <summary>
''' Everything that tunes a scan or a removal: things on the screen and at the command line
''' </summary>
Public Class ScanOptions

    ''' <summary>
    ''' What the scan is to do with the tags
    ''' </summary>
    Public Property Action As TagAction = TagAction.Normalize

    ''' <summary>
    ''' True to cut dead air and clicks from the start and end of each track
    ''' </summary>
    Public Property StripSilence As Boolean = False

    ''' <summary>
    ''' How much silence, in seconds, is left at the end of each track when the silence is cut
    ''' </summary>
    Public Property TailPad As Double = 0.5

    ''' <summary>
    ''' The silence is never let come back longer than this, in seconds
    ''' </summary>
    Public Const MaxTailPad As Double = 3

    ''' <summary>
    ''' True to blend the two ends of a mono recording into both speakers when the dead air is cut
    ''' </summary>
    Public Property FoldMono As Boolean = False

    ''' <summary>
    ''' True to put a letter grade for the mix and master into each track's comment
    ''' </summary>
    Public Property GradeQuality As Boolean = False

    ''' <summary>
    ''' True to turn semicolon-separated credit fields into proper multivalue tags
    ''' </summary>
    Public Property FormatCredits As Boolean = False

    ''' <summary>
    ''' True when a scan would cut into the audio and change the file
    ''' </summary>
    Public ReadOnly Property ChangesAudio As Boolean
        Get
            Return StripSilence OrElse FoldMono
        End Get
    End Property

    ''' <summary>
    ''' True to keep the existing gains whenever every song in an album already has both tags
    ''' </summary>
    Public Property SkipTagged As Boolean = True

    ''' <summary>
    ''' True to treat each disc's own folder of an album as a part of the album as a whole
    ''' </summary>
    Public Property MergeDiscs As Boolean = True

    ''' <summary>
    ''' True to also tag the true peak level
    ''' </summary>
    Public Property TruePeak As Boolean = False

    ''' <summary>
    ''' True to prevent clipping
    ''' </summary>
    Public Property ClipProtection As Boolean = True

    ''' <summary>
    ''' True to leave the date modified untouched when we write the tags
    ''' </summary>
    Public Property PreserveDates As Boolean = False

    ''' <summary>
    ''' True to show what a scan would do without touching the files
    ''' </summary>
    Public Property PreviewOnly As Boolean = False

    ''' <summary>
    ''' The loudness to normalize to, in LUFS
    ''' </summary>
    Public Property TargetLoudness As Integer = -18

    ''' <summary>
    ''' The smallest target loudness, in LUFS
    ''' </summary>
    Public Const MinLoudness As Integer = -30

    ''' <summary>
    ''' The largest target loudness, in LUFS
    ''' </summary>
    Public Const MaxLoudness As Integer = -5

    ''' <summary>
    ''' How to handle compilations and other albums with different artists
    ''' </summary>
    Public Property Compilations As CompilationHandling = CompilationHandling.Detect

    ''' <summary>
    ''' Fills these options with what was last remembered in the registry
    ''' </summary>
    Public Sub Load(Registry As SystemRegistry)
        SkipTagged = Registry.BoolValue("SkipTagged", True)
        MergeDiscs = Registry.BoolValue("MergeDiscs", True)
        TruePeak = Registry.BoolValue("TruePeak", False)
        ClipProtection = Registry.BoolValue("ClipProtection", True)
        PreserveDates = Registry.BoolValue("PreserveDates", False)
        PreviewOnly = Registry.BoolValue("PreviewOnly", False)
        TargetLoudness = Math.Max(MinLoudness, Math.Min(MaxLoudness, Registry.IntValue("TargetLoudness", -18)))
        Compilations = CType(Math.Max(0, Math.Min(2, Registry.IntValue("Compilations", 0))), CompilationHandling)
        Action = CType(Math.Max(0, Math.Min(2, Registry.IntValue("Action", 0))), TagAction)
        StripSilence = Registry.BoolValue("StripSilence", False)
        FoldMono = Registry.BoolValue("FoldMono", False)
        TailPad = Math.Max(0.0, Math.Min(MaxTailPad, Registry.IntValue("TailPadTenths", 5) / 10))
        GradeQuality = Registry.BoolValue("GradeQuality", False)
        FormatCredits = Registry.BoolValue("FormatCredits", False)
    End Sub

    ''' <summary>
    ''' Remembers the current options in the registry
    ''' </summary>
    Public Sub Save(Registry As SystemRegistry)
        Registry.SetValue("SkipTagged", SkipTagged)
        Registry.SetValue("MergeDiscs", MergeDiscs)
        Registry.SetValue("TruePeak", TruePeak)
        Registry.SetValue("ClipProtection", ClipProtection)
        Registry.SetValue("PreserveDates", PreserveDates)
        Registry.SetValue("PreviewOnly", PreviewOnly)
        Registry.SetValue("TargetLoudness", TargetLoudness)
        Registry.SetValue("Compilations", CInt(Compilations))
        Registry.SetValue("Action", CInt(Action))
        Registry.SetValue("StripSilence", StripSilence)
        Registry.SetValue("FoldMono", FoldMono)
        Registry.SetValue("TailPadTenths", CInt(TailPad * 10))
        Registry.SetValue("GradeQuality", GradeQuality)
        Registry.SetValue("FormatCredits", FormatCredits)
    End Sub

    ''' <summary>
    ''' Spells the options out in words, for a log
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim Parts As New List(Of String)

        If StripSilence Then Parts.Add($"strip silence (leave {TailPad:0.0} s at the end)")
        If FoldMono Then Parts.Add("fold mono")
        If GradeQuality Then Parts.Add("grade quality")
        If FormatCredits Then Parts.Add("format credits")

        Select Case Action
            Case TagAction.RemoveTags
                Parts.Add("REMOVE ReplayGain tags")
                If PreviewOnly Then Parts.Add("PREVIEW ONLY")
                Return String.Join(", ", Parts)
            Case TagAction.LeaveTags
                Parts.Add("leave tags alone")
                If PreviewOnly Then Parts.Add("PREVIEW ONLY")
                Return String.Join(", ", Parts)
        End Select

        Parts.Add($"normalize to {TargetLoudness} LUFS")
        Parts.Add(If(SkipTagged, "skip tagged albums", "rescan everything"))
        If MergeDiscs Then Parts.Add("merge disc folders")
        If TruePeak Then Parts.Add("true peak")
        Parts.Add(If(ClipProtection, "clip protection", "no clip protection"))
        If PreserveDates Then Parts.Add("preserve dates")
        Select Case Compilations
            Case CompilationHandling.Detect : Parts.Add("detect compilations")
            Case CompilationHandling.NoneAreCompilations : Parts.Add("all albums")
            Case CompilationHandling.AllAreCompilations : Parts.Add("all compilations, track gain only")
        End Select
        If PreviewOnly Then Parts.Add("PREVIEW ONLY")
        Return String.Join(", ", Parts)
    End Function

End Class
