Imports System.IO
Imports System.Runtime.InteropServices

Namespace SuperAudio
Public Module Extensions
    ''' <summary>
    ''' Thresholds are in kbps: below 128 is LQ, 128 to 360 SQ, 361 to 999 HQ, 1000 and up XQ.
    ''' Unlike the four-argument overload, a lossy bitrate can reach XQ here.
    ''' </summary>
    Public Function QualityOf(BitRate As Integer) As AudioQuality
        Select Case BitRate
            Case < 128
                Return AudioQuality.LQ
            Case <= 360
                Return AudioQuality.SQ
            Case <=999
                Return AudioQuality.HQ
            Case Else
                Return AudioQuality.XQ
        End Select
    End Function

    ''' <summary>
    ''' Entries carry the leading dot because FileInfo.Extension returns it, and matching ignores
    ''' case.
    ''' </summary>
    Private ReadOnly LosslessKinds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        ".flac", ".wav", ".wave", ".aiff", ".aif", ".aifc", ".wv", ".ape",
        ".tak", ".alac", ".dsf", ".dff", ".tta", ".shn"}


    ''' <summary>
    ''' Lossless files never grade below HQ and lossy ones never above it. For example, 44100 Hz at
    ''' 16 bits is HQ, while 96000 Hz or 24 bits is XQ.
    ''' </summary>
    Public Function QualityOf(BitRate As Integer, Lossless As Boolean, SampleRate As Integer, BitsPerSample As Integer) As AudioQuality
        If Lossless Then
            If SampleRate > 48000 OrElse BitsPerSample > 16 Then
                Return AudioQuality.XQ
            End If
            Return AudioQuality.HQ
        Else
            Select Case BitRate
                Case < 128
                    Return AudioQuality.LQ
                Case <= 360
                    Return AudioQuality.SQ
                Case Else
                    Return AudioQuality.HQ
            End Select
        End If
    End Function

    Public Function LosslessKind(aFile As FileInfo, Properties As TagLib.Properties) As Boolean
        If aFile Is Nothing Then Return False
        ' (1) By file extension -- always ground truth.
        If LosslessKinds.Contains(aFile.Extension) Then Return True
        ' (2) By tag-reported codec/description (e.g. AIFF PCM reports
        ' "PCM" or "16-bit lossless"; a DSF DSD track may report
        ' "DSD64" or similar on a non-DSD extension.)
        Try
            If Properties Is Nothing Then Return False
            ' A missing description becomes empty, which matches none of the checks below.
            Dim desc As String = If(Properties.Description, "")
            If desc.IndexOf("alac", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            If desc.IndexOf("lossless", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            If desc.IndexOf("pcm", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        Catch ex As Exception
            ' treat as lossy
        End Try
        Return False
    End Function

    Public Function Quality(anAudioFile As FileInfo) As AudioQuality
        Return New Audio(anAudioFile).Quality
    End Function

    Private Const MaxSyncScan As Integer = &H10000
    ''' <summary>
    ''' Returns kbps, where 0 means no bitrate could be found.
    ''' </summary>
    Public Function BitrateOf(aFile As FileInfo, Properties As TagLib.Properties) As Integer
        ' A header-less raw ADTS stream (".aac") is the exception handled up
        ' front; for every other format the duration is itself reliable, so
        ' defer to TagLib's own bitrate first, falling back to a measured
        ' average only when the tag reports nothing.
        If IsRawAac(aFile) Then
            Dim adts = AdtsBitrate(aFile)
            ' A failed frame walk falls through to the tag's bitrate.
            If adts > 0 Then Return adts
        End If
        If Properties Is Nothing Then Return 0
        If Properties.AudioBitrate > 0 Then Return Properties.AudioBitrate
        Return MeasuredBitrate(aFile, Properties.Duration)
    End Function
    Private Function MeasuredBitrate(aFile As FileInfo, Playing As TimeSpan) As Integer
        If Playing.TotalSeconds <= 0 Then Return 0
        ' This is a whole-file average with tags included: 5,000,000 bytes over 250 s gives
        ' 40,000,000 bits / 250 / 1000 = 160 kbps.
        Return CInt((aFile.Length * 8) / Playing.TotalSeconds / 1000)
    End Function

    Private Function IsRawAac(aFile As FileInfo) As Boolean
        Return String.Equals(aFile.Extension, ".aac", StringComparison.OrdinalIgnoreCase)
    End Function

    ' Walk the frames of a raw ADTS stream, summing their frame lengths and
    ' sample counts, then derive the average bitrate from them.
    ' Returns kbps, or 0 when the sync header cannot be located/decoded.
    Private Function AdtsBitrate(aFile As FileInfo) As Integer
        Try
            Using stream As New FileStream(aFile.FullName, FileMode.Open,
                                           FileAccess.Read, FileShare.ReadWrite, MaxSyncScan)
                ' Starting after the ID3 tag keeps tag bytes from being taken for a sync word.
                Dim pos As Long = FindSync(stream, SkipId3(stream))
                If pos < 0 Then Return 0

                Dim header(6) As Byte
                Dim samplingRate As Integer = 0
                Dim samples As Long = 0
                Dim bytes As Long = 0
                ' The walk ends at the first short read or missing sync word, such as trailing tag
                ' data.
                Do While pos < stream.Length
                    stream.Position = pos
                    If stream.Read(header, 0, header.Length) < header.Length OrElse
                        header(0) <> &HFF OrElse (header(1) And &HF0) <> &HF0 Then Exit Do

                    If samplingRate = 0 Then
                        ' Bits 2..5 of the third header byte index AdtsRates, and indexes 13 to 15
                        ' have no entry. The first frame's rate is used for the whole stream.
                        Dim idx As Integer = (header(2) >> 2) And &HF
                        If idx >= AdtsRates.Length Then Return 0
                        samplingRate = AdtsRates(idx)
                    End If

                    ' The 13-bit frame length includes the header. For example, low bits 1, then
                    ' 0x20 and 0x60, give 2048 + 256 + 3 = 2307 bytes.
                    Dim length As Integer = ((header(3) And 3) << 11) Or (CInt(header(4)) << 3) Or ((CInt(header(5)) >> 5) And 7)
                    ' A length below the header size would not move past the header, so the walk
                    ' stops.
                    If length < header.Length Then Exit Do

                    ' Each frame holds 1024 samples per raw data block, with the block count minus
                    ' one held in the low two bits.
                    samples += 1024 * ((header(6) And 3) + 1)
                    bytes += length
                    pos += length
                Loop

                If samplingRate = 0 OrElse samples = 0 Then Return 0
                ' Long arithmetic avoids overflow. For example, 100 frames of 400 bytes at 44100
                ' Hz give 320000 * 44100 \ 102400 = 137812, then \ 1000 = 137 kbps.
                Return CInt(bytes * 8 * samplingRate \ samples \ 1000)
            End Using
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ' ADTS sampling-frequency index table.
    Private ReadOnly AdtsRates() As Integer = {
        96000, 88200, 64000, 48000, 44100, 32000, 24000,
        22050, 16000, 12000, 11025, 8000, 7350}

    Private Function SkipId3(Stream As FileStream) As Long
        ' If the stream opens with an "ID3" tag, return the byte offset just past
        ' it; otherwise 0.
        Dim hdr(9) As Byte
        Stream.Position = 0
        If Stream.Read(hdr, 0, hdr.Length) < hdr.Length Then Return 0
        If hdr(0) = Asc("I"c) AndAlso hdr(1) = Asc("D"c) AndAlso hdr(2) = Asc("3"c) Then
            ' The ID3v2 size is syncsafe, 7 bits per byte, and excludes the 10-byte header. Size
            ' bytes 00 00 02 01 give 257 + 10 = 267.
            Return 10L + ((CInt(hdr(6)) << 21) Or (CInt(hdr(7)) << 14) Or (CInt(hdr(8)) << 7) Or hdr(9))
        End If
        Return 0
    End Function

    Private Function FindSync(Stream As FileStream, Start As Long) As Long
        ' Find the next 0xFFFx sync word at or after Start, without reading the
        ' whole stream.  Returns the offset, or -1 when there is none in range.
        If Start < 0 OrElse Start >= Stream.Length Then Return -1
        ' Only the first 64 KiB from Start are searched, so a later sync word yields -1.
        Dim buf(MaxSyncScan - 1) As Byte
        Stream.Position = Start
        Dim len As Integer = Stream.Read(buf, 0, buf.Length)
        ' Stopping at len - 2 keeps buf(i + 1) inside the bytes read.
        For i As Integer = 0 To len - 2
            If buf(i) = &HFF AndAlso (buf(i + 1) And &HF0) = &HF0 Then Return Start + i
        Next
        Return -1
    End Function

End Module
End Namespace
