' Converts System.Drawing colors between RGB and the HSL, HSV and LCh models, and computes
' relative luminance. RGB channels are first scaled to 0..1. The functions that return a Color
' wrap hue into [0,360), clamp the other inputs to 0..1 and clamp each final byte to 0..255. They
' build it with the three-argument FromArgb, so the result is opaque and alpha is never carried
' through. LCh goes through linear RGB, XYZ and Lab, using the sRGB gamma curve in each direction.
Imports System.Drawing

Friend Module ColorMath
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Function Clamp01(ByVal v As Double) As Double
        If v < 0 Then
            Return 0
        ElseIf v > 1 Then
            Return 1
        Else
            Return v
        End If
    End Function

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Function ClampByte(ByVal v As Integer) As Integer
        If v < 0 Then
            Return 0
        ElseIf v > 255 Then
            Return 255
        Else
            Return v
        End If
    End Function

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Function NormalizeHue(ByVal h As Double) As Double
        ' VB Mod keeps the dividend's sign, so -30 Mod 360 is -30; adding 360 gives 330, keeping
        ' every hue in [0,360).
        Dim r As Double = h Mod 360
        If r < 0 Then r += 360
        Return r
    End Function

    ''' <summary>
    ''' Returns hue in degrees [0,360) and saturation and lightness in 0..1.
    ''' </summary>
    Friend Sub RgbToHsl(ByVal c As Color, ByRef h As Double, ByRef s As Double, ByRef l As Double)
        Dim _r As Double = CDbl(c.R) / 255
        Dim _g As Double = CDbl(c.G) / 255
        Dim _b As Double = CDbl(c.B) / 255

        Dim maxV As Double = Math.Max(_r, Math.Max(_g, _b))
        Dim minV As Double = Math.Min(_r, Math.Min(_g, _b))
        Dim chroma As Double = maxV - minV

        l = (maxV + minV) / 2

        ' Grey has no hue; returning here also avoids dividing by a zero chroma below.
        If chroma = 0 Then
            s = 0
            h = 0
            Return
        End If

        ' Both denominators stay above zero once chroma is nonzero, because max+min is then
        ' between 0 and 2 exclusive.
        If l < 0.5 Then
            s = chroma / (maxV + minV)
        Else
            s = chroma / (2 - maxV - minV)
        End If

        Dim _hueFlat As Double
        ' The largest channel picks the 60-degree sector, with red winning ties; for (1, 0, 0.5)
        ' this gives (0-0.5)/1 = -0.5, times 60 is -30, wrapped to 330.
        If maxV = _r Then
            _hueFlat = (_g - _b) / chroma
        ElseIf maxV = _g Then
            _hueFlat = 2 + (_b - _r) / chroma
        Else
            _hueFlat = 4 + (_r - _g) / chroma
        End If

        _hueFlat *= 60
        If _hueFlat < 0 Then _hueFlat += 360

        h = _hueFlat
    End Sub

    Friend Function HslToRgb(ByVal h As Double, ByVal s As Double, ByVal l As Double) As Color
        Dim _h As Double = NormalizeHue(h)
        Dim _s As Double = Clamp01(s)
        Dim _l As Double = Clamp01(l)

        Dim _r As Double, _g As Double, _b As Double

        ' With zero saturation every channel equals lightness.
        If _s = 0 Then
            _r = _l : _g = _l : _b = _l
        Else
            ' t1 is the peak channel value and t2 the lowest; for l=0.5, s=1, t1 = 0.5+1-0.5 = 1
            ' and t2 = 0.
            Dim t1 As Double
            If _l < 0.5 Then
                t1 = _l * (1 + _s)
            Else
                t1 = _l + _s - _l * _s
            End If

            Dim t2 As Double = 2 * _l - t1
            Dim hk As Double = _h / 360

            ' Red and blue sample the same curve a third of a turn (120 degrees) either side of
            ' green; HueToRgb wraps the shifted position back into 0..1.
            _r = HueToRgb(t2, t1, hk + 1 / 3)
            _g = HueToRgb(t2, t1, hk)
            _b = HueToRgb(t2, t1, hk - 1 / 3)
        End If

        ' CInt rounds to the nearest integer, with ties going to the even value, rather than
        ' truncating.
        Return Color.FromArgb(ClampByte(CInt(_r * 255)),
                              ClampByte(CInt(_g * 255)),
                              ClampByte(CInt(_b * 255)))
    End Function

    ''' <summary>
    ''' Piecewise curve: it rises from p to q over the first sixth, holds q up to one half, falls
    ''' back to p by two thirds, then stays at p. One wrap suffices because t arrives between -1/3
    ''' and 4/3.
    ''' </summary>
    Private Function HueToRgb(ByVal p As Double, ByVal q As Double, ByVal t As Double) As Double
        If t < 0 Then t += 1
        If t > 1 Then t -= 1
        If t < 1 / 6 Then Return p + (q - p) * 6 * t
        If t < 1 / 2 Then Return q
        If t < 2 / 3 Then Return p + (q - p) * (2 / 3 - t) * 6
        Return p
    End Function

    Friend Sub RgbToHsv(ByVal c As Color, ByRef h As Double, ByRef s As Double, ByRef v As Double)
        Dim _r As Double = CDbl(c.R) / 255
        Dim _g As Double = CDbl(c.G) / 255
        Dim _b As Double = CDbl(c.B) / 255

        Dim maxV As Double = Math.Max(_r, Math.Max(_g, _b))
        Dim minV As Double = Math.Min(_r, Math.Min(_g, _b))
        Dim chroma As Double = maxV - minV

        v = maxV

        ' Black has no defined saturation; setting it to 0 here also prevents dividing by maxV =
        ' 0.
        If maxV = 0 Then
            s = 0 : h = 0 : Return
        End If
        s = chroma / maxV

        If chroma = 0 Then
            h = 0 : Return
        End If

        Dim _hueFlat As Double
        If maxV = _r Then
            _hueFlat = (_g - _b) / chroma
        ElseIf maxV = _g Then
            _hueFlat = 2 + (_b - _r) / chroma
        Else
            _hueFlat = 4 + (_r - _g) / chroma
        End If

        _hueFlat *= 60
        If _hueFlat < 0 Then _hueFlat += 360

        h = _hueFlat
    End Sub

    Friend Function HsvToRgb(ByVal h As Double, ByVal s As Double, ByVal v As Double) As Color
        Dim _h As Double = NormalizeHue(h)
        Dim _s As Double = Clamp01(s)
        Dim _v As Double = Clamp01(v)

        Dim chroma As Double = _v * _s
        ' x is the middle channel; at h=90, (90/60) Mod 2 = 1.5, so x = chroma*(1-0.5).
        Dim x As Double = chroma * (1 - Math.Abs((_h / 60) Mod 2 - 1))
        Dim m As Double = _v - chroma

        Dim _r As Double, _g As Double, _b As Double

        ' Because hue is below 360, the sector is 0..5 and Case Else covers sector 5.
        Select Case CInt(Math.Floor(_h / 60))
            Case 0 : _r = chroma : _g = x : _b = 0
            Case 1 : _r = x : _g = chroma : _b = 0
            Case 2 : _r = 0 : _g = chroma : _b = x
            Case 3 : _r = 0 : _g = x : _b = chroma
            Case 4 : _r = x : _g = 0 : _b = chroma
            Case Else : _r = chroma : _g = 0 : _b = x
        End Select

        ' m lifts all three channels so that the largest one reaches v.
        Return Color.FromArgb(ClampByte(CInt((_r + m) * 255)),
                              ClampByte(CInt((_g + m) * 255)),
                              ClampByte(CInt((_b + m) * 255)))
    End Function

    ''' <summary>
    ''' The weights sum to 1, so white gives 1 and black 0; they apply to linearized channels, not
    ''' gamma-encoded bytes.
    ''' </summary>
    Friend Function RelativeLuminance(ByVal c As Color) As Double
        Dim r As Double = SrgbToLinear(CDbl(c.R) / 255)
        Dim g As Double = SrgbToLinear(CDbl(c.G) / 255)
        Dim b As Double = SrgbToLinear(CDbl(c.B) / 255)
        Return 0.2126 * r + 0.7152 * g + 0.0722 * b
    End Function

    Private Function SrgbToLinear(ByVal x As Double) As Double
        ' A linear segment near black meets a 2.4 power curve above it; LinearToSrgb is the
        ' matching inverse.
        If x <= 0.04045 Then Return x / 12.92
        Return ((x + 0.055) / 1.055) ^ 2.4
    End Function

    Private Function LinearToSrgb(ByVal x As Double) As Double
        If x <= 0.0031308 Then Return 12.92 * x
        Return 1.055 * x ^ (1 / 2.4) - 0.055
    End Function

    ''' <summary>
    ''' Chroma is the length of the (a, b) vector and hue its angle; a grey has a = b = 0, and Atan2
    ''' then returns 0.
    ''' </summary>
    Friend Function RgbToLch(ByVal c As Color) As (L As Double, C As Double, H As Double)
        Dim xyz = RgbToXyz(c)
        Dim lab = XyzToLab(xyz.Item1, xyz.Item2, xyz.Item3)
        Dim chroma As Double = Math.Sqrt(lab.Item2 * lab.Item2 + lab.Item3 * lab.Item3)
        Dim hueDeg As Double = Math.Atan2(lab.Item3, lab.Item2) * 180 / Math.PI
        If hueDeg < 0 Then hueDeg += 360
        Return (lab.Item1, chroma, hueDeg)
    End Function

    Friend Function LchToRgb(ByVal lStar As Double, ByVal chroma As Double, ByVal hueDeg As Double) As Color
        ' Converts polar chroma and hue back to Cartesian a and b.
        Dim hr As Double = NormalizeHue(hueDeg) * Math.PI / 180
        Dim a As Double = chroma * Math.Cos(hr)
        Dim b As Double = chroma * Math.Sin(hr)
        Dim t = LabToXyz(lStar, a, b)
        Return XyzToRgb(t.Item1, t.Item2, t.Item3)
    End Function

#Region "XYZ/Lab helpers for LCH"
    Private Function RgbToXyz(ByVal c As Color) As (Double, Double, Double)
        Dim r As Double = SrgbToLinear(CDbl(c.R) / 255)
        Dim g As Double = SrgbToLinear(CDbl(c.G) / 255)
        Dim b As Double = SrgbToLinear(CDbl(c.B) / 255)

        ' The middle (Y) row matches the RelativeLuminance weights, so Y is that luminance.
        Dim _x As Double = r * 0.4124564 + g * 0.3575761 + b * 0.1804375
        Dim _y As Double = r * 0.2126729 + g * 0.7151522 + b * 0.0721750
        Dim _z As Double = r * 0.0193339 + g * 0.1191920 + b * 0.9503041

        Return (_x, _y, _z)
    End Function

    Private Function XyzToRgb(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Color
        Dim r As Double = x * 3.2404542 + y * -1.5371385 + z * -0.4985314
        Dim g As Double = x * -0.9692660 + y * 1.8760108 + z * 0.0415560
        Dim b As Double = x * 0.0556434 + y * -0.2040259 + z * 1.0572252

        ' Many LCh inputs fall outside the RGB range, so each linear channel is clamped to 0..1
        ' before gamma encoding.
        r = Math.Max(0, Math.Min(1, r))
        g = Math.Max(0, Math.Min(1, g))
        b = Math.Max(0, Math.Min(1, b))

        Dim rr As Double = LinearToSrgb(r)
        Dim gg As Double = LinearToSrgb(g)
        Dim bb As Double = LinearToSrgb(b)

        Return Color.FromArgb(ClampByte(CInt(rr * 255)),
                              ClampByte(CInt(gg * 255)),
                              ClampByte(CInt(bb * 255)))
    End Function

    Private Function XyzToLab(ByVal x As Double, ByVal y As Double, ByVal z As Double) As (Double, Double, Double)
        ' Each component is divided by the reference white, so that white maps to L=100 with a = b
        ' = 0.
        Dim fx As Double = LabF(x / 0.95047)
        Dim fy As Double = LabF(y / 1.0)
        Dim fz As Double = LabF(z / 1.08883)

        Dim L As Double = 116 * fy - 16
        Dim a As Double = 500 * (fx - fy)
        Dim b As Double = 200 * (fy - fz)

        Return (L, a, b)
    End Function

    Private Function LabToXyz(ByVal lStar As Double, ByVal aStar As Double, ByVal bStar As Double) As (Double, Double, Double)
        Dim fy As Double = (lStar + 16) / 116
        Dim fx As Double = fy + aStar / 500
        Dim fz As Double = fy - bStar / 200

        Dim xr As Double = LabFInv(fx)
        Dim yr As Double = LabFInv(fy)
        Dim zr As Double = LabFInv(fz)

        Return (xr * 0.95047, yr * 1.00000, zr * 1.08883)
    End Function

    Private Function LabF(ByVal t As Double) As Double
        Const d As Double = 6.0 / 29.0
        ' Above (6/29)^3 the cube root is used; below it a linear segment avoids the cube root's
        ' infinite slope at zero, and the two pieces meet at the threshold.
        If t > d ^ 3 Then Return t ^ (1 / 3)
        Return (t / (3 * d * d)) + (4.0 / 29.0)
    End Function

    Private Function LabFInv(ByVal t As Double) As Double
        Const d As Double = 6.0 / 29.0
        ' The threshold is 6/29 here because that is LabF's output at its own threshold of
        ' (6/29)^3.
        If t > d Then Return t * t * t
        Return 3 * d * d * (t - 4.0 / 29.0)
    End Function
#End Region
End Module
