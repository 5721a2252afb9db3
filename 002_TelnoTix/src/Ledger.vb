Imports System.Collections.Generic
Imports System.Threading

''' <summary>A tiny timing ledger. Code notes how long each little
''' thing took -- a page's conversion, whatever a Worker reports --
''' and a single short line can say what a whole deed cost, with
''' no need to quietly recall anything. Thread-safe, and tidy when
''' the reckoning is done.</summary>
Public NotInheritable Class Ledger

    ''' <summary>
    ''' Both tables are only read or written while holding Gate, so each name's count and total
    ''' change together. Ordinal keys keep "Page" and "page" apart.
    ''' </summary>
    Private Shared ReadOnly Counts As New Dictionary(Of String, Long)(StringComparer.Ordinal)
    Private Shared ReadOnly Millis As New Dictionary(Of String, Long)(StringComparer.Ordinal)
    Private Shared ReadOnly Gate As New Object

    Private Sub New()
    End Sub

    ''' <summary>Notes that one more <paramref name="What"/> thing
    ''' took <paramref name="Took"/> milliseconds.</summary>
    Public Shared Sub Note(ByVal What As String, ByVal Took As Long)
        ' A null or empty name is dropped without being counted.
        If String.IsNullOrEmpty(What) Then Exit Sub
        SyncLock Gate
            Dim Count As Long = 0
            Counts.TryGetValue(What, Count)
            Counts(What) = Count + 1
            Dim Spent As Long = 0
            Millis.TryGetValue(What, Spent)
            ' A negative duration still counts one occurrence but adds no time.
            Millis(What) = Spent + Math.Max(0L, Took)
        End SyncLock
    End Sub

    ''' <summary>Times a short span; the moment the returned value
    ''' is disposed, the time spent since it began is noted under
    ''' <paramref name="What"/>. A single useful line:
    ''' <c>Using Ledger.Timing("Page")</c>.</summary>
    Public Shared Function Timing(ByVal What As String) As IDisposable
        Return New Stretch(What)
    End Function

    ''' <summary>Turns the book page and clears it: a short line of
    ''' what has been noted since the last turning -- <c>"Page
    ''' x12 (540 ms); Booklet x1 (1200 ms)"</c> -- busiest thing
    ''' first. Empty says so plainly.</summary>
    Public Shared Function Since() As String
        SyncLock Gate
            Dim Pieces As New List(Of String)
            ' Busiest means the largest total milliseconds, not the most notes.
            For Each Pair As KeyValuePair(Of String, Long) In Millis.OrderByDescending(Function(P) P.Value)
                Dim Count As Long = 0
                Counts.TryGetValue(Pair.Key, Count)
                Pieces.Add(Pair.Key & " x" & Count & " (" & Pair.Value & " ms)")
            Next
            ' Clearing inside the same lock puts a concurrent Note wholly in this report or
            ' wholly in the next.
            Counts.Clear()
            Millis.Clear()
            Return If(Pieces.Count = 0, "(nothing noted)", String.Join("; ", Pieces))
        End SyncLock
    End Function

    ''' <summary>Holds one timing until it is disposed, then
    ''' notes it.</summary>
    Private NotInheritable Class Stretch
        Implements IDisposable

        Private ReadOnly What As String
        Private ReadOnly Began As Stopwatch

        Public Sub New(ByVal NewWhat As String)
            ' Timing starts when the span is created, not when it is disposed.
            Began = Stopwatch.StartNew
            What = NewWhat
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Elapsed time is read here, so a Using block counts its full duration, including
            ' when it leaves by an exception.
            Ledger.Note(What, Began.ElapsedMilliseconds)
        End Sub

    End Class

End Class
