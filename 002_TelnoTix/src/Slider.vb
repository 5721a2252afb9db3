Imports System.ComponentModel

''' <summary>
''' A painted slider with a caption (ValueName) and the value shown beside it (ValueDisplay).
''' Named stops (Items) can be disabled, so that the user can't choose them.
''' </summary>
<DesignerCategory("Code")>
<DefaultEvent("ValueChanged")>
Public Class Slider
    Inherits Control

    ''' <summary>A named stop on the slider.</summary>
    Public Class SliderItem
        ''' <summary>
        ''' The stop's position, on the same scale as Minimum to Maximum.
        ''' </summary>
        Public Property Value As Integer
        Public Property Text As String
        ''' <summary>A disabled stop can't be chosen by the user.</summary>
        Public Property Enabled As Boolean = True

        Public Sub New(Value As Integer, Text As String)
            Me.Value = Value
            Me.Text = Text
        End Sub
    End Class

    ''' <summary>
    ''' The space left at each end of the track, so the 12-pixel thumb (radius 6) still fits at
    ''' either extreme.
    ''' </summary>
    Private Const Pad As Integer = 7
    Private _Minimum As Integer = 0
    Private _Maximum As Integer = 100
    Private _Value As Integer = 0
    Private _ValueName As String = ""
    ''' <summary>
    ''' "0" matches the starting Value of 0, which is shown before any change.
    ''' </summary>
    Private _ValueDisplay As String = "0"
    Private _AccentColor As Color = Color.SteelBlue
    Private _ShowTicks As Boolean = True
    Private _ShowTickLabels As Boolean = True

    ''' <summary>Raised whenever Value changes, from code, mouse or keys.</summary>
    Public Event ValueChanged As EventHandler

    Public Sub New()
        ' Selectable lets the control take focus, which the key handling and the focus rectangle
        ' in OnPaint depend on.
        SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or
                 ControlStyles.UserPaint Or ControlStyles.Selectable, True)
    End Sub

    ''' <summary>The named stops.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Items As New List(Of SliderItem)

    ''' <summary>
    ''' SmallChange is the step for the arrow keys. TickFrequency is both the step for Page Up/Down
    ''' and the spacing of ticks when there are no stops.
    ''' </summary>
    Public Property SmallChange As Integer = 1
    Public Property TickFrequency As Integer = 10

    Public Property Minimum As Integer
        Get
            Return _Minimum
        End Get
        Set(value As Integer)
            _Minimum = value
            ' Raising Minimum above Maximum pulls Maximum up with it, so Minimum never exceeds
            ' Maximum.
            If _Maximum < value Then _Maximum = value
            ' The value is kept in range quietly, so that the designer's order of settings raises nothing.
            If _Value < value Then _Value = value
            Invalidate()
        End Set
    End Property

    Public Property Maximum As Integer
        Get
            Return _Maximum
        End Get
        Set(value As Integer)
            _Maximum = value
            If _Minimum > value Then _Minimum = value
            ' As in Minimum, the value is clamped directly, so ValueChanged is not raised and
            ' ValueDisplay keeps its old text.
            If _Value > value Then _Value = value
            Invalidate()
        End Set
    End Property

    ''' <summary>The value, kept within Minimum and Maximum. Each change shows the matching stop's text, or else the number, and raises ValueChanged.</summary>
    Public Property Value As Integer
        Get
            Return _Value
        End Get
        Set(value As Integer)
            ' With a range of 0 to 100, setting 130 stores 100.
            value = Math.Max(_Minimum, Math.Min(_Maximum, value))
            If value = _Value Then Exit Property
            _Value = value
            ' The first stop with exactly this value supplies the text; a value between stops is
            ' shown as its number.
            Dim Match As SliderItem = Items.FirstOrDefault(Function(I) I.Value = value)
            _ValueDisplay = If(Match Is Nothing, value.ToString(), Match.Text)
            Invalidate()
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Set
    End Property

    ''' <summary>The caption, e.g. "Hue:".</summary>
    Public Property ValueName As String
        Get
            Return _ValueName
        End Get
        Set(value As String)
            _ValueName = value
            Invalidate()
        End Set
    End Property

    ''' <summary>The value as shown beside the caption.</summary>
    Public Property ValueDisplay As String
        Get
            Return _ValueDisplay
        End Get
        Set(value As String)
            _ValueDisplay = value
            Invalidate()
        End Set
    End Property

    ''' <summary>The colour of the filled part of the track and of the thumb.</summary>
    Public Property AccentColor As Color
        Get
            Return _AccentColor
        End Get
        Set(value As Color)
            _AccentColor = value
            Invalidate()
        End Set
    End Property

    Public Property ShowTicks As Boolean
        Get
            Return _ShowTicks
        End Get
        Set(value As Boolean)
            _ShowTicks = value
            Invalidate()
        End Set
    End Property

    Public Property ShowTickLabels As Boolean
        Get
            Return _ShowTickLabels
        End Get
        Set(value As Boolean)
            _ShowTickLabels = value
            Invalidate()
        End Set
    End Property

    Private ReadOnly Property TrackY As Integer
        Get
            Return Font.Height + 8
        End Get
    End Property

    Private Function XOf(V As Integer) As Integer
        If _Maximum = _Minimum Then Return Pad
        ' Example: Width 114, range 0–100, V 50 gives 7 + CInt(0.5 × 100) = 57. An empty range
        ' returns Pad rather than dividing by zero.
        Return Pad + CInt((V - _Minimum) / (_Maximum - _Minimum) * (Width - 2 * Pad))
    End Function

    Private Function ValueAt(X As Integer) As Integer
        ' A control no wider than both pads has no track to map onto.
        If Width <= 2 * Pad Then Return _Minimum
        ' The inverse of XOf: with Width 114 and range 0–100, X 57 gives 50/100 × 100 = 50. The
        ' clamp catches clicks on the padding.
        Dim Raw As Double = _Minimum + (X - Pad) / (Width - 2 * Pad) * (_Maximum - _Minimum)
        Return Math.Max(_Minimum, Math.Min(_Maximum, CInt(Math.Round(Raw))))
    End Function

    ''' <summary>Moves the value as the user asks, unless the stop there is disabled.</summary>
    Private Sub UserChoose(V As Integer)
        V = Math.Max(_Minimum, Math.Min(_Maximum, V))
        ' With a disabled stop at 50, clicking or dragging onto 50 changes nothing. An arrow key
        ' at 49 can't pass it, but a Page key step that jumps over 50 can.
        If Items.Any(Function(I) I.Value = V AndAlso Not I.Enabled) Then Exit Sub
        ' Goes through Value so the display text and ValueChanged follow.
        Value = V
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then
            ' Taking focus sends the following keys here and shows the focus rectangle.
            Focus()
            UserChoose(ValueAt(e.X))
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' Dragging with the left button held keeps moving the value under the pointer.
        If e.Button = MouseButtons.Left Then UserChoose(ValueAt(e.X))
    End Sub

    ''' <summary>
    ''' Arrow keys would otherwise move focus to another control, so they are claimed as input.
    ''' </summary>
    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        Select Case keyData
            Case Keys.Left, Keys.Right, Keys.Up, Keys.Down : Return True
        End Select
        Return MyBase.IsInputKey(keyData)
    End Function

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        Select Case e.KeyCode
            ' Example: with SmallChange 1 and TickFrequency 10, Right from 20 gives 21 and Page
            ' Down gives 10; UserChoose clamps any step past either end.
            Case Keys.Left, Keys.Down : UserChoose(_Value - SmallChange)
            Case Keys.Right, Keys.Up : UserChoose(_Value + SmallChange)
            Case Keys.PageDown : UserChoose(_Value - TickFrequency)
            Case Keys.PageUp : UserChoose(_Value + TickFrequency)
            Case Keys.Home : UserChoose(_Minimum)
            Case Keys.End : UserChoose(_Maximum)
        End Select
    End Sub

    ''' <summary>
    ''' Repaints so the text, track and thumb switch to or from grey.
    ''' </summary>
    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim G As Graphics = e.Graphics
        G.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim Fore As Color = If(Enabled, ForeColor, Color.Gray)
        Dim Accent As Color = If(Enabled, _AccentColor, Color.Gray)
        ' The caption goes at the top left and the value is right-aligned on the same line.
        TextRenderer.DrawText(G, _ValueName, Font, New Point(0, 0), Fore)
        TextRenderer.DrawText(G, _ValueDisplay, Font, New Rectangle(0, 0, Width, Font.Height), Fore, TextFormatFlags.Right)

        Dim Y As Integer = TrackY
        Dim Thumb As Integer = XOf(_Value)
        ' The whole track is drawn in a faint copy of the text colour, then the accent part is
        ' drawn over it from the left pad to the thumb.
        Using Track As New Pen(Color.FromArgb(110, Fore), 3), Filled As New Pen(Accent, 3)
            G.DrawLine(Track, Pad, Y, Width - Pad, Y)
            G.DrawLine(Filled, Pad, Y, Thumb, Y)
        End Using

        If _ShowTicks Then
            Using TickPen As New Pen(Fore)
                ' Named stops replace the regular ticks. The TickFrequency > 0 check keeps the
                ' loop below from running with Step 0, which would never end.
                If Items.Count > 0 Then
                    For Each Item In Items
                        G.DrawLine(TickPen, XOf(Item.Value), Y + 6, XOf(Item.Value), Y + 9)
                    Next
                ElseIf TickFrequency > 0 Then
                    ' Ticks start at Minimum and fall every TickFrequency. Maximum gets one only
                    ' if it lies on a step: 0–100 by 30 gives 0, 30, 60 and 90.
                    For V As Integer = _Minimum To _Maximum Step TickFrequency
                        G.DrawLine(TickPen, XOf(V), Y + 6, XOf(V), Y + 9)
                    Next
                End If
            End Using
        End If
        If _ShowTickLabels Then
            For Each Item In Items
                Dim Size As Size = TextRenderer.MeasureText(Item.Text, Font)
                ' Each label is centred under its tick but kept inside the control: a 40-pixel
                ' label at x 10 starts at 0, not -10.
                Dim LabelX As Integer = Math.Max(0, Math.Min(Width - Size.Width, XOf(Item.Value) - Size.Width \ 2))
                TextRenderer.DrawText(G, Item.Text, Font, New Point(LabelX, Y + 11), If(Item.Enabled, Fore, Color.Gray))
            Next
        End If

        Using ThumbBrush As New SolidBrush(Accent), Edge As New Pen(Fore)
            ' The thumb is a 12-pixel circle centred on the track at the value's position.
            G.FillEllipse(ThumbBrush, Thumb - 6, Y - 6, 12, 12)
            G.DrawEllipse(Edge, Thumb - 6, Y - 6, 12, 12)
        End Using
        ' The focus rectangle is a 16-pixel band around the track.
        If Focused Then ControlPaint.DrawFocusRectangle(G, New Rectangle(0, Y - 8, Width, 16))
    End Sub

End Class
