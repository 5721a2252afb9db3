''' <summary>Shows the wait cursor from when it is made until it is disposed: <c>Using New Busy</c>.</summary>
Public NotInheritable Class Busy
    Implements IDisposable

    Private ReadOnly Before As Cursor = Cursor.Current
    Private ReadOnly WasWaiting As Boolean = Application.UseWaitCursor

    Public Sub New()
        Application.UseWaitCursor = True
        Cursor.Current = Cursors.WaitCursor
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Application.UseWaitCursor = WasWaiting
        Cursor.Current = Before
    End Sub

End Class
