Imports System.ComponentModel

''' <summary>A list box that paints its own rows: the text, a highlight for the selected row and a greyed look when disabled.</summary>
<DesignerCategory("Code")>
Public Class BetterListbox
    Inherits ListBox

    Public Sub New()
        MyBase.New()
        DrawMode = DrawMode.OwnerDrawFixed
    End Sub

    Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
        If e.Index < 0 OrElse e.Index >= Items.Count Then Exit Sub
        Dim Selected As Boolean = (e.State And DrawItemState.Selected) = DrawItemState.Selected
        Dim Back As Color = If(Selected AndAlso Enabled, SystemColors.Highlight, BackColor)
        Dim Fore As Color = If(Not Enabled, SystemColors.GrayText, If(Selected, SystemColors.HighlightText, ForeColor))
        Using Brush As New SolidBrush(Back)
            e.Graphics.FillRectangle(Brush, e.Bounds)
        End Using
        TextRenderer.DrawText(e.Graphics, GetItemText(Items(e.Index)), Font, e.Bounds, Fore, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left)
    End Sub

End Class
