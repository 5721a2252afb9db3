Imports System.ComponentModel

''' <summary>A 3×3 grid of cells, one for each <see cref="Orientations"/> value, that shows and picks where a crop is anchored.</summary>
<DesignerCategory("Code")>
<DefaultEvent("OrientationChanged")>
Public Class OrientationGrid
    Inherits Control

    ''' <summary>
    ''' Center, index 4 in the row-by-row numbering, is chosen until something else is set.
    ''' </summary>
    Private _Orientation As Orientations = Orientations.Center

    ''' <summary>Raised when the chosen cell changes, from code or from a click.</summary>
    Public Event OrientationChanged As EventHandler
    ''' <summary>Raised on every click on a cell, including the cell already chosen.</summary>
    Public Event OrientationClicked As EventHandler

    Public Sub New()
        ' The control paints itself in OnPaint. ResizeRedraw repaints all of it on a resize, since
        ' every cell's bounds scale with Width and Height.
        SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        Size = New Size(52, 52)
    End Sub

    Public Property Orientation As Orientations
        Get
            Return _Orientation
        End Get
        Set(value As Orientations)
            ' Setting the same cell again raises nothing, so OrientationChanged fires only on a
            ' real change; OnMouseDown still raises OrientationClicked for that case.
            If value = _Orientation Then Exit Property
            _Orientation = value
            Invalidate()
            RaiseEvent OrientationChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Private Function CellBounds(Index As Integer) As Rectangle
        ' Integer division: a 52-pixel width gives cells 17 wide, leaving the last pixel column
        ' outside every cell.
        Dim CellW As Integer = Width \ 3, CellH As Integer = Height \ 3
        Return New Rectangle((Index Mod 3) * CellW, (Index \ 3) * CellH, CellW, CellH)
    End Function

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' The size check keeps the division below away from a zero width.
        If e.Button <> MouseButtons.Left OrElse Width < 3 OrElse Height < 3 Then Exit Sub
        ' Example: on a 52×52 grid, a click at (40, 10) gives column 120\52 = 2 and row 30\52 = 0,
        ' which is TopRight; Math.Min caps both at 2.
        Dim Column As Integer = Math.Min(2, e.X * 3 \ Width), Row As Integer = Math.Min(2, e.Y * 3 \ Height)
        ' Row * 3 + Column is the enum's own numbering, so the cast lands on the matching value.
        Orientation = CType(Row * 3 + Column, Orientations)
        RaiseEvent OrientationClicked(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim Fore As Color = If(Enabled, ForeColor, Color.Gray)
        Using Edge As New Pen(Fore), Fill As New SolidBrush(Fore)
            For Index As Integer = 0 To 8
                Dim Cell As Rectangle = CellBounds(Index)
                ' Shrinking each cell by 3 pixels on every side leaves a 6-pixel gap between
                ' neighbours.
                Cell.Inflate(-3, -3)
                If Index = CInt(_Orientation) Then
                    e.Graphics.FillRectangle(Fill, Cell)
                Else
                    e.Graphics.DrawRectangle(Edge, Cell)
                End If
            Next
        End Using
    End Sub

End Class
