Imports ImageMagick
Imports TelnoTix

''' <summary>
''' The look part of a conversion - everything ApplyToImage does besides writing
''' the file: the target look preset from the registry, the Inspector variables
''' and the watermarks.
''' </summary>
''' <remarks>
''' One definition of what gets baked in, shared by the GUI (loads it from the
''' registry, reads it off the image Inspector and applies the Inspector
''' variables) and by the console (builds it from the command line).
'''
''' Pure data and free functions - nothing here touches the GUI or the filesystem.
''' </remarks>
Public Class ConversionSettings

    ''' <summary>Largest accepted image dimension (px); bounds a corrupt or hostile setting.</summary>
    Public Const MaxDimension As Integer = 10000


    ' The look - persisted in the registry under the same names, read by ApplyToImage
    Public Property OutputExtension As String = ".jpg"
    Public Property Quality As Integer = 85
    ''' <summary>One of Frame.AspectRatios, a parseable "W:H" ratio, a platform preset name, or "Fixed Size".</summary>
    Public Property Aspect As String = "Free ratio"
    ''' <summary>Fixed output size for Aspect="Fixed Size" (px).</summary>
    Public Property Width As Integer = 0
    ''' <summary>Fixed output size for Aspect="Fixed Size" (px).</summary>
    Public Property Height As Integer = 0
    Public Property Fill As Boolean = True
    Public Property CropOffsetX As Double = 0.5
    Public Property CropOffsetY As Double = 0.5

    ' The Inspector variables
    Public Property Hue As Integer = 0
    ''' <summary>-180..180; Grayscale on = the chroma axis clamped at -180. The console maps -180 to Grayscale
    ''' when it sets the saturation.</summary>
    Public Property Saturation As Integer = 0
    Public Property Grayscale As Boolean = False
    ''' <summary>0 = keep the source depth; otherwise the depth written (8/16), capped to what the format stores on apply.</summary>
    Public Property BitDepth As Integer = 0

    ' Watermarks - empty string = off
    ''' <summary>Text rendered on the image; empty = off.</summary>
    Public Property VisibleWatermark As String = ""
    ''' <summary>Text stamped into the EXIF copyright/artist and IPTC tags; empty = off.</summary>
    Public Property InvisibleWatermark As String = ""

    ''' <summary>The look stored in the registry by the GUI.</summary>
    Public Shared Function FromRegistry(Reg As SystemRegistry) As ConversionSettings
        Dim S As New ConversionSettings()

        ' A missing or out-of-range index keeps the ".jpg" default.
        Dim FmtIdx As Integer = Reg.IntValue("OutputFormat", -1)
        If FmtIdx >= 0 AndAlso FmtIdx < Frame.OutputFormats.Length Then
            S.OutputExtension = Frame.ExtensionOf(Frame.OutputFormats(FmtIdx))
        End If

        Dim LoadedAspect As String = Reg.Value("AspectRatio")
        ' An empty saved aspect keeps "Free ratio".
        If LoadedAspect <> "" Then S.Aspect = LoadedAspect
        S.Width = Clamp(Reg.IntValue("FixedWidth", 0), 0, MaxDimension)
        S.Height = Clamp(Reg.IntValue("FixedHeight", 0), 0, MaxDimension)
        ' The registry stores Fit, so Fill is its inverse.
        S.Fill = Not Reg.BoolValue("Fit", False)
        ' Runs before the saved offsets are read, so the orientation preset is only the fallback
        ' when the offsets below do not parse.
        S.SetCropOrientation(CType(Reg.IntValue("Orientation", 4), Orientations))

        Dim CropX As Double, CropY As Double
        ' Both offsets must parse, or neither replaces the orientation preset. Invariant culture
        ' keeps "0.25" readable whatever the machine's locale.
        If Double.TryParse(Reg.Value("CropOffsetX"), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, CropX) AndAlso
           Double.TryParse(Reg.Value("CropOffsetY"), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, CropY) Then
            S.CropOffsetX = Math.Max(0.0, Math.Min(1.0, CropX))
            S.CropOffsetY = Math.Max(0.0, Math.Min(1.0, CropY))
        End If

        S.Quality = Clamp(Reg.IntValue("Quality", 85), 10, 100)

        S.Hue = Clamp(Reg.IntValue("Hue", 0), -180, 180)
        S.Saturation = Clamp(Reg.IntValue("Saturation", 0), -180, 180)
        S.Grayscale = Reg.BoolValue("Grayscale", False)
        ' Same folding as the console: the saved slider at -180 becomes the Grayscale flag and
        ' saturation 0, so later code sees one representation.
        If S.Saturation = -180 Then
            S.Grayscale = True
            S.Saturation = 0
        End If

        If Reg.BoolValue("WatermarkVisibleEnabled", False) Then S.VisibleWatermark = Reg.Value("WatermarkVisible")
        If Reg.BoolValue("WatermarkInvisibleEnabled", False) Then S.InvisibleWatermark = Reg.Value("WatermarkInvisible")

        Return S
    End Function

    ''' <summary>Override the settings with the look switches from the command line; an absent switch keeps the
    ''' loaded setting.</summary>
    ''' <exception cref="ArgumentException">A switch named a value Aspecta cannot write, so the batch stops before
    ''' converting anything.</exception>
    Public Sub ApplyArgs(Args As CommandLineArgs)
        If Args.Has("Format") Then
            Dim Ext As String = NormalizeExtension(Args.Value("Format", Nothing))
            If Ext Is Nothing Then Throw New ArgumentException($"Unsupported output format '{Args.Value("Format", Nothing)}'. Use one of: {String.Join(", ", SupportedExtensions())}")
            OutputExtension = Ext
        End If

        If Args.Has("Quality") Then Quality = Clamp(IntArg(Args, "Quality"), 10, 100)

        If Args.Has("Aspect") Then
            Aspect = Frame.MatchAspect(Args.Value("Aspect", Nothing))
            ' The check runs on the value MatchAspect returned, while the message quotes what the
            ' user typed.
            If Not IsKnownAspect(Aspect) Then Throw New ArgumentException(
                $"Unknown -Aspect value '{Args.Value("Aspect", Nothing)}'; expected W:H, a pixel size such as 1920x1080, a platform preset name, or ""Free ratio""")
        End If

        ' Either switch resets both dimensions, and an absent one becomes 0 (free in that
        ' direction). Placed after -Aspect, so a size overrides it.
        If Args.Has("Width") OrElse Args.Has("Height") Then
            Width = Clamp(If(Args.Has("Width"), IntArg(Args, "Width"), 0), 0, MaxDimension)
            Height = Clamp(If(Args.Has("Height"), IntArg(Args, "Height"), 0), 0, MaxDimension)
            ' Both 0 keeps the previous Aspect, since a Fixed Size with no dimension leaves the
            ' image untouched.
            If Width > 0 OrElse Height > 0 Then Aspect = "Fixed Size"
        End If

        If Args.Has("Mode") Then
            Select Case Args.Value("Mode", Nothing).Trim().ToLowerInvariant()
                Case "fill" : Fill = True
                Case "fit" : Fill = False
                Case Else : Throw New ArgumentException($"Unknown -Mode value '{Args.Value("Mode", Nothing)}'; expected Fit or Fill")
            End Select
        End If

        If Args.Has("Orientation") Then
            Dim O As Orientations
            If [Enum].TryParse(Args.Value("Orientation", Nothing), True, O) Then
                SetCropOrientation(O)
            Else
                Throw New ArgumentException(
                    $"Unknown -Orientation value '{Args.Value("Orientation", Nothing)}'; expected TopLeft, TopCenter, TopRight, MiddleLeft, Center, MiddleRight, BottomLeft, BottomCenter or BottomRight")
            End If
        End If

        If Args.Has("Hue") Then Hue = Clamp(IntArg(Args, "Hue"), -180, 180)

        If Args.Has("Saturation") Then
            Saturation = Clamp(IntArg(Args, "Saturation"), -180, 180)
            ' An explicit Saturation retires a Grayscale flag inherited from the registry -
            ' unless the command line asserts it again below
            If Not Args.Has("Grayscale") Then Grayscale = False
            If Saturation = -180 Then Saturation = 0 : If Not Args.Has("Grayscale") Then Grayscale = True
        End If

        ' Must stay after the Saturation block so an explicit -Grayscale=False can undo the flag
        ' that saturation -180 set.
        If Args.Has("Grayscale") Then Grayscale = Args.BoolValue("Grayscale", True)
        ' 24 and 32 are accepted and stored as 8, and any other value throws.
        If Args.Has("BitDepth") Then BitDepth = ParseBitDepth(IntArg(Args, "BitDepth"))

        If Args.Has("Watermark") Then VisibleWatermark = Args.Value("Watermark", Nothing)
        If Args.Has("InvisibleWatermark") Then InvisibleWatermark = Args.Value("InvisibleWatermark", Nothing)
    End Sub

    ''' <summary>Sets the crop offsets to the preset matching the designer.</summary>
    Public Sub SetCropOrientation(O As Orientations)
        Dim X As Double = 0.5, Y As Double = 0.5
        ' An orientation value with no matching Case, for example a number accepted by
        ' Enum.TryParse, leaves these 0.5/0.5 centre defaults.
        OrientationOffsets(O, X, Y)
        CropOffsetX = X : CropOffsetY = Y
    End Sub

    ''' <summary>Maps an orientation to the pair of crop offsets.</summary>
    Public Shared Sub OrientationOffsets(O As Orientations, ByRef X As Double, ByRef Y As Double)
        Select Case O
            Case Orientations.TopLeft : X = 0.0 : Y = 0.0
            Case Orientations.TopCenter : X = 0.5 : Y = 0.0
            Case Orientations.TopRight : X = 1.0 : Y = 0.0
            Case Orientations.MiddleLeft : X = 0.0 : Y = 0.5
            Case Orientations.Center : X = 0.5 : Y = 0.5
            Case Orientations.MiddleRight : X = 1.0 : Y = 0.5
            Case Orientations.BottomLeft : X = 0.0 : Y = 1.0
            Case Orientations.BottomCenter : X = 0.5 : Y = 1.0
            Case Orientations.BottomRight : X = 1.0 : Y = 1.0
        End Select
    End Sub

    ''' <summary>The inspector variables - crop/resize, chroma, grayscale.</summary>
    Public Sub ApplyLook(Img As MagickImage, Optional Log As Action(Of String) = Nothing)
        ' Resize and/or crop
        ApplyCropResize(Img, Log)

        ' Modulate: Brightness, Saturation, Hue - saturation clamps at the grayscale stop
        Dim ChromaPct As Double = ModulatePercent(If(Grayscale, -180, Saturation))
        Dim HuePct As Double = ModulatePercent(Hue)
        ' One slider step is 200/360 = 0.56%, so values -1, 0 and 1 skip Modulate entirely.
        ' Grayscale passes -180, which gives 0% and always modulates.
        If Math.Abs(ChromaPct - 100.0) > 1.0 OrElse Math.Abs(HuePct - 100.0) > 1.0 Then
            Img.Modulate(New ImageMagick.Percentage(100), New ImageMagick.Percentage(ChromaPct), New ImageMagick.Percentage(HuePct))
            ' The grayscale case is logged by its own line below, not as a saturation value.
            If Not Grayscale AndAlso Log IsNot Nothing Then Log($"  Saturation {Saturation:+#;-#;0}, hue {Hue:+#;-#;0}")
        End If

        ' Grayscale
        If Grayscale Then
            Img.Grayscale()
            If Log IsNot Nothing Then Log("  Grayscale")
        End If
    End Sub

    ''' <summary>The complete look: the inspector variables, then quality and bit depth, then watermarks.</summary>
    ''' <returns><c>True</c> if the requested bit depth was capped to what the source and the format can store.</returns>
    Public Function ApplyAll(Img As MagickImage, Optional Log As Action(Of String) = Nothing) As Boolean
        ApplyLook(Img, Log)
        Img.Quality = CUInt(Quality)

        Dim SrcDepth As Integer = CInt(Img.Depth)
        Dim FmtMax As Integer = MaxBitDepthFor(OutputExtension)
        Dim EffectiveMax As Integer = Math.Min(SrcDepth, FmtMax)
        ' BitDepth 0 never counts as lossy. A request above either the source depth or the format
        ' limit does.
        Dim Lossy As Boolean = BitDepth > EffectiveMax
        ' The source reason is reported first when the request exceeds both limits.
        If Lossy AndAlso Log IsNot Nothing Then Log(If(BitDepth > SrcDepth, $"  Bit depth capped: requested {BitDepth}, source is {SrcDepth}", $"  Bit depth capped: {If(OutputExtension, "").TrimStart("."c).ToUpperInvariant()} stores {FmtMax} bits per channel"))
        ' Depth is only ever lowered. Example: 16 requested, 16-bit source, ".jpg" gives Target 8
        ' and Lossy True. 0 requested, 16-bit source, ".png" gives Target 16 and no change.
        Dim Target As Integer = If(BitDepth > 0, Math.Min(BitDepth, EffectiveMax), EffectiveMax)
        If Target > 0 AndAlso Target < SrcDepth Then Img.Depth = CUInt(Target)

        ApplyWatermarks(Img, Log)
        Return Lossy
    End Function

    ''' <summary>Maps a slider value (-180..180) onto ImageMagick's percentage modulation (0..200%, neutral at 100%).</summary>
    Public Shared Function ModulatePercent(SliderValue As Integer) As Double
        ' Example: -180 gives 0%, 0 gives 100%, 90 gives 150%, and 180 gives 200%.
        Return (SliderValue + 180) / 360.0 * 200.0
    End Function

    Private Sub ApplyCropResize(Img As MagickImage, Log As Action(Of String))
        Dim TargetW As Integer = 0, TargetH As Integer = 0
        If Not ResolveTarget(Img, TargetW, TargetH, Log) Then Return

        If TargetW > 0 AndAlso TargetH > 0 Then
            If Fill Then
                ' Resize so that the target size is fully covered, then crop to it
                Img.Resize(New MagickGeometry(CUInt(TargetW), CUInt(TargetH)) With {.IgnoreAspectRatio = False, .FillArea = True})
                ' The Fill resize leaves at least the target size, so the slack is never negative.
                ' Offsets 0..1 place the crop inside it. Example: 1500x1000 to 1000x1000 at 0.5
                ' gives X = 250.
                Dim X As Integer = CInt((CInt(Img.Width) - TargetW) * CropOffsetX)
                Dim Y As Integer = CInt((CInt(Img.Height) - TargetH) * CropOffsetY)
                Img.Crop(New MagickGeometry(X, Y, CUInt(TargetW), CUInt(TargetH)))
                ' Clears the page offset that Crop leaves on the image, so the written file has no
                ' virtual canvas shift.
                Img.ResetPage()
            Else
                ' Fit: shrink until both dimensions fit, aspect ratio is kept
                Dim Factor As Double = Math.Min(CDbl(TargetW) / Img.Width, CDbl(TargetH) / Img.Height)
                ' Math.Max(1) keeps a thin image from rounding a side to 0 px.
                Dim W As UInteger = CUInt(Math.Max(1.0, Math.Round(Img.Width * Factor)))
                Dim H As UInteger = CUInt(Math.Max(1.0, Math.Round(Img.Height * Factor)))
                ' W and H already keep the aspect. Ignoring it stops ImageMagick from recomputing
                ' them.
                Img.Resize(New MagickGeometry(W, H) With {.IgnoreAspectRatio = True})
            End If
        Else
            If TargetW > 0 Then
                ' Only width fixed: height follows the source aspect. Example: 4000x3000 at width
                ' 1000 gives 1000x750.
                Img.Resize(CUInt(TargetW), CUInt(Math.Max(1.0, Math.Round(Img.Height * (CDbl(TargetW) / Img.Width)))))
            ElseIf TargetH > 0 Then
                Img.Resize(CUInt(Math.Max(1.0, Math.Round(Img.Width * (CDbl(TargetH) / Img.Height)))), CUInt(TargetH))
            End If
        End If

        If Log IsNot Nothing Then Log($"  Resized to {Img.Width}x{Img.Height} ({Aspect}, {If(Fill, "fill", "fit")})")
    End Sub

    ''' <summary>Turns Aspect into a Target size; <c>False</c> leaves the image alone.</summary>
    Private Function ResolveTarget(Img As MagickImage, ByRef TargetW As Integer, ByRef TargetH As Integer, Log As Action(Of String)) As Boolean
        Dim Sel As String = If(Aspect, "").Trim()

        ' "Current Aspect" is treated like "Free ratio": no crop or resize.
        If Sel = "" OrElse Sel = "Free ratio" OrElse Sel = "Current Aspect" Then
            ' Freely scalable
            Return False
        End If

        If Sel = "Fixed Size" Then
            ' One or both dimensions freely definable; <=0 means free in that direction
            TargetW = Clamp(Width, 0, MaxDimension)
            TargetH = Clamp(Height, 0, MaxDimension)
            ' Fixed Size with both dimensions 0 means no resize.
            Return TargetW > 0 OrElse TargetH > 0
        End If

        ' Pixel size ("WxH", "WxH px", as IsKnownAspect accepts it) or platform preset ("Name (WxH)")
        Dim RatW As Integer = 0, RatH As Integer = 0
        If Not TryParsePixelSize(Sel, RatW, RatH) Then
            ' Without parentheses the size stays 0x0, and the text falls through to the W:H ratio
            ' parse.
            ParsePlatformSize(Sel, RatW, RatH)
        End If
        If RatW > 0 AndAlso RatH > 0 Then
            ' Too little resolution for the preset: keep the image as is
            If Img.Width < RatW OrElse Img.Height < RatH Then
                If Log IsNot Nothing Then Log($"  Left at {Img.Width}x{Img.Height}: too small for {Sel}")
                Return False
            End If
            TargetW = RatW : TargetH = RatH
            Return True
        End If

        Dim Rw As Integer = 0, Rh As Integer = 0
        If TryParseRatio(Sel, Rw, Rh) Then
            SetRatioTarget(Img, Rw, Rh, TargetW, TargetH)
            ' An extreme ratio against the image can round one side down to 0
            If TargetW <= 0 OrElse TargetH <= 0 Then
                If Log IsNot Nothing Then Log($"  Left at {Img.Width}x{Img.Height}: {Sel} is too extreme for this image")
                Return False
            End If
            Return True
        End If

        Return False
    End Function


    ''' <summary>Whether the text names an aspect Aspecta resizes by: a preset, Fixed Size, a W:H
    ''' ratio or a WxH pixel size.</summary>
    Public Shared Function IsKnownAspect(Text As String) As Boolean
        Dim T As String = If(Text, "").Trim()
        Dim W As Integer = 0, H As Integer = 0
        If T = "Free ratio" OrElse T = "Current Aspect" OrElse T = "Fixed Size" OrElse Frame.AspectRatios.Contains(T) Then Return True
        Return TryParseRatio(T, W, H) OrElse TryParsePixelSize(T, W, H)
    End Function

    ''' <summary>Identified by "WxH" or "WxH px" (both positive); <c>False</c> for the rest.</summary>
    Public Shared Function TryParsePixelSize(Text As String, ByRef W As Integer, ByRef H As Integer) As Boolean
        Dim T As String = If(Text, "").Trim()
        ' Accepts "px" with or without a space before it.
        If T.EndsWith("px", StringComparison.OrdinalIgnoreCase) Then T = T.Substring(0, T.Length - 2).Trim()
        Dim P As String() = T.Split(New Char() {"x"c, "X"c}, StringSplitOptions.None)
        Return P.Length = 2 AndAlso Integer.TryParse(P(0), W) AndAlso Integer.TryParse(P(1), H) AndAlso W > 0 AndAlso H > 0
    End Function

    ''' <summary>Identified by "W:H" (both positive); <c>False</c> for the rest.</summary>
    Public Shared Function TryParseRatio(Text As String, ByRef RatioW As Integer, ByRef RatioH As Integer) As Boolean
        ' "16:9:1" splits into three parts and is rejected.
        Dim Parts As String() = If(Text, "").Split(":"c)
        Return Parts.Length = 2 AndAlso Integer.TryParse(Parts(0).Trim(), RatioW) AndAlso Integer.TryParse(Parts(1).Trim(), RatioH) AndAlso RatioW > 0 AndAlso RatioH > 0
    End Function

    Public Shared Sub ParsePlatformSize(Selection As String, ByRef TargetW As Integer, ByRef TargetH As Integer)
        ' "WHATSAPP (600x600)" -> 600, 600
        Dim O As Integer = Selection.LastIndexOf("("c)
        Dim C As Integer = Selection.LastIndexOf(")"c)
        If O >= 0 AndAlso C > O Then
            ' LastIndexOf makes a name containing earlier parentheses use the last group.
            Dim P As String() = Selection.Substring(O + 1, C - O - 1).Trim().Split(New Char() {"x"c, "X"c}, StringSplitOptions.None)
            If P.Length = 2 Then Integer.TryParse(P(0).Trim(), TargetW) : Integer.TryParse(P(1).Trim(), TargetH)
        End If
    End Sub

    ''' <summary>Determines the Target size for the Ratio: the largest that fits inside the image.</summary>
    Public Shared Sub SetRatioTarget(Img As MagickImage, RatioW As Integer, RatioH As Integer,
                                     ByRef TargetW As Integer, ByRef TargetH As Integer)
        Dim SrcAspect As Double = CDbl(Img.Width) / Img.Height
        Dim RatAspect As Double = CDbl(RatioW) / RatioH
        ' Picks the largest region of the ratio inside the image. Example: 4000x3000 at 16:9 gives
        ' 4000x2250.
        If SrcAspect > RatAspect Then
            TargetH = CInt(Img.Height)
            TargetW = CInt(TargetH * RatAspect)
        Else
            TargetW = CInt(Img.Width)
            TargetH = CInt(TargetW / RatAspect)
        End If
    End Sub

    Private Sub ApplyWatermarks(Img As MagickImage, Log As Action(Of String))
        If VisibleWatermark <> "" Then
            Img.Settings.Font = "Arial"
            ' Scales with the width, at least 12 pt. Example: 4000 px wide gives 100 pt, and 400
            ' px gives 12 pt.
            Img.Settings.FontPointsize = CDbl(Math.Max(12L, CLng(Img.Width) \ 40L))
            ' Translucent dark shadow first, then translucent white 2 px further from the
            ' bottom-right corner. Drawing the white second puts it on top.
            Img.Settings.FillColor = New MagickColor("#00000060")
            Img.Settings.StrokeColor = MagickColors.None
            Img.Annotate(VisibleWatermark, New MagickGeometry("+8+8"), Gravity.Southeast)
            Img.Settings.FillColor = New MagickColor("#FFFFFF80")
            Img.Annotate(VisibleWatermark, New MagickGeometry("+10+10"), Gravity.Southeast)
            If Log IsNot Nothing Then Log($"  Visible watermark: {VisibleWatermark}")
        End If

        ' Add the invisible watermarks: Exif + Iptc
        If InvisibleWatermark <> "" Then
            Dim Exif As IExifProfile = Img.GetExifProfile
            If Exif Is Nothing Then Exif = New ExifProfile
            Exif.SetValue(ExifTag.Copyright, InvisibleWatermark)
            Exif.SetValue(ExifTag.Artist, InvisibleWatermark)
            Img.SetProfile(Exif)
            Dim Iptc As IIptcProfile = Img.GetIptcProfile
            If Iptc Is Nothing Then Iptc = New IptcProfile
            Iptc.SetValue(IptcTag.CopyrightNotice, InvisibleWatermark)
            Img.SetProfile(Iptc)
            If Log IsNot Nothing Then Log($"  Invisible watermark: {InvisibleWatermark}")
        End If
    End Sub

#Region "Helper functions"

    ''' <summary>Maps an output format to its file extension; <c>Nothing</c> if the
    ''' format is not one Aspecta writes.</summary>
    Public Shared Function NormalizeExtension(Format As String) As String
        Dim F As String = If(Format, "").Trim().ToLowerInvariant().TrimStart("."c)
        Select Case F
            Case "jpeg", "jpe", "jfif" : F = "jpg"
            Case "tiff" : F = "tif"
            Case "jpeg2000", "j2k" : F = "jp2"
        End Select
        If F = "" Then Return Nothing
        Dim Extension As String = "." & F
        ' Only extensions derived from Frame.OutputFormats pass, so aliases map to those spellings
        ' first.
        If Not SupportedExtensions().Contains(Extension) Then Return Nothing
        Return Extension
    End Function

    ''' <summary>The highest bit depth per channel the format stores.</summary>
    Public Shared Function MaxBitDepthFor(Extension As String) As Integer
        ' Unsupported or unknown extensions fall to 8. Aliases count, so ".tiff" gives 16.
        Select Case NormalizeExtension(Extension)
            Case ".png", ".tif", ".jp2"
                Return 16
            Case Else
                Return 8
        End Select
    End Function

    ''' <summary>Validates a bit depth Aspecta actually writes - 8, 16, 24 (direct
    ''' color) and 32 (with alpha), as the GUI splits it - and reduces the latter two
    ''' to what the channel capacity stores; other values are an error.</summary>
    Public Shared Function ParseBitDepth(Value As Integer) As Integer
        Select Case Value
            ' 24 and 32 are totals over three or four channels, which is 8 per channel.
            Case 8, 24, 32 : Return 8
            Case 16 : Return 16
            Case Else : Throw New ArgumentException($"-BitDepth={Value} is not a depth Aspecta writes; use 8 or 16 (bits per channel)")
        End Select
    End Function

    Public Shared Function SupportedExtensions() As String()
        Return Frame.OutputFormats.Select(Function(Entry) Frame.ExtensionOf(Entry)).ToArray()
    End Function

    Private Shared Function Clamp(V As Integer, Min As Integer, Max As Integer) As Integer
        Return Math.Max(Min, Math.Min(Max, V))
    End Function

    Private Shared Function IntArg(Args As CommandLineArgs, Key As String) As Integer
        Dim T As String = If(Args.Value(Key, Nothing), "").Trim()
        Dim V As Integer
        If Integer.TryParse(T, V) Then Return V
        ' A switch given without a value reads as "True", hence the hint to add one.
        If T = "True" Then Throw New ArgumentException($"-{Key} needs a value, for example -{Key}=85")
        Throw New ArgumentException($"-{Key} needs a whole number, not '{T}'")
    End Function

#End Region

End Class
