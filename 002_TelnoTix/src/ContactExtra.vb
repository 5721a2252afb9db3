''' <summary>A vCard property the reader doesn't know, kept as it was read so that it is written back.</summary>
Public Class ContactExtra

  Public Property Name As String = ""
  ''' <summary>The raw parameters, without the leading semicolon, e.g. "TYPE=work".</summary>
  Public Property Parameters As String = ""
  ''' <summary>The raw value, still escaped.</summary>
  Public Property Value As String = ""

  ''' <summary>The property's line: NAME[;parameters]:value.</summary>
  Public ReadOnly Property Line As String
    Get
      Return Name & If(Parameters <> "", ";" & Parameters, "") & ":" & Value
    End Get
  End Property

End Class
