''' <summary>
''' Lets the user split a set of strings between an Available list and an ordered Chosen list,
''' seeded by SetLists and read back through ChosenItems and AvailableItems. Items move by buttons,
''' double-clicks, typed entries or drag and drop, and buttons reorder the Chosen list. Every move
''' removes the text from one list and adds it to the other, and text matches ignore case. Dragging
''' runs in three steps: a left press records the item, a MouseMove past the drag box starts the
''' drag, and a DragDrop handler moves the item and clears the source.
''' </summary>
Public Class ListBuilder

    ''' <summary>
    ''' Marks a drag as started by this control, so a drop can tell its own items from text dragged
    ''' in from elsewhere.
    ''' </summary>
    Private Const DragFormatText As String = "ListBuilderItem"
    ''' <summary>
    ''' The list a drag came from, set when a drag starts and cleared by the drop handlers; Nothing
    ''' when the dropped text has no source list here.
    ''' </summary>
    Dim _dragSourceList As ListBox = Nothing
    ''' <summary>
    ''' The list and item of the last left press, and the box around it that the pointer must
    ''' leave before a drag starts.
    ''' </summary>
    Dim _pressedList As ListBox = Nothing
    Dim _pressedIndex As Integer
    Dim _pressedBox As Rectangle

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Both lists are emptied first, so each call replaces the contents rather than appending.
    ''' Strings are added as given, so the two inputs are not checked against each other for
    ''' duplicates.
    ''' </summary>
    Public Sub SetLists(Available As IEnumerable(Of String), Chosen As IEnumerable(Of String))
        lst_Available.Items.Clear()
        lst_Chosen.Items.Clear()

        For Each I As String In Chosen
            lst_Chosen.Items.Add(I)
        Next

        For Each I As String In Available
            lst_Available.Items.Add(I)
        Next
    End Sub

    ''' <summary>
    ''' Returns a new list of strings in display order, so changing it does not change the list box.
    ''' </summary>
    Public ReadOnly Property ChosenItems As List(Of String)
        Get
            Return lst_Chosen.Items.Cast(Of Object).Select(Function(O) O.ToString()).ToList()
        End Get
    End Property

    Public ReadOnly Property AvailableItems As List(Of String)
        Get
            Return lst_Available.Items.Cast(Of Object).Select(Function(O) O.ToString()).ToList()
        End Get
    End Property


    Private Sub cmd_MoveRight_Click(Sender As Object, E As EventArgs) Handles cmd_MoveRight.Click
        TransferSelected(lst_Available, lst_Chosen)
    End Sub

    Private Sub cmd_MoveLeft_Click(Sender As Object, E As EventArgs) Handles cmd_MoveLeft.Click
        TransferSelected(lst_Chosen, lst_Available)
    End Sub

    Private Sub cmd_MoveUp_Click(Sender As Object, E As EventArgs) Handles cmd_MoveUp.Click
        MoveSelectedItem(lst_Chosen, -1)
    End Sub

    Private Sub cmd_MoveDown_Click(Sender As Object, E As EventArgs) Handles cmd_MoveDown.Click
        MoveSelectedItem(lst_Chosen, 1)
    End Sub


    Private Sub cmd_Add_Click(Sender As Object, E As EventArgs) Handles cmd_Add.Click
        Dim NewItem As String = txt_Custom.Text.Trim()
        If NewItem.Length = 0 Then Return

        ' Text already chosen, in any casing, is ignored and the text box keeps it, so typing
        ' "abc" while "ABC" is chosen does nothing.
        If lst_Chosen.Items.Cast(Of Object).Any(Function(O) O.ToString().Equals(NewItem, StringComparison.OrdinalIgnoreCase)) Then
            Return
        End If

        ' Text already in Available moves across rather than being duplicated, and it arrives with
        ' the casing the user typed.
        If lst_Available.Items.Cast(Of Object).Any(Function(O) O.ToString().Equals(NewItem, StringComparison.OrdinalIgnoreCase)) Then
            Dim ExistingIndex As Integer = FindItem(lst_Available, NewItem)
            If ExistingIndex >= 0 Then
                lst_Available.Items.RemoveAt(ExistingIndex)
                lst_Chosen.Items.Add(NewItem)
            End If
        Else
            lst_Chosen.Items.Add(NewItem)
        End If
        ' The box is cleared only after the text was added or moved.
        txt_Custom.Clear()
    End Sub

    Private Sub txt_Custom_KeyDown(Sender As Object, E As KeyEventArgs) Handles txt_Custom.KeyDown
        If E.KeyCode = Keys.Enter Then
            cmd_Add_Click(Sender, EventArgs.Empty)
            ' Stops the Enter key from being passed on to the text box once it has triggered the
            ' add.
            E.SuppressKeyPress = True
        End If
    End Sub

    Private Sub lst_Available_DoubleClick(Sender As Object, E As EventArgs) Handles lst_Available.DoubleClick
        TransferSelected(lst_Available, lst_Chosen)
    End Sub

    Private Sub lst_Chosen_DoubleClick(Sender As Object, E As EventArgs) Handles lst_Chosen.DoubleClick
        TransferSelected(lst_Chosen, lst_Available)
    End Sub


    Private Sub lst_Available_MouseDown(Sender As Object, E As MouseEventArgs) Handles lst_Available.MouseDown
        BeginDragFromList(lst_Available, E)
    End Sub

    Private Sub lst_Chosen_MouseDown(Sender As Object, E As MouseEventArgs) Handles lst_Chosen.MouseDown
        BeginDragFromList(lst_Chosen, E)
    End Sub

    Private Sub BeginDragFromList(Source As ListBox, E As MouseEventArgs)
        ' Each press forgets the last one, so a later move never drags an item from it.
        _pressedList = Nothing
        If E.Button <> MouseButtons.Left Then Return

        Dim Index As Integer = Source.IndexFromPoint(E.Location)
        If Index < 0 Then Return

        ' The drag starts in MouseMove: under Mono a drag started on the press swallows the
        ' button-up, and with it every click and double-click.
        _pressedList = Source
        _pressedIndex = Index
        ' The box is centred on the press point and is one system drag size wide and high; if that
        ' size were 4 by 4, a press at (10,10) gives a box from (8,8), and moves up to (11,11)
        ' stay inside it.
        _pressedBox = New Rectangle(E.X - SystemInformation.DragSize.Width \ 2, E.Y - SystemInformation.DragSize.Height \ 2,
                                    SystemInformation.DragSize.Width, SystemInformation.DragSize.Height)
    End Sub

    Private Sub List_MouseMove(Sender As Object, E As MouseEventArgs) Handles lst_Available.MouseMove, lst_Chosen.MouseMove
        ' Moves that are not left drags, happen over the other list, or stay inside the press box
        ' start nothing.
        If E.Button <> MouseButtons.Left OrElse Sender IsNot _pressedList OrElse _pressedBox.Contains(E.Location) Then Return
        _dragSourceList = _pressedList
        ' Clearing the press means a single press starts at most one drag.
        _pressedList = Nothing

        ' On Windows DoDragDrop does not return until the drop ends, so the DragDrop handlers run
        ' inside this call. Under Mono it returns once the button is released, and on a busy machine
        ' the drop is handled after it, so the drop handlers, not this call, forget the source. The
        ' item also travels under DragFormatText. Text dropped from outside lacks it, so its drop
        ' forgets a source that a cancelled drag, or one dropped elsewhere, left behind, and removes
        ' nothing.
        Dim Item As New DataObject(DataFormats.Text, _dragSourceList.Items(_pressedIndex).ToString())
        Item.SetData(DragFormatText, True)
        _dragSourceList.DoDragDrop(Item, DragDropEffects.Move)
    End Sub

    Private Sub lst_Available_DragEnter(Sender As Object, E As DragEventArgs) Handles lst_Available.DragEnter
        ' Any text is accepted, including text from outside this control; such drops only add the
        ' item.
        If E.Data.GetDataPresent(DataFormats.Text) Then
            E.Effect = DragDropEffects.Move
        End If
    End Sub

    Private Sub lst_Chosen_DragEnter(Sender As Object, E As DragEventArgs) Handles lst_Chosen.DragEnter
        If E.Data.GetDataPresent(DataFormats.Text) Then
            E.Effect = DragDropEffects.Move
        End If
    End Sub

    Private Sub lst_Available_DragDrop(Sender As Object, E As DragEventArgs) Handles lst_Available.DragDrop
        ' The text is read before the marker check, so foreign text is still added.
        Dim Payload As String = E.Data.GetData(DataFormats.Text).ToString()
        If Not E.Data.GetDataPresent(DragFormatText) Then _dragSourceList = Nothing

        ' A drag that starts and ends in Available leaves it unchanged.
        If _dragSourceList Is lst_Available Then Return

        ' With no source list, as for foreign text, nothing is removed and the text is only added.
        RemoveItemByText(_dragSourceList, Payload)

        lst_Available.Items.Add(Payload)
        _dragSourceList = Nothing
    End Sub

    Private Sub lst_Chosen_DragDrop(Sender As Object, E As DragEventArgs) Handles lst_Chosen.DragDrop
        Dim Payload As String = E.Data.GetData(DataFormats.Text).ToString()
        If Not E.Data.GetDataPresent(DragFormatText) Then _dragSourceList = Nothing

        ' Drop coordinates arrive in screen space and must be converted before they can be matched
        ' to an item.
        Dim Pt As Point = lst_Chosen.PointToClient(New Point(E.X, E.Y))
        Dim DropIndex As Integer = lst_Chosen.IndexFromPoint(Pt)

        If _dragSourceList Is lst_Chosen Then
            Dim SrcIndex As Integer = FindItem(lst_Chosen, Payload)

            ' Dropping onto the item's own row, or below the last row where no index is found,
            ' leaves the order unchanged.
            If SrcIndex >= 0 AndAlso DropIndex >= 0 AndAlso SrcIndex <> DropIndex Then
                lst_Chosen.Items.RemoveAt(SrcIndex)
                ' Removal shortens the list, so with 3 items, dragging index 0 onto index 2
                ' inserts at 2, which is now the end.
                If DropIndex > lst_Chosen.Items.Count Then DropIndex = lst_Chosen.Items.Count
                lst_Chosen.Items.Insert(DropIndex, Payload)
                lst_Chosen.SelectedIndex = DropIndex
            End If
        Else
            RemoveItemByText(_dragSourceList, Payload)

            If DropIndex >= 0 Then
                lst_Chosen.Items.Insert(DropIndex, Payload)
                lst_Chosen.SelectedIndex = DropIndex
            Else
                lst_Chosen.Items.Add(Payload)
                lst_Chosen.SelectedIndex = lst_Chosen.Items.Count - 1
            End If
        End If
        _dragSourceList = Nothing
    End Sub

    Private Sub TransferSelected(Source As ListBox, Target As ListBox)
        If Source.SelectedIndex < 0 Then Return
        ' Text and index are taken before removal, since removing the item changes the selection.
        Dim Txt As String = Source.SelectedItem.ToString()
        Dim SrcIndex As Integer = Source.SelectedIndex

        Source.Items.RemoveAt(SrcIndex)
        Target.Items.Add(Txt)

        Target.SelectedIndex = Target.Items.Count - 1
        ' Keeps a selection near the old position: with 3 items and index 2 moved away, index
        ' min(2, 1) = 1 is selected.
        If Source.Items.Count > 0 Then Source.SelectedIndex = Math.Min(SrcIndex, Source.Items.Count - 1)
    End Sub

    Private Sub MoveSelectedItem(Lst As ListBox, Offset As Integer)
        Dim CurrentIndex As Integer = Lst.SelectedIndex
        If CurrentIndex < 0 Then Return
        Dim TargetIndex As Integer = CurrentIndex + Offset
        ' Moves past either end are ignored, so Up on the first item and Down on the last do
        ' nothing.
        If TargetIndex < 0 OrElse TargetIndex >= Lst.Items.Count Then Return
        Dim CurrentItemToMove = Lst.Items(CurrentIndex)
        Lst.Items.RemoveAt(CurrentIndex)
        Lst.Items.Insert(TargetIndex, CurrentItemToMove)
        Lst.SelectedIndex = TargetIndex
    End Sub

    ''' <summary>
    ''' Returns the first case-insensitive match, or -1 when there is none.
    ''' </summary>
    Private Function FindItem(Lst As ListBox, Text As String) As Integer
        For I As Integer = 0 To Lst.Items.Count - 1
            If Lst.Items(I).ToString().Equals(Text, StringComparison.OrdinalIgnoreCase) Then Return I
        Next
        Return -1
    End Function

    Private Sub RemoveItemByText(Lst As ListBox, Text As String)
        ' Drops of foreign text pass Nothing here, and then nothing is removed.
        If Lst Is Nothing Then Return
        Dim Index As Integer = FindItem(Lst, Text)
        If Index >= 0 Then Lst.Items.RemoveAt(Index)
    End Sub
End Class
