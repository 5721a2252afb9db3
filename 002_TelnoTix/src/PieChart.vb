Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Text

''' <summary>A pie chart of quality distribution, with an optional shimmer image laid faintly over it.</summary>
Public Class PieChart
  ''' <summary>A portion of this pie chart.</summary>
  Public Class Slice
    ''' <summary>The weight or quantity of this slice; e.g. the number of files of this grade.</summary>
    ''' <remarks>Once slices are added, these values are compared as ratios to generate portions.</remarks>
    Public Value As Single
    ''' <summary>The color of this slice.</summary>
    Public Color As Color
    ''' <summary>The label of this slice (short text).</summary>
    Public Label As String
    ''' <summary>Where this slice starts within the pie, in degrees.</summary>
    Public StartAngle As Single = 0
    ''' <summary>How far this slice extends through the pie, in degrees.</summary>
    Public SweepAngle As Single = 0
    ''' <summary>The slice value as a percentage of the whole.</summary>
    Public Percentage As Single = 0
    ''' <summary>Representing the specified portion of the chart.</summary>
    ''' <param name="Color">The slice color.</param>
    ''' <param name="Label">The slice label (short text).</param>
    ''' <param name="Value">The weight or quantity of this slice; e.g. the number of files of this grade.</param>
    Public Sub New(Color As Color, Optional Label As String = "", Optional Value As Single = 0)
      Me.Color = Color
      Me.Label = Label
      Me.Value = Value
    End Sub
  End Class
  ''' <summary>The portions of this pie chart.</summary>
  Public Slices As New List(Of Slice)
  Private Const OverlayOpacity As Single = 0.3F
  Private _Overlay As Image
  ''' <summary>The slices of this pie may be painted under a faint overlay image.</summary>
  ''' <param name="Overlay">An image to lay on top of the chart faintly.</param>
  Public Sub New(Optional Overlay As Image = Nothing)
    _Overlay = Overlay
  End Sub
  ''' <summary>Adds a slice to your chart.</summary>
  ''' <param name="Color">The slice color.</param>
  ''' <param name="Label">The slice label (short text).</param>
  ''' <param name="Value">The weight or quantity of this slice; e.g. the number of files of this grade.</param>
  Public Sub Add(Color As Color, Optional Label As String = "", Optional Value As Single = 0)
    Slices.Add(New Slice(Color, Label, Value))
  End Sub
  ''' <summary>The sum of all slice weights.</summary>
  Public ReadOnly Property Total As Single
    Get
      Dim Result As Single = 0
      For Each Slice In Slices
        Result += Slice.Value
      Next
      Return Result
    End Get
  End Property
  ''' <summary>Builds a square image of the chart with this chart's overlay.</summary>
  ''' <param name="Size">The width and height of the square image to build.</param>
  Default Public ReadOnly Property Image(Size As UShort) As Image
    Get
      ' The overlay is passed explicitly, because the other overload's optional overlay defaults
      ' to none.
      Return Image(New Size(Size, Size), Overlay)
    End Get
  End Property
  ''' <summary>An image laid over the chart faintly.</summary>
  Public ReadOnly Property Overlay As Image
    Get
      Return _Overlay
    End Get
  End Property
  ''' <summary>Draws your pie chart into a new image.</summary>
  ''' <param name="Size">The width and height of the image to build.</param>
  ''' <param name="Overlay">An image to lay on top of the chart faintly.</param>
  ''' <returns>The transparent image with pie chart portions filled in atop.</returns>
  Default Public ReadOnly Property Image(Size As Size, Optional Overlay As Image = Nothing) As Image
    Get
      ' Each call returns a new bitmap that the caller must dispose.
      Dim Result As New Bitmap(Size.Width, Size.Height, PixelFormat.Format32bppArgb)
      Result.SetResolution(96, 96)
      Using G As Graphics = Graphics.FromImage(Result)
        G.Clear(Color.Transparent)
        ' An empty chart returns the cleared transparent bitmap and leaves slice angles untouched;
        ' this also avoids dividing by zero below.
        If Total = 0 Then Return Result
        ' Update slice percentages and angles, then draw them in succession:
        Dim StartAngle As Single = 0
        For Each Slice In Slices
          ' Percentages and angles are recomputed on every render. For example, values 3 and 1
          ' give 75% over 270° and 25% over 90°.
          Slice.Percentage = Slice.Value / Total * 100
          Slice.StartAngle = StartAngle
          Slice.SweepAngle = Slice.Value / Total * 360
          ' Each slice starts where the previous one ended, so list order sets the order around
          ' the pie, running clockwise from the positive x-axis.
          StartAngle += Slice.SweepAngle
        Next

        G.SmoothingMode = SmoothingMode.AntiAlias
        G.InterpolationMode = InterpolationMode.HighQualityBicubic
        G.PixelOffsetMode = PixelOffsetMode.HighQuality
        G.CompositingQuality = CompositingQuality.HighQuality
        ' One pixel is taken off the width and height so the anti-aliased edge stays inside the
        ' bitmap. A 64-pixel image gets a 63-pixel ellipse at 0,0.
        Dim Rect As New Rectangle(0, 0, Size.Width - 1, Size.Height - 1)

        For Each Slice In Slices
          ' Zero-weight slices draw nothing, and negative weights are skipped as well.
          If Slice.SweepAngle <= 0 Then Continue For
          Using Brush As New SolidBrush(Slice.Color)
            ' A sole non-zero slice sweeps 360° and is filled as a whole ellipse.
            If Slice.SweepAngle >= 360 Then
              G.FillEllipse(Brush, Rect)
            Else
              G.FillPie(Brush, Rect, Slice.StartAngle, Slice.SweepAngle)
            End If
          End Using
        Next
        ' The overlay is drawn after every slice so it lies over all of them.
        If Overlay IsNot Nothing Then DrawOverlay(G, Overlay, Rect)
      End Using
      Return Result
    End Get
  End Property

  ''' <summary>Draws the overlay image faintly, masked to the pie's radius.</summary>
  ''' <param name="Implement">The graphics layer to draw on.</param>
  ''' <param name="Overlay">The translucent image to paint into the pie.</param>
  ''' <param name="Rect">The masking rectangle (bounds of the pie).</param>
  Private Shared Sub DrawOverlay(Implement As Graphics, Overlay As Image, Rect As Rectangle)
    ' Matrix33 scales only the alpha channel, so the overlay is drawn at 30% of its own opacity
    ' while the other channels stay as they are.
    Dim Matrix As New ColorMatrix With {.Matrix33 = OverlayOpacity}
    Using Attributes As New ImageAttributes
      Attributes.SetColorMatrix(Matrix, ColorMatrixFlag.Default, ColorAdjustType.Bitmap)
      Using RoundMask As New GraphicsPath
        ' Mask the pie's radius:
        RoundMask.AddEllipse(Rect)
        ' Draw the overlay at low opacity and apply a clipping mask:
        Dim OverlayState As GraphicsState = Implement.Save()
        Try
          Implement.SetClip(RoundMask, CombineMode.Intersect)
          ' The whole overlay is stretched to the pie's bounds, whatever its own aspect ratio.
          Implement.DrawImage(
            image:=Overlay,
            destRect:=Rect,
            srcX:=0,
            srcY:=0,
            srcWidth:=Overlay.Width,
            srcHeight:=Overlay.Height,
            srcUnit:=GraphicsUnit.Pixel,
            imageAttr:=Attributes
          )
        Finally
          Implement.Restore(OverlayState)
        End Try
      End Using
    End Using
  End Sub

  Public Overrides Function ToString() As String
    If Total = 0 Then Return ""
    Dim Result As New StringBuilder
    For Each Slice In Slices
      ' CInt rounds to the nearest whole percent, so slices under 0.5% are left out of the text,
      ' and the shown percentages need not sum to 100. For example, 1 of 300 is 0.33%, which
      ' rounds to 0.
      Dim Percentage = CInt(Slice.Value / Total * 100)
      If Percentage <= 0 Then Continue For
      If Result.Length > 0 Then Result.Append("; ")
      Result.Append($"{Slice.Label}: {Percentage}%")
    Next
    Return Result.ToString
  End Function

End Class
