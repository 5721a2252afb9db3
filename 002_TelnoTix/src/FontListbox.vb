Imports System.ComponentModel
Public Class FontListbox

    Private MyFonts As FontFileList
    Private MySampleText As String = "AaBbCc The quick brown fox"
    ' The box around the last press that the pointer must leave before a drag starts.
    Private MyPressedBox As Rectangle

    Public Event FontSelected(Font As FontFileInfo)

    <Browsable(True)>
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property SampleText As String
        Get
            Return MySampleText
        End Get
        Set(value As String)
            MySampleText = value
            ' Repaint so every row's preview shows the new text.
            lst_Fonts.Invalidate()
        End Set
    End Property

    Public Sub LoadFonts(fonts As FontFileList)
        MyFonts = fonts
        ' Clearing first keeps repeated LoadFonts calls from stacking duplicate rows.
        lst_Fonts.Items.Clear()

        ' Each font is added once for every style in its AvailableStyles, so a font with several
        ' styles fills several rows, each with its own copy so that its Tag keeps its own style.
        For Each Font As FontFileInfo In fonts
            For Each Style As FontStyle In Font.AvailableStyles
                Dim newItem As Integer = lst_Fonts.Items.Add(New FontFileInfo(Font.FileInfo))
                lst_Fonts.Items.Item(newItem).tag = Style
            Next
        Next

    End Sub

    Public ReadOnly Property SelectedItem As FontFileInfo
        Get
            Return TryCast(lst_Fonts.SelectedItem, FontFileInfo)
        End Get
    End Property

    Private Sub lst_Fonts_MouseDown(sender As Object, e As MouseEventArgs) Handles lst_Fonts.MouseDown
        ' The drag starts in MouseMove: under Mono a drag started on the press swallows the
        ' button-up, and with it the click that selects a row.
        MyPressedBox = New Rectangle(e.X - SystemInformation.DragSize.Width \ 2, e.Y - SystemInformation.DragSize.Height \ 2,
                                     SystemInformation.DragSize.Width, SystemInformation.DragSize.Height)
    End Sub

    Private Sub lst_Fonts_MouseMove(sender As Object, e As MouseEventArgs) Handles lst_Fonts.MouseMove
        If e.Button = MouseButtons.None OrElse MyPressedBox.IsEmpty OrElse MyPressedBox.Contains(e.Location) Then Return
        MyPressedBox = Rectangle.Empty

        Dim index As Integer = lst_Fonts.SelectedIndex
        If index < 0 Then Return

        Dim Font As FontFileInfo = DirectCast(lst_Fonts.Items(index), FontFileInfo)
        DoDragDrop(Font, DragDropEffects.Copy)

    End Sub

    Private Sub lstFonts_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lst_Fonts.SelectedIndexChanged

        Dim Font As FontFileInfo = TryCast(lst_Fonts.SelectedItem, FontFileInfo)
        If Font IsNot Nothing Then
            Font.FontStyle = lst_Fonts.Items(lst_Fonts.SelectedIndex).Tag
            RaiseEvent FontSelected(Font)
        End If
    End Sub

    Public ReadOnly Property SelectedFontInfo() As FontFileInfo
        Get
            Return DirectCast(lst_Fonts.SelectedItem, FontFileInfo)
        End Get
    End Property

    Private Sub lstFonts_MeasureItem(sender As Object, e As MeasureItemEventArgs) Handles lst_Fonts.MeasureItem
        ' The list can ask for index -1 when it is empty; returning early keeps Items(-1) from
        ' being read.
        If e.Index < 0 Then Return
        ' 40 px per row: a 2 px top margin, an 18 px name line, then the 14-point preview. This
        ' overrides the designer's ItemHeight of 32 because the list is OwnerDrawVariable.
        e.ItemHeight = 40
    End Sub

    Private Sub lstFonts_DrawItem(sender As Object, e As DrawItemEventArgs) Handles lst_Fonts.DrawItem
        If e.Index < 0 Then Return

        Dim g = e.Graphics
        Dim font As FontFileInfo = DirectCast(lst_Fonts.Items(e.Index), FontFileInfo)

        e.DrawBackground()

        Dim y As Integer = e.Bounds.Top + 2

        ' Name
        Using nameFont As New Font("Segoe UI", 10, FontStyle.Bold)
            g.DrawString(font.DisplayName, nameFont, Brushes.Black, e.Bounds.Left + 4, y)
        End Using

        y += 18

        ' Preview
        Dim previewFont = font.GetPreviewFont(14, font.FontStyle)
        ' A new preview font is made for every row painted, so it is disposed straight after
        ' drawing.
        Using previewFont
            g.DrawString(MySampleText, previewFont, Brushes.Gray, e.Bounds.Left + 8, y)
        End Using

        e.DrawFocusRectangle()
    End Sub
End Class
