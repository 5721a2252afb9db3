' Reads an audio file's technical properties once, at construction, through TagLib and caches them
' for the read-only properties. Bitrate and the lossless flag come from the Extensions helpers
' rather than straight from TagLib. A zero bitrate marks failure: IsReadable tests it, and Quality
' then rates the file LQ.
Imports System.IO
Imports TagLib

Namespace SuperAudio
Public Class Audio
    Private MyFile As FileInfo

    Private _BitRate As Integer
    Private _Frequency As Integer
    Private _Channels As Short
    Private _Bits As Integer
    Private _Lossless As Boolean

    ' constructors
    Public Sub New(aFilename As String)
        Me.New(New FileInfo(aFilename))
    End Sub
    Public Sub New(aFile As FileInfo)
        MyFile = aFile
        If MyFile.Exists Then
            ' Any TagLib failure zeroes only the bitrate; fields set before the throw keep their
            ' values.
            Try
                Using aTag = TagLib.File.Create(aFile.FullName)
                    With aTag.Properties
                        ' BitrateOf measures raw .aac streams and tags reporting no bitrate.
                        _BitRate = Extensions.BitrateOf(aFile, aTag.Properties)
                        _Frequency = .AudioSampleRate
                        _Channels = CShort(.AudioChannels)
                        _Bits = .BitsPerSample
                        _Lossless = Extensions.LosslessKind(aFile, aTag.Properties)
                    End With
                End Using


            Catch ex As Exception
                ' give up
                _BitRate = 0
            End Try
        End If
    End Sub

    Public ReadOnly Property IsReadable As Boolean
        Get
            Return _BitRate > 0
        End Get
    End Property
    Public ReadOnly Property Exists As Boolean
        Get
            Return MyFile.Exists
        End Get
    End Property
    Public ReadOnly Property BitRate As Integer
        Get
            Return _BitRate
        End Get
    End Property
    Public ReadOnly Property Frequency As Integer
        Get
            Return _Frequency
        End Get
    End Property
    Public ReadOnly Property Channels As Short
        Get
            Return _Channels
        End Get
    End Property
    Public ReadOnly Property BitsPerSample As Integer
        Get
            Return _Bits
        End Get
    End Property
    Public ReadOnly Property IsLossless As Boolean
        Get
            Return _Lossless
        End Get
    End Property
    Public ReadOnly Property Quality As AudioQuality
        Get
            ' Lossless rates HQ, or XQ above 48 kHz or 16 bits; lossy uses kbps bands, e.g. 320
            ' gives SQ.
            Return QualityOf(_BitRate, _Lossless, _Frequency, _Bits)
        End Get
    End Property

End Class
End Namespace
