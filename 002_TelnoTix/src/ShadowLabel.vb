Imports System.ComponentModel

''' <summary>A label that draws its text twice: a shadow in ShadowColor, offset by ShadowOffset pixels, then the text in ForeColor.</summary>
<DesignerCategory("Code")>
Public Class ShadowLabel
    Inherits Label

    Private _ShadowColor As Color = Color.Gray
    Private _ShadowOffset As Integer = 1

    ''' <summary>The colour of the shadow.</summary>
    Public Property ShadowColor As Color
        Get
            Return _ShadowColor
        End Get
        Set(value As Color)
            _ShadowColor = value
            Invalidate()
        End Set
    End Property

    ''' <summary>How far the shadow lies right of and below the text, in pixels.</summary>
    Public Property ShadowOffset As Integer
        Get
            Return _ShadowOffset
        End Get
        Set(value As Integer)
            _ShadowOffset = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim Flags As TextFormatFlags = TextFormatFlags.WordBreak Or TextFormatFlags.NoPadding
        Dim Bounds As Rectangle = ClientRectangle
        Bounds.Offset(ShadowOffset, ShadowOffset)
        TextRenderer.DrawText(e.Graphics, Text, Font, Bounds, ShadowColor, Flags)
        TextRenderer.DrawText(e.Graphics, Text, Font, ClientRectangle, If(Enabled, ForeColor, SystemColors.GrayText), Flags)
    End Sub

End Class
