' A custom-drawn scrollbar that keeps a clamped scroll position, paints a rounded thumb over an
' optional lane fill, and moves that position when the user drags or clicks. Minimum, Maximum and
' LargeChange define Most, the highest reachable Value. Every setter that can move Most assigns
' Value through its own property so that Value is clamped again. Thumb turns Value into a pixel
' rectangle inside Lane, and ValueAt maps a pixel back to a value. Mouse-down either starts a
' captured drag, which MouseMove and MouseUp then follow, or pages once toward the pointer.
Imports System.Drawing.Drawing2D

''' <summary>
''' A custom-painted scrollbar skinned in the wallpaper's language:
''' flat-filled rounded travellers that fade like the glass, in white by
''' default. One component serves both horizontal and vertical work, and
''' it has no opinion about colour -- you tint the thumb however suits
''' the wallpaper.
''' </summary>
<ComponentModel.DefaultEvent("ValueChanged")>
Public Class GlassScrollBar : Inherits Windows.Forms.Control

    ''' <summary>
    ''' The DefaultValue(1) on Orientation matches Vertical, the value of this field, in the
    ''' WinForms enum.
    ''' </summary>
    Private _Orientation As Windows.Forms.Orientation = Windows.Forms.Orientation.Vertical
    Private _Minimum As Integer = 0
    Private _Maximum As Integer = 100
    Private _LargeChange As Integer = 10
    Private _SmallChange As Integer = 1
    Private _Value As Integer = 0
    Private _Translucent As Boolean = False
    Private _Tint As Integer = 20

    ''' <summary>
    ''' A zero alpha on Track skips the lane fill in OnPaint, and a zero alpha on ThumbEdge skips
    ''' the thumb outline.
    ''' </summary>
    Private _Track As Drawing.Color = Drawing.Color.FromArgb(28, 0, 0, 0)
    Private _ThumbInk As Drawing.Color = Drawing.Color.FromArgb(110, 255, 255, 255)
    Private _ThumbEdge As Drawing.Color = Drawing.Color.FromArgb(90, 0, 0, 0)
    Private _DimInk As Drawing.Color = Drawing.Color.FromArgb(40, 255, 255, 255)


    Public Event ValueChanged As EventHandler

    Public Sub New()
        ' ResizeRedraw is needed because Lane and Thumb are computed from the current size, and
        ' double buffering with all painting in WM_PAINT avoids flicker while dragging.
        SetStyle(ControlStyles.AllPaintingInWmPaint _
               Or ControlStyles.UserPaint _
               Or ControlStyles.OptimizedDoubleBuffer _
               Or ControlStyles.ResizeRedraw _
               Or ControlStyles.Selectable, True)
        TabStop = False
        Width = 12
        Height = 12
    End Sub

    <ComponentModel.Category("Behavior"), ComponentModel.DefaultValue(1)>
    Public Property Orientation As Windows.Forms.Orientation
        Get
            Return _Orientation
        End Get
        Set(value As Windows.Forms.Orientation)
            _Orientation = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Category("Behavior"), ComponentModel.DefaultValue(0)>
    Public Property Minimum As Integer
        Get
            Return _Minimum
        End Get
        Set(value As Integer)
            _Minimum = value
            ' Raising Minimum above Maximum pulls Maximum up with it, and reassigning Value
            ' re-clamps it, which raises ValueChanged only if the position actually moved.
            If _Maximum < _Minimum Then _Maximum = _Minimum
            Me.Value = _Value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Category("Behavior"), ComponentModel.DefaultValue(100)>
    Public Property Maximum As Integer
        Get
            Return _Maximum
        End Get
        Set(value As Integer)
            ' Maximum is never stored below Minimum, so the range is never inverted.
            _Maximum = Math.Max(_Minimum, value)
            Me.Value = _Value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Category("Behavior"), ComponentModel.DefaultValue(10)>
    Public Property LargeChange As Integer
        Get
            Return _LargeChange
        End Get
        Set(value As Integer)
            ' LargeChange is at least 1 and also sets Most, so Value is re-clamped because the
            ' reachable end may have shrunk.
            _LargeChange = Math.Max(1, value)
            Me.Value = _Value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Category("Behavior"), ComponentModel.DefaultValue(1)>
    Public Property SmallChange As Integer
        Get
            Return _SmallChange
        End Get
        Set(value As Integer)
            ' SmallChange does not affect Most, so Value needs no re-clamp here.
            _SmallChange = Math.Max(1, value)
        End Set
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property Most As Integer
        Get
            ' Most is the last start position of a page-sized window. For 0..100 with LargeChange
            ' 10 it is 91, so the window 91..100 ends on Maximum. If LargeChange covers the whole
            ' range, Most falls back to Minimum.
            Return Math.Max(_Minimum, _Maximum - _LargeChange + 1)
        End Get
    End Property

    <ComponentModel.Category("Behavior"), ComponentModel.DefaultValue(0)>
    Public Property Value As Integer
        Get
            Return _Value
        End Get
        Set(value As Integer)
            ' The value is clamped to Minimum..Most, so 150 becomes 91 in the default range. An
            ' unchanged result returns early, without a repaint or an event.
            Dim Clamped As Integer = Math.Max(_Minimum, Math.Min(Most, value))
            If Clamped = _Value Then Return
            _Value = Clamped
            Invalidate()
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Set
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property CanScroll As Boolean
        Get
            ' Scrolling is possible only when the control is enabled and the page is smaller than
            ' the range.
            Return Enabled AndAlso Most > _Minimum
        End Get
    End Property

    Public Sub Page(Pages As Integer)
        ' Positive Pages move forward and negative ones move back, and the Value setter clamps the
        ' result.
        Value = _Value + Pages * _LargeChange
    End Sub

    Public Sub Nudge(Lines As Integer)
        Value = _Value + Lines * _SmallChange
    End Sub

    <ComponentModel.Category("Appearance"), ComponentModel.DefaultValue(False)>
    Public Property Translucent As Boolean
        Get
            Return _Translucent
        End Get
        Set(value As Boolean)
            _Translucent = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Category("Appearance"), ComponentModel.DefaultValue(20)>
    Public Property Tint As Integer
        Get
            Return _Tint
        End Get
        Set(value As Integer)
            ' Tint is held within 0..100 before it is passed to WallpaperBackground.Paint.
            _Tint = Math.Max(0, Math.Min(100, value))
            Invalidate()
        End Set
    End Property

    <ComponentModel.Category("Appearance"),
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Visible)>
    Public Property Track As Drawing.Color
        Get
            Return _Track
        End Get
        Set(value As Drawing.Color)
            _Track = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Category("Appearance"),
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Visible)>
    Public Property ThumbInk As Drawing.Color
        Get
            Return _ThumbInk
        End Get
        Set(value As Drawing.Color)
            _ThumbInk = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Category("Appearance"),
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Visible)>
    Public Property ThumbEdge As Drawing.Color
        Get
            Return _ThumbEdge
        End Get
        Set(value As Drawing.Color)
            _ThumbEdge = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.Category("Appearance"),
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Visible)>
    Public Property DimInk As Drawing.Color
        Get
            Return _DimInk
        End Get
        Set(value As Drawing.Color)
            _DimInk = value
            Invalidate()
        End Set
    End Property

    Private ReadOnly Property Vertical As Boolean
        Get
            Return _Orientation = Windows.Forms.Orientation.Vertical
        End Get
    End Property

    Private ReadOnly Property Lane As Drawing.Rectangle
        Get
            If Not Vertical Then
                ' The lane is inset 2 px at each end along the scroll axis and is never shorter
                ' than 1 px.
                Return New Drawing.Rectangle(2, 0, Math.Max(1, Width - 4), Height)
            End If
            Return New Drawing.Rectangle(0, 2, Width, Math.Max(1, Height - 4))
        End Get
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property Thumb As Drawing.Rectangle
        Get
            Dim Channel As Drawing.Rectangle = Lane
            ' Range counts the values inclusively, so 0..100 gives 101.
            Dim Range As Integer = Math.Max(1, _Maximum - _Minimum + 1)
            Dim LaneLength = If(Vertical, Channel.Height, Channel.Width)
            ' The thumb is proportional to LargeChange over Range but at least 24 px, unless the
            ' lane itself is shorter. For a 200 px lane and 10/101, 19.8 px is raised to 24.
            Dim Share As Integer = Math.Max(Math.Min(LaneLength, 24),
                                            CInt(LaneLength * Math.Min(1, _LargeChange / Range)))
            Dim Slide As Integer = Math.Max(0, LaneLength - Share)
            ' At scales Value over the free travel Slide. With Slide 176 and Value 45 of Most 91,
            ' the thumb sits 87 px down the lane. When Most equals Minimum the thumb stays at 0,
            ' which also avoids dividing by zero.
            Dim At As Integer = If(Most > _Minimum,
                                   CInt(Slide * (_Value - _Minimum) / (Most - _Minimum)), 0)
            If Not Vertical Then
                ' Across the axis the thumb is inset 3 px on each side and is kept at least 2 px
                ' thick.
                Return New Drawing.Rectangle(Channel.Left + At, Channel.Top + 3, Share,
                                             Math.Max(2, Channel.Height - 6))
            End If
            Return New Drawing.Rectangle(Channel.Left + 3, Channel.Top + At,
                                         Math.Max(2, Channel.Width - 6), Share)
        End Get
    End Property

    Protected Overrides Sub OnPaintBackground(e As Windows.Forms.PaintEventArgs)
        ' When Translucent, WallpaperBackground.Paint draws the background with the current Tint
        ' instead of the usual control colour.
        If _Translucent Then
            WallpaperBackground.Paint(Me, e, _Tint)
        Else
            MyBase.OnPaintBackground(e)
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        Dim G As Drawing.Graphics = e.Graphics
        G.SmoothingMode = SmoothingMode.AntiAlias

        If _Track.A > 0 Then
            Dim Channel As Drawing.Rectangle = Lane
            Using LaneInk As New Drawing.SolidBrush(_Track)
                G.FillRectangle(LaneInk, Channel)
            End Using
        End If

        ' The thumb is hidden only when the control is disabled and there is also nothing to
        ' scroll. A thumb that cannot scroll is filled with DimInk and has no outline.
        If Most > _Minimum OrElse Enabled Then
            Dim Traveller As Drawing.Rectangle = Thumb
            ' A radius of half the thumb's thickness gives it fully rounded, pill-shaped ends.
            Dim Curve As Integer = Math.Max(2, If(Vertical, Traveller.Width, Traveller.Height) \ 2)
            Using Silhouette As GraphicsPath = Rounded(Traveller, Curve)
                Using Ink As New Drawing.SolidBrush(If(CanScroll, _ThumbInk, _DimInk))
                    G.FillPath(Ink, Silhouette)
                End Using
                If CanScroll AndAlso _ThumbEdge.A > 0 Then
                    Using Outline As New Drawing.Pen(_ThumbEdge, 1)
                        G.DrawPath(Outline, Silhouette)
                    End Using
                End If
            End Using
        End If
    End Sub

    Private Shared Function Rounded(Box As Drawing.Rectangle, Radius As Integer) As GraphicsPath
        Dim Path As New GraphicsPath()
        ' The corner diameter is clamped to the smaller side of the box and to at least 1, so the
        ' four arcs never overshoot the box. Each arc is joined to the next by a straight edge.
        Dim D As Integer = Math.Max(1, Math.Min(Radius * 2, Math.Min(Box.Width, Box.Height)))
        Path.AddArc(Box.Left, Box.Top, D, D, 180, 90)
        Path.AddArc(Box.Right - D, Box.Top, D, D, 270, 90)
        Path.AddArc(Box.Right - D, Box.Bottom - D, D, D, 0, 90)
        Path.AddArc(Box.Left, Box.Bottom - D, D, D, 90, 90)
        Path.CloseFigure()
        Return Path
    End Function


    Private Function Along(e As Windows.Forms.MouseEventArgs) As Integer
        Return If(Vertical, e.Y, e.X)
    End Function

    ''' <summary>
    ''' HeldAt is where the thumb was grabbed, measured from its leading edge, so dragging keeps
    ''' that point under the pointer instead of snapping the thumb's edge to it.
    ''' </summary>
    Private Dragging As Boolean = False
    Private HeldAt As Integer = 0

    ''' <summary>
    ''' ValueAt reverses the At mapping in Thumb. With lane start 2, Slide 176 and Most 91, an edge
    ''' at 90 gives 88/176*91 = 45.5, which CInt rounds to even as 46. Results past either end are
    ''' left for the Value setter to clamp.
    ''' </summary>
    Private Function ValueAt(Edge As Integer) As Integer
        Dim Channel As Drawing.Rectangle = Lane
        Dim Traveller As Drawing.Rectangle = Thumb
        Dim LaneLength = If(Vertical, Channel.Height, Channel.Width)
        Dim ShareLength = If(Vertical, Traveller.Height, Traveller.Width)
        ' Slide is at least 1, so a thumb that fills the whole lane cannot cause a division by
        ' zero.
        Dim Slide As Integer = Math.Max(1, LaneLength - ShareLength)
        Dim LaneStart = If(Vertical, Channel.Top, Channel.Left)
        Return _Minimum _
            + CInt((Edge - LaneStart) / Slide * (Most - _Minimum))
    End Function

    Protected Overrides Sub OnMouseDown(e As Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Only left presses act, and only while CanScroll holds.
        If e.Button <> Windows.Forms.MouseButtons.Left OrElse Not CanScroll Then Return
        Dim Traveller As Drawing.Rectangle = Thumb
        If Traveller.Contains(e.Location) Then
            Dragging = True
            HeldAt = Along(e) - If(Vertical, Traveller.Top, Traveller.Left)
            ' Capturing the mouse keeps MouseMove arriving after the pointer leaves the control,
            ' until OnMouseUp releases it.
            Capture = True
        Else
            ' A press in the lane before the thumb pages back one LargeChange, and a press after
            ' it pages forward. Each press pages once; holding the button does not repeat.
            Page(If(Along(e) < If(Vertical, Traveller.Top, Traveller.Left), -1, 1))
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As Windows.Forms.MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' The pointer minus the grab offset gives the thumb's new leading edge, and Value clamps
        ' it and raises ValueChanged only when it changes.
        If Dragging Then Value = ValueAt(Along(e) - HeldAt)
    End Sub

    Protected Overrides Sub OnMouseUp(e As Windows.Forms.MouseEventArgs)
        MyBase.OnMouseUp(e)
        If Dragging Then
            Dragging = False
            Capture = False
        End If
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        ' Enabled feeds CanScroll, which chooses the thumb ink and whether it is outlined, so the
        ' control must repaint when it changes.
        Invalidate()
    End Sub


End Class
