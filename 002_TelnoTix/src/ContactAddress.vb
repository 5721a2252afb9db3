Imports System.Text

''' <summary>A VCARD ADR field with kinds or types, preferred or not.</summary>
Public Class ContactAddress
  Inherits ContactField

  ''' <summary>The (usually unstructured) PO box of this address, e.g. "319".</summary>
  Public Property PoBox As String = ""
  ''' <summary>Often ancillary information of this address not usually defined in common usage, e.g. "Suite 319".</summary>
  Public Property Extended As String = ""
  ''' <summary>Includes house number and street, e.g. "1 Infinite Loop".</summary>
  Public Property Street As String = ""
  ''' <summary>Township or city, e.g. "Chromolacustrine".</summary>
  Public Property Locality As String = ""
  ''' <summary>County or district, e.g. "Littoral".</summary>
  Public Property Region As String = ""
  ''' <summary>Mail code, zip code, or postal code, e.g. "99999".</summary>
  Public Property PostalCode As String = ""
  ''' <summary>Country, e.g. "Nightland", "Metropolitan France".</summary>
  Public Property Country As String = ""

  ''' <summary>An address, typically denoting a location to send physical mail to.</summary>
  Sub New()
  End Sub

  Public ReadOnly Property OneLine As String
    Get
      Dim Lines As New List(Of String)
      ' Blank parts are skipped. For example, Street "1 Main" and Country "X" alone give "1 Main,
      ' X".
      For Each Component In {PoBox, Extended, Street, Locality, Region, PostalCode, Country}
        If Not String.IsNullOrWhiteSpace(Component) Then Lines.Add(Component.Trim)
      Next
      Return String.Join(", ", Lines)
    End Get
  End Property
  Public ReadOnly Property Lines As String
    Get
      Dim S As New StringBuilder
      For Each Component In {PoBox, Extended, Street}
        If Not String.IsNullOrWhiteSpace(Component) Then S.AppendLine(Component.Trim)
      Next
      ' Locality, region and postal code share one line, separated by spaces; the line is omitted
      ' when all three are blank.
      Dim Last = String.Join(" ", {Locality, Region, PostalCode}.Where(Function(P) Not String.IsNullOrWhiteSpace(P)).Select(Function(P) P.Trim))
      If Last <> "" Then S.AppendLine(Last)
      If Not String.IsNullOrWhiteSpace(Country) Then S.AppendLine(Country.Trim)
      ' TrimEnd drops the final line break, and an address with no parts gives "".
      Return S.ToString.TrimEnd
    End Get
  End Property
  Public ReadOnly Property IsEmpty As Boolean
    Get
      ' Only the address components are checked; Value, Kinds and Preferred do not affect
      ' emptiness.
      Return Me.OneLine = ""
    End Get
  End Property
  ''' <summary>
  ''' This returns the one-line address instead of the inherited Value.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return Me.OneLine
  End Function
End Class
