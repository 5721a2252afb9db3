Namespace SuperAudio

    ''' <summary>
    ''' The quality grades of audio, best first. The values index the slices of a QualityTally's chart,
    ''' and the names are its INI keys.
    ''' </summary>
    Public Enum AudioQuality
        XQ = 0
        HQ = 1
        SQ = 2
        LQ = 3
    End Enum

End Namespace
