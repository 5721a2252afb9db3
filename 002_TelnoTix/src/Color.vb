Imports System.Globalization

''' <summary>
''' Represents a color in the HSL color space: Hue (H, in degrees 0..360),
''' Saturation (S, 0..1), Lightness (L, 0..1).
''' </summary>
Public Structure HslColor
    ''' <summary>
    ''' Fields are ReadOnly, so changing a color means building a new HslColor through the
    ''' constructor below.
    ''' </summary>
    Public ReadOnly H As Double
    Public ReadOnly S As Double
    Public ReadOnly L As Double

    Public Sub New(hue As Double, sat As Double, light As Double)
        H = ColorMath.NormalizeHue(hue)
        S = ColorMath.Clamp01(sat)
        L = ColorMath.Clamp01(light)
    End Sub

    Public Overrides Function ToString() As String
        ' Interpolation formats with the current culture, so the decimal separator varies by
        ' locale.
        Return $"HSL(H={H:0.##}°, S={S:0.###}, L={L:0.###})"
    End Function
End Structure

''' <summary>
''' Represents a color in the HSV (also known as HSB) color space:
''' Hue (H, in degrees 0..360), Saturation (S, 0..1), Value (V, 0..1).
''' </summary>
Public Structure HsvColor
    Public ReadOnly H As Double
    Public ReadOnly S As Double
    Public ReadOnly V As Double

    Public Sub New(hue As Double, sat As Double, value As Double)
        H = ColorMath.NormalizeHue(hue)
        S = ColorMath.Clamp01(sat)
        V = ColorMath.Clamp01(value)
    End Sub

    Public Overrides Function ToString() As String
        Return $"HSV(H={H:0.##}°, S={S:0.###}, V={V:0.###})"
    End Function
End Structure

''' <summary>
''' Represents a color in the human-perception <c>HCL</c> (also known as
''' <c>LCH(ab)</c>-derived) color space: Hue (H, in degrees 0..360), Chroma
''' (C, roughly 0..180; depends on the hue), Luminance (L, 0..100). HCL aims
''' to be a more perceptually even variant of HSL: changing one coordinate
''' changes how the color is perceived in a more linear way.
''' </summary>
''' <remarks>
''' HCL is implemented as a cylindrical projection of the CIE L*a*b* Lab space
''' (here in its simplified "perceptual" form, i.e. CIE L*C*h on the sRGB D65
''' white point): C = Sqrt(a^2 + b^2), H = Atan2(b, a). Luminance given here
''' is the perceptual CIE L* (lightness), normalized to 0..100.
''' </remarks>
Public Structure HclColor
    Public ReadOnly H As Double
    Public ReadOnly C As Double
    Public ReadOnly L As Double

    Public Sub New(hue As Double, chroma As Double, lightness As Double)
        H = ColorMath.NormalizeHue(hue)
        ' Chroma has only a floor because its ceiling depends on the hue. Lightness is held to
        ' 0..100.
        C = Math.Max(0.0, chroma)
        L = Math.Max(0.0, Math.Min(100.0, lightness))
    End Sub

    Public Overrides Function ToString() As String
        Return $"HCL(H={H:0.##}°, C={C:0.###}, L={L:0.###})"
    End Function
End Structure

''' <summary>
''' Advanced color algorithms for <see cref="Color"/>: conversions between
''' color spaces (HSL, HSV, HCL), lightening, darkening, hue rotation,
''' saturation adjustment, alpha composition, blending, inversion,
''' grayscale, contrast/luminance and hex parsing helpers.
''' </summary>
Public Module SuperColors

    ' -------------------------------------------------------------------------
    ' Color space conversions
    ' -------------------------------------------------------------------------

    ''' <summary>
    ''' Converts a sRGB <see cref="Color"/> into its <see cref="HslColor"/>
    ''' (HSL) representation.
    ''' </summary>
    Public Function ToHSL(c As Color) As HslColor
        Dim h As Double, s As Double, l As Double
        ColorMath.RgbToHsl(c, h, s, l)
        Return New HslColor(h, s, l)
    End Function

    ''' <summary>
    ''' Converts a sRGB <see cref="Color"/> into its <see cref="HsvColor"/>
    ''' (HSV/HSB) representation.
    ''' </summary>
    Public Function ToHSV(c As Color) As HsvColor
        Dim h As Double, s As Double, v As Double
        ColorMath.RgbToHsv(c, h, s, v)
        Return New HsvColor(h, s, v)
    End Function

    ''' <summary>
    ''' Converts a sRGB <see cref="Color"/> into its <see cref="HclColor"/>
    ''' (HCL) representation.
    ''' </summary>
    ''' <remarks>
    ''' HCL is the polar form of the CIE L*a*b* (Lab) color space: the Lab
    ''' color space is built on top of the human-visual response (see
    ''' <see cref="ColorMath.RgbToLch"/>) and tries to be uniform in
    ''' perceived color difference (CIE76 Delta-E). Mapping to polar
    ''' coordinates:
    ''' <list type="bullet">
    ''' <item><b>L</b>: CIE perceptual lightness, 0..100 (L* of Lab).</item>
    ''' <item><b>C</b>: chroma, the "colorfulness" of the color: Sqrt(a^2+b^2).</item>
    ''' <item><b>H</b>: hue, in degrees 0..360: Atan2(b, a).</item>
    ''' </list>
    ''' </remarks>
    Public Function ToHCL(c As Color) As HclColor
        ' RgbToLch returns L, C, H, while HclColor takes hue first, hence the reordering.
        Dim lch = ColorMath.RgbToLch(c) ' (L, C, H)
        Return New HclColor(lch.H, lch.C, lch.L)
    End Function

    ''' <summary>
    ''' Creates a sRGB <see cref="Color"/> from an <see cref="HslColor"/>.
    ''' </summary>
    Public Function FromHSL(hsl As HslColor, Optional alpha As Integer? = Nothing) As Color
        ' An omitted alpha means opaque 255. Color.FromArgb throws for any component outside
        ' 0..255, so a given alpha goes through ClampByte.
        Dim a As Integer = If(alpha.HasValue, ColorMath.ClampByte(alpha.Value), 255)
        Dim rgb = ColorMath.HslToRgb(hsl.H, hsl.S, hsl.L)
        Return Color.FromArgb(a, rgb.R, rgb.G, rgb.B)
    End Function

    ''' <summary>
    ''' Creates a sRGB <see cref="Color"/> from an <see cref="HsvColor"/>.
    ''' </summary>
    Public Function FromHSV(hsv As HsvColor, Optional alpha As Integer? = Nothing) As Color
        Dim a As Integer = If(alpha.HasValue, ColorMath.ClampByte(alpha.Value), 255)
        Dim rgb = ColorMath.HsvToRgb(hsv.H, hsv.S, hsv.V)
        Return Color.FromArgb(a, rgb.R, rgb.G, rgb.B)
    End Function

    ''' <summary>
    ''' Creates a sRGB <see cref="Color"/> from an <see cref="HclColor"/>.
    ''' </summary>
    ''' <remarks>
    ''' Mirror of <see cref="ToHCL"/>: converts polar coordinates back to the
    ''' orthonormal Lab space and then to RGB (see
    ''' <see cref="ColorMath.LchToRgb"/>).
    ''' </remarks>
    Public Function FromHCL(hcl As HclColor, Optional alpha As Integer? = Nothing) As Color
        Dim a As Integer = If(alpha.HasValue, ColorMath.ClampByte(alpha.Value), 255)
        ' LchToRgb takes L, C, H, the reverse of the HclColor constructor's order.
        Dim rgb = ColorMath.LchToRgb(hcl.L, hcl.C, hcl.H)
        Return Color.FromArgb(a, rgb.R, rgb.G, rgb.B)
    End Function

    ' -------------------------------------------------------------------------
    ' Adjusting color
    ' -------------------------------------------------------------------------

    ''' <summary>
    ''' Adjusts this color's lightness. Below 50% the color is lightened
    ''' towards white (0% = white), above 50% it is darkened towards black
    ''' (100% = black); 50% leaves it unchanged.
    ''' </summary>
    Public Function Adjust(c As Color, percent As Double) As Color
        ' Mapping of percent onto the HSL lightness:
        ' 0%   = Pure White
        ' 50%  = Natural (unchanged)
        ' 100% = Pure Black
        Dim h As Double, s As Double, l As Double
        ColorMath.RgbToHsl(c, h, s, l)

        ' percent is meant as 0..100. Values outside that give a lightness beyond 0..1, which is
        ' clamped before conversion.
        Dim amount As Double = percent / 100.0 ' [0, 1] percentage,
        Dim adjusted As Double
        If amount < 0.5 Then
            ' [0 .. 50%)  => [White .. HSL Color]
            Dim fraction As Double = amount / 0.5 ' [0 .. 1)
            ' For example, L 0.4 at 25% gives 0.4 + 0.6 * 0.5 = 0.7.
            adjusted = l + (1 - l) * (1 - fraction)
        ElseIf amount > 0.5 Then
            ' (50% ... 100%] => [HSL Color .. Black]
            Dim fraction As Double = (amount - 0.5) / 0.5  ' (0 .. 1]
            ' For example, L 0.4 at 75% gives 0.4 * 0.5 = 0.2.
            adjusted = l * (1 - fraction)
        Else ' 50% = unchanged (natural)
            adjusted = l
        End If
        Dim rgb = ColorMath.HslToRgb(h, s, ColorMath.Clamp01(adjusted))
        ' Hue and saturation pass through unchanged, and the original alpha is kept.
        Return Color.FromArgb(c.A, rgb.R, rgb.G, rgb.B)
    End Function
    ''' <summary>
    ''' Lightens the color by moving its L (luminance) component in the HSL
    ''' space towards 1 (white). <paramref name="amount"/> is a fraction in
    ''' the range [0..1]: 0 leaves the color unchanged, 1 returns white.
    ''' </summary>
    Public Function Lighten(c As Color, amount As Double) As Color
        Dim hsl = ToHSL(c)
        ' Moves a fraction of the remaining distance to white: L 0.4 with amount 0.5 gives 0.7.
        Dim newL As Double = hsl.L + (1 - hsl.L) * ColorMath.Clamp01(amount)
        Return FromHSL(New HslColor(hsl.H, hsl.S, newL), c.A)
    End Function

    ''' <summary>
    ''' Darkens the color by moving its L (luminance) component in the HSL
    ''' space towards 0 (black). <paramref name="amount"/> is a fraction in
    ''' the range [0..1]: 0 leaves the color unchanged, 1 returns black.
    ''' </summary>
    Public Function Darken(c As Color, amount As Double) As Color
        Dim hsl = ToHSL(c)
        ' Scales L towards zero: L 0.4 with amount 0.5 gives 0.2.
        Dim newL As Double = hsl.L * (1 - ColorMath.Clamp01(amount))
        Return FromHSL(New HslColor(hsl.H, hsl.S, newL), c.A)
    End Function

    ''' <summary>
    ''' Rotates the hue of the color by <paramref name="degrees"/> degrees
    ''' (positive = clockwise in the color wheel). Lightness and saturation
    ''' are unchanged.
    ''' </summary>
    Public Function RotateHue(c As Color, degrees As Double) As Color
        Dim hsl = ToHSL(c)
        ' The sum may fall outside 0..360, and wrapping it is left to the HslColor constructor.
        Return FromHSL(New HslColor(hsl.H + degrees, hsl.S, hsl.L), c.A)
    End Function


    ''' <summary>
    ''' Increases the saturation of the color by <paramref name="amount"/> in
    ''' the [0..1] range (HSL). A negative value desaturates the color.
    ''' </summary>
    Public Function Saturate(c As Color, amount As Double) As Color
        Dim hsl = ToHSL(c)
        ' amount itself is unchecked and only the sum is clamped, so any amount of 1 or more gives
        ' full saturation.
        Dim newS = ColorMath.Clamp01(hsl.S + amount)
        Return FromHSL(New HslColor(hsl.H, newS, hsl.L), c.A)
    End Function

    ''' <summary>
    ''' Decreases the saturation of the color by <paramref name="amount"/> in
    ''' the [0..1] range (HSL). This is the mirrored operation of
    ''' <see cref="Saturate"/>.
    ''' </summary>
    Public Function Desaturate(c As Color, amount As Double) As Color
        ' Abs makes the sign of amount irrelevant, so both signs desaturate.
        Return Saturate(c, -Math.Abs(amount))
    End Function

    ''' <summary>
    ''' Sets the alpha (opacity) channel of the color, clamping it to [0..255].
    ''' </summary>
    Public Function WithAlpha(c As Color, alpha As Integer) As Color
        Return Color.FromArgb(ColorMath.ClampByte(alpha), c.R, c.G, c.B)
    End Function

    ''' <summary>
    ''' Linearly interpolates between two colors in the RGB (including alpha)
    ''' space. <paramref name="t"/>=0 returns this color, <paramref name="t"/>=1
    ''' returns <paramref name="other"/>. Values outside [0..1] are clamped.
    ''' </summary>
    Public Function Blend(c As Color, other As Color, t As Double) As Color
        Dim f As Double = ColorMath.Clamp01(t)
        ' Widening to Integer before subtracting keeps the difference signed, which Byte
        ' arithmetic cannot hold. CInt rounds half to even: 0 to 255 at t 0.5 gives 127.5, stored
        ' as 128.
        Dim a As Integer = CInt(c.A + (CInt(other.A) - CInt(c.A)) * f)
        Dim r As Integer = CInt(c.R + (CInt(other.R) - CInt(c.R)) * f)
        Dim g As Integer = CInt(c.G + (CInt(other.G) - CInt(c.G)) * f)
        Dim b As Integer = CInt(c.B + (CInt(other.B) - CInt(c.B)) * f)
        Return Color.FromArgb(ColorMath.ClampByte(a),
                              ColorMath.ClampByte(r),
                              ColorMath.ClampByte(g),
                              ColorMath.ClampByte(b))
    End Function

    ''' <summary>
    ''' Returns the inverted (negative) color: each RGB component is
    ''' subtracted from 255. Alpha is preserved.
    ''' </summary>
    Public Function Invert(c As Color) As Color
        ' 255 minus a byte stays within 0..255, so no clamping is needed.
        Return Color.FromArgb(c.A, 255 - c.R, 255 - c.G, 255 - c.B)
    End Function

    ''' <summary>
    ''' Converts the color to grayscale using the Rec. 709/sRGB luminance
    ''' weights (ITU-R BT.709): Y = 0.2126*R + 0.7152*G + 0.0722*B. The
    ''' resulting color is gray (R=G=B=Y) with the same alpha.
    ''' </summary>
    Public Function ToGrayscale(c As Color) As Color
        ' The weights act on the gamma-encoded bytes, unlike RelativeLuminance, so this gray need
        ' not match WCAG luminance. Pure green gives 0.7152 * 255, stored as 182.
        Dim luma As Integer = ColorMath.ClampByte(
            CInt(0.2126 * c.R + 0.7152 * c.G + 0.0722 * c.B))
        Return Color.FromArgb(c.A, luma, luma, luma)
    End Function

    ' -------------------------------------------------------------------------
    ' Contrast and luminance helpers (WCAG)
    ' -------------------------------------------------------------------------

    ''' <summary>
    ''' Perceived relative luminance of the color in the [0..1] range
    ''' (0 = black, 1 = white), using the sRGB WCAG formulation
    ''' (0.2126*R + 0.7152*G + 0.0722*B after linearization of the gamma
    ''' component).
    ''' </summary>
    Public Function RelativeLuminance(c As Color) As Double
        Return ColorMath.RelativeLuminance(c)
    End Function

    ''' <summary>
    ''' Contrast ratio between this color and <paramref name="other"/>
    ''' according to the WCAG definition: (Llight + 0.05) / (Ldark + 0.05),
    ''' where L is the relative luminance. Range [1..21].
    ''' </summary>
    Public Function ContrastRatio(c As Color, other As Color) As Double
        Dim l1 = RelativeLuminance(c)
        Dim l2 = RelativeLuminance(other)
        Dim hi = Math.Max(l1, l2)
        Dim lo = Math.Min(l1, l2)
        ' The 0.05 offset keeps the divisor above zero. Black against white gives 1.05 / 0.05 =
        ' 21, and a color against itself gives 1. Argument order does not matter.
        Return (hi + 0.05) / (lo + 0.05)
    End Function

    ''' <summary>
    ''' Returns, among <paramref name="dark"/> (default Black) and
    ''' <paramref name="light"/> (default White), the color with the best
    ''' contrast ratio against <paramref name="background"/>. Useful to
    ''' choose a legible foreground color for a certain background.
    ''' </summary>
    Public Function BestForeground(background As Color,
                                   Optional dark As Color? = Nothing,
                                   Optional light As Color? = Nothing) As Color
        Dim dkArg = If(dark, Color.Black)
        Dim ltArg = If(light, Color.White)
        Dim dk = ContrastRatio(background, dkArg)
        Dim lt = ContrastRatio(background, ltArg)
        ' On a tie the dark color wins.
        Return If(dk >= lt, dkArg, ltArg)
    End Function

    ''' <summary>
    ''' Serializes the color to hex string in the form <c>#RRGGBB</c> (or
    ''' <c>#AARRGGBB</c> if <paramref name="includeAlpha"/> is <c>True</c>).
    ''' </summary>
    Public Function ToHex(c As Color, Optional includeAlpha As Boolean = False) As String
        If includeAlpha Then
            ' Alpha comes first, the same order FromHex reads for eight digits, so the output
            ' parses back.
            Return $"#{c.A:X2}{c.R:X2}{c.G:X2}{c.B:X2}"
        Else
            Return $"#{c.R:X2}{c.G:X2}{c.B:X2}"
        End If
    End Function

    ''' <summary>
    ''' Parses a color from a hex string. Accepts <c>#RGB</c>, <c>#RRGGBB</c>
    ''' and <c>#AARRGGBB</c> (the leading <c>#</c> is optional).
    ''' </summary>
    Public Function FromHex(hex As String) As Color
        If hex Is Nothing Then Throw New ArgumentNullException(NameOf(hex))
        Dim s As String = hex.Trim()
        ' Whitespace is trimmed first, and only one leading # is removed.
        If s.StartsWith("#"c) Then s = s.Substring(1)
        Dim a As Integer, r As Integer, g As Integer, b As Integer
        If s.Length = 3 Then
            ' Short form: each hex digit is repeated
            r = Convert.ToInt32(New String(s(0), 2), 16)
            g = Convert.ToInt32(New String(s(1), 2), 16)
            b = Convert.ToInt32(New String(s(2), 2), 16)
            a = 255
        ElseIf s.Length = 6 Then
            ' Long form: RRGGBB
            r = Integer.Parse(s.Substring(0, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture)
            g = Integer.Parse(s.Substring(2, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture)
            b = Integer.Parse(s.Substring(4, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture)
            a = 255
        ElseIf s.Length = 8 Then
            ' Very long form: AARRGGBB
            a = Integer.Parse(s.Substring(0, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture)
            r = Integer.Parse(s.Substring(2, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture)
            g = Integer.Parse(s.Substring(4, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture)
            b = Integer.Parse(s.Substring(6, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture)
        Else
            Throw New FormatException(
                "Invalid hex color. Expected RGB(3), RRGGBB(6), or AARRGGBB(8) hex digits.")
        End If
        Return Color.FromArgb(a, r, g, b)
    End Function

    ' -------------------------------------------------------------------------
    ' Accessibility (WCAG contrast)
    ' -------------------------------------------------------------------------

    ''' <summary>
    ''' Returns a version of <paramref name="textColor"/> guaranteed to reach
    ''' at least the WCAG contrast ratio <paramref name="minContrast"/>
    ''' against <paramref name="background"/>, or the best achievable one.
    ''' </summary>
    ''' <remarks>
    ''' Algorithm: first, if the text color has an alpha channel below 255, it
    ''' is first composited over the background (alpha-over) to have
    ''' an opaque reference point (WCAG computes the ratio on the effectively
    ''' rendered color). Then:
    ''' <list type="number">
    ''' <item>If the alpha-composited contrast ratio already meets
    ''' <paramref name="minContrast"/>, <paramref name="textColor"/> is returned
    ''' unchanged.</item>
    ''' <item>Otherwise a sequence of <paramref name="maxIterations"/>
    ''' lightness steps is tried, first in the direction away from the
    ''' background's luminance and then, if needed, in the opposite one,
    ''' keeping the original alpha and the candidate with the best contrast
    ''' against <paramref name="background"/>.</item>
    ''' <item>If no step reaches <paramref name="minContrast"/>, the best
    ''' result found among the two candidates Black and White (respecting
    ''' the original alpha) is returned, if it beats the steps tried.</item>
    ''' </list>
    ''' Typical thresholds: 4.5 for normal text (AA), 7.0 for large/bold text
    ''' (AAA), 3.0 for graphical elements/icons.
    ''' </remarks>
    ''' <param name="textColor">The desired text color.</param>
    ''' <param name="background">The background color under the text.</param>
    ''' <param name="minContrast">Minimum target contrast ratio (default 4.5).</param>
    ''' <param name="maxIterations">Max number of attempts for each direction (lighten/darken).</param>
    ''' <returns>The adjusted foreground color.</returns>
    Public Function MakeReadable(textColor As Color,
                                 background As Color,
                                 Optional minContrast As Double = 4.5,
                                 Optional maxIterations As Integer = 48) As Color
        ' The ratio can never be below 1, and requiring at least one iteration keeps stepSize
        ' finite.
        If minContrast < 1.0 Then minContrast = 1.0
        If maxIterations < 1 Then maxIterations = 1

        Dim origAlpha As Integer = textColor.A
        ' Opaque point of reference used for contrast evaluation (alpha-composite of textColor over background).
        Dim effective As Color =
            If(origAlpha = 255, textColor, CompositeOver(background, textColor))

        ' best starts as textColor itself, so an early return gives back the input with its own
        ' alpha, not the composite.
        Dim best As Color = textColor
        Dim bestContrast As Double = ContrastRatio(effective, background)
        If bestContrast >= minContrast Then Return textColor

        ' Exploration direction: if the background is lighter, darken the text;
        ' otherwise lighten it. A second pass in the opposite direction is attempted if necessary.
        Dim baseHsl As HslColor = ToHSL(textColor)
        Dim bgL As Double = RelativeLuminance(background)
        Dim effL As Double = RelativeLuminance(effective)
        ' The direction is judged on the composited color. With equal luminance the text is
        ' lightened.
        Dim direction As Integer = If(bgL > effL, -1, +1)
        ' With the default 48 iterations each step moves L by about 0.0208, so one pass can cross
        ' the whole 0..1 range.
        Dim stepSize As Double = 1.0 / maxIterations

        ' best and bestContrast are passed ByRef and are updated only when a candidate beats them.
        Call ImproveByShiftingLightness(baseHsl, origAlpha, background,
                                        minContrast, maxIterations, stepSize,
                                        direction, best, bestContrast)

        If bestContrast < minContrast Then
            ' The second pass starts again from the original lightness, not from where the first
            ' pass stopped.
            Call ImproveByShiftingLightness(baseHsl, origAlpha, background,
                                            minContrast, maxIterations, stepSize,
                                            -direction, best, bestContrast)
        End If

        ' If still insufficient, try the extremes
        ' (pure Black / pure White): the best achievable contrast color.
        If bestContrast < minContrast Then
            ' Keeping the original alpha means translucent text stays translucent, so these
            ' extremes may fall short of 21 once composited.
            Dim blackC = Color.FromArgb(origAlpha, Color.Black)
            Dim whiteC = Color.FromArgb(origAlpha, Color.White)
            Dim blackCont As Double = ContrastRatio(
                If(origAlpha = 255, blackC, CompositeOver(background, blackC)), background)
            Dim whiteCont As Double = ContrastRatio(
                If(origAlpha = 255, whiteC, CompositeOver(background, whiteC)), background)
            ' Black wins ties, and either extreme replaces best only when it is strictly better
            ' than the lightness steps.
            If blackCont >= whiteCont AndAlso blackCont > bestContrast Then
                best = blackC
                bestContrast = blackCont
            ElseIf whiteCont > bestContrast Then
                best = whiteC
                bestContrast = whiteCont
            End If
        End If

        ' The result may still be below minContrast when no candidate reaches it.
        Return best
    End Function

    ''' <summary>
    ''' Helper function of <see cref="MakeReadable"/>: walks in small steps
    ''' along the lightness axis of <paramref name="baseHsl"/> in the
    ''' direction <paramref name="direction"/> (+1 = lighten, -1 = darken),
    ''' updating <paramref name="best"/> / <paramref name="bestContrast"/>
    ''' whenever a color with better contrast against
    ''' <paramref name="background"/> is found. Stops as soon as
    ''' <paramref name="minContrast"/> is reached or when the lightness
    ''' reaches the physical limit (0 or 1).
    ''' </summary>
    Private Sub ImproveByShiftingLightness(baseHsl As HslColor,
                                           alpha As Integer,
                                           background As Color,
                                           minContrast As Double,
                                           maxIterations As Integer,
                                           stepSize As Double,
                                           direction As Integer,
                                           ByRef best As Color,
                                           ByRef bestContrast As Double)
        For i As Integer = 1 To maxIterations
            ' Each step is measured from the base lightness. For example, L 0.3 with step 0.0208,
            ' lightening at i = 10, gives about 0.508.
            Dim l As Double = ColorMath.Clamp01(baseHsl.L + direction * i * stepSize)
            Dim cand = FromHSL(New HslColor(baseHsl.H, baseHsl.S, l), alpha)
            Dim effective = If(alpha = 255, cand, CompositeOver(background, cand))
            Dim contrast As Double = ContrastRatio(effective, background)
            ' Requiring strictly greater contrast keeps the earlier candidate, the one closest to
            ' the original lightness, when contrasts tie.
            If contrast > bestContrast Then
                best = cand
                bestContrast = contrast
                If bestContrast >= minContrast Then Exit For
            End If
            ' Physical L limit reached (black or white): further attempts
            ' won't improve, interrupt the search.
            If l <= 0 OrElse l >= 1 Then Exit For
        Next
    End Sub

    ''' <summary>
    ''' Alpha Over (Porter-Duff "src over dst"): composites
    ''' <paramref name="foreground"/> over <paramref name="background"/>
    ''' (assumed opaque) returning the final opaque color.
    ''' </summary>
    Private Function CompositeOver(background As Color, foreground As Color) As Color
        ' The background's own alpha is ignored, and the result is always opaque. For example, red
        ' at alpha 128 over white gives G = 255 - 255 * 128 / 255 = 127.
        Dim a As Double = foreground.A / 255.0
        Dim r As Integer = CInt(background.R + (CInt(foreground.R) - CInt(background.R)) * a)
        Dim g As Integer = CInt(background.G + (CInt(foreground.G) - CInt(background.G)) * a)
        Dim b As Integer = CInt(background.B + (CInt(foreground.B) - CInt(background.B)) * a)
        r = ColorMath.ClampByte(r)
        g = ColorMath.ClampByte(g)
        b = ColorMath.ClampByte(b)
        Return Color.FromArgb(255, r, g, b)
    End Function

End Module
