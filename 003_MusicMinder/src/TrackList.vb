' Shows a list of track names and paints each row by its progress state: pending, current or done.
' Load fills the rows, Begin marks the first as current, SetCurrent moves that marker and scrolls
' to keep it in view, and MarkAllDone ends the run. State is kept on each TrackItem, and each
' method that changes it calls Invalidate so OnDrawItem repaints with the matching color and font.
' Selection is turned off, so the list only shows progress.
Imports System.ComponentModel
Imports System.Drawing.Text
Imports TelnoTix

Public Class TrackList
    Inherits BetterListbox

    ''' <summary>
    ''' Hidden from the designer and not serialized, so the colors set in the constructor stay in
    ''' effect unless code changes them.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property PendingColor As Color
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property CurrentColor As Color
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property DoneColor As Color

    Public Sub New()
        MyBase.New
        PendingColor = SystemColors.WindowText
        CurrentColor = Color.FromArgb(15, 106, 128)
        DoneColor = SystemColors.GrayText
        Me.SelectionMode = SelectionMode.None
    End Sub

    Public Enum TrackState
        Pending
        Current
        Done
    End Enum

    Public Class TrackItem
        Public Property Name As String
        Public Property State As TrackState = TrackState.Pending
        Public Sub New(Name As String)
            Me.Name = Name
        End Sub
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>
    ''' The list is cleared and refilled between BeginUpdate and EndUpdate so it redraws once, and
    ''' every new row starts pending.
    ''' </summary>
    Public Sub Load(Tracks As IEnumerable(Of String))
        BeginUpdate()
        Items.Clear()
        For Each TrackPath In Tracks
            Items.Add(New TrackItem(TrackPath))
        Next
        EndUpdate()
    End Sub

    Public Sub Preview(Names As IEnumerable(Of String))
        Load(Names)
    End Sub

    Public Sub Begin()
        If Items.Count > 0 Then Item(0).State = TrackState.Current
        Invalidate()
    End Sub

    Public Sub SetCurrent(Index As Integer)
        If Index < 0 OrElse Index >= Items.Count Then Exit Sub
        ' Out-of-range indexes are ignored, and an index that is already current returns early
        ' without rewriting states or scrolling again.
        If Item(Index).State = TrackState.Current Then Exit Sub
        For J = 0 To Items.Count - 1
            Item(J).State = If(J < Index, TrackState.Done, If(J = Index, TrackState.Current, TrackState.Pending))
        Next
        ' Scrolls once the current row reaches the last visible row, so one pending row stays
        ' visible below it; with 10 visible rows and TopIndex 0, index 9 sets TopIndex to 1.
        If Index >= TopIndex + VisibleRows() - 1 Then TopIndex = Math.Max(0, Index - VisibleRows() + 2)
        Invalidate()
    End Sub

    Public ReadOnly Property CurrentName As String
        Get
            For J = 0 To Items.Count - 1
                If Item(J).State = TrackState.Current Then Return Item(J).Name
            Next
            ' Returns Nothing when no row is current, as before Begin or after MarkAllDone.
            Return Nothing
        End Get
    End Property

    Public Sub MarkAllDone()
        For J = 0 To Items.Count - 1
            Item(J).State = TrackState.Done
        Next
        Invalidate()
    End Sub

    Private Function Item(I As Integer) As TrackItem
        Return CType(Items(I), TrackItem)
    End Function

    Private Function VisibleRows() As Integer
        ' Both divisors are kept at one or more, so a zero item height or a very short client area
        ' still gives one row.
        Return Math.Max(1, ClientSize.Height \ Math.Max(1, ItemHeight))
    End Function

    Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
        If e.Index < 0 OrElse e.Index >= Items.Count Then Exit Sub
        Dim Track = Item(e.Index)
        Dim FG As Color
        Dim F As Font = Font
        Using Brush As New SolidBrush(BackColor)
            e.Graphics.FillRectangle(Brush, e.Bounds)
        End Using
        Select Case Track.State
            Case TrackState.Current
                FG = CurrentColor
                F = New Font(Font, FontStyle.Bold)
            Case TrackState.Done : FG = DoneColor
            Case Else : FG = PendingColor
        End Select
        Using Brush As New SolidBrush(FG)
            e.Graphics.DrawString(Track.Name, F, Brush, e.Bounds.X + 4, e.Bounds.Y + 1)
        End Using
        ' A bold font is made for each paint of the current row and disposed here, while the
        ' control's own Font is left alone.
        If F IsNot Font Then F.Dispose()
    End Sub

End Class
