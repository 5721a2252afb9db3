''' <summary>
''' What knocking on a mail server found: whether it answered, its greeting, and what its certificate says.
''' </summary>
Public Class ProbeResult
    Public Property Reached As Boolean
    Public Property Certified As Boolean
    Public Property Greeting As String = ""
    ''' <summary>When the certificate stops being good.</summary>
    Public Property Expires As Date
    ''' <summary>The names the certificate speaks for.</summary>
    Public Property GoodFor As String = ""
    ''' <summary>A host name the certificate does name, to use instead.</summary>
    Public Property Instead As String = ""
    Public Property Trouble As String = ""
End Class
