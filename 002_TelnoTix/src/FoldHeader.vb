Imports System.ComponentModel
Imports System.Drawing.Drawing2D

''' <summary>The band across the top of a <see cref="FoldSection"/>: a chevron that turns when open, and the caption.</summary>
<DesignerCategory("Code")>
Public Class FoldHeader
    Inherits Control

    Private _Caption As String = ""
    Private _Open As Boolean
    Private _BandColor As Color = SystemColors.ControlDark

    ''' <summary>Raised when the band is clicked.</summary>
    Public Event Clicked As EventHandler

    Public Sub New()
        ' Because the control paints every pixel itself, this setup avoids flicker, and
        ' ResizeRedraw repaints after a resize, which keeps the chevron vertically centred.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        ForeColor = SystemColors.ControlLightLight
        Cursor = Cursors.Hand
    End Sub

    Public Property Caption As String
        Get
            Return _Caption
        End Get
        Set(value As String)
            ' Nothing is stored as "" so that OnPaint always has a string to draw; Invalidate
            ' makes the new caption show.
            _Caption = If(value, "")
            Invalidate()
        End Set
    End Property

    ''' <summary>Whether the section is open; the chevron points down when it is.</summary>
    Public Property Open As Boolean
        Get
            Return _Open
        End Get
        Set(value As Boolean)
            _Open = value
            Invalidate()
        End Set
    End Property

    Public Property BandColor As Color
        Get
            Return _BandColor
        End Get
        Set(value As Color)
            _BandColor = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnClick(e As EventArgs)
        MyBase.OnClick(e)
        ' Clicked is raised after the base Click event, so plain Click handlers run first.
        RaiseEvent Clicked(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim G As Graphics = e.Graphics
        Using Band As New SolidBrush(_BandColor)
            G.FillRectangle(Band, ClientRectangle)
        End Using
        G.SmoothingMode = SmoothingMode.AntiAlias
        ' Middle is the band's vertical centre, e.g. 12 for a height of 24.
        Dim Middle As Integer = Height \ 2
        ' With a height of 24, the open chevron is the downward triangle (8,9) (16,9) (12,15), and
        ' the closed one points right with (9,7) (15,12) (9,17).
        Dim Chevron As Point() = If(_Open,
            {New Point(8, Middle - 3), New Point(16, Middle - 3), New Point(12, Middle + 3)},
            {New Point(9, Middle - 5), New Point(15, Middle), New Point(9, Middle + 5)})
        Using Mark As New SolidBrush(ForeColor)
            G.FillPolygon(Mark, Chevron)
        End Using
        ' The caption starts at x 22, past the chevron, and its width is kept at zero or more on a
        ' narrow band; a long caption ends in an ellipsis.
        TextRenderer.DrawText(G, _Caption, Font, New Rectangle(22, 0, Math.Max(0, Width - 24), Height), ForeColor,
                              TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.EndEllipsis)
    End Sub

End Class
