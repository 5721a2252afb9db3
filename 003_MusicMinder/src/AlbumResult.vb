''' <summary>
''' What became of one album in a run.
''' </summary>
Public Class AlbumResult

    Public Property Album As Album
    Public Property Outcome As AlbumOutcome

    Public Property TracksScanned As Integer
    Public Property TracksSkipped As Integer
    Public Property CreditsFixed As Integer

    ''' <summary>rsgain's exit code, 0 for success.</summary>
    Public Property ExitCode As Integer
    Public Property Elapsed As TimeSpan

    ''' <summary>The album's quality line, or Nothing.</summary>
    Public Property Quality As String

    ''' <summary>The album gain in dB; Nothing for a compilation, which gets track gains only.</summary>
    Public Property Gain As Double?

    ''' <summary>The album's loudness in LUFS; Nothing for a compilation.</summary>
    Public Property Loudness As Double?

    ''' <summary>Whether the gain was lowered to keep the peaks from clipping.</summary>
    Public Property ClipAdjusted As Boolean

    ''' <summary>
    ''' The lists are created with the result, so that callers can use object initializers and then
    ''' add to them.
    ''' </summary>
    Public ReadOnly Property Fixes As New List(Of TrackFix)
    Public ReadOnly Property Warnings As New List(Of String)
    Public ReadOnly Property TrackGains As New List(Of Double)

    ''' <summary>What the audio fixes did, e.g. "2 trimmed, 1 folded to mono"; "" when nothing changed.</summary>
    Public ReadOnly Property FixSummary As String
        Get
            Dim Parts As New List(Of String)
            Dim Trimmed = Fixes.Where(Function(F) F.Trimmed).Count()
            Dim Folded = Fixes.Where(Function(F) F.Folded).Count()
            If Trimmed > 0 Then Parts.Add($"{Trimmed} trimmed")
            If Folded > 0 Then Parts.Add($"{Folded} folded to mono")
            Return String.Join(", ", Parts)
        End Get
    End Property

End Class
