''' <summary>
''' How a deletion on the server went: whether it was committed, which UIDs were asked for, and any trouble.
''' </summary>
Public Class DeleteReport
    Public Property Committed As Boolean
    Public Property Trouble As String = ""
    Public ReadOnly Property Asked As New List(Of String)
End Class
