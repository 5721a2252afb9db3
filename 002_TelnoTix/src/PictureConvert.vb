''' <summary>The picture kinds GDI+ writes, for <see cref="ConvertDialog"/>. The conversion itself stays with the caller.</summary>
Public NotInheritable Class PictureConvert

    Private Sub New()
    End Sub

    ''' <summary>One kind of picture file.</summary>
    Public NotInheritable Class Kind
        ''' <summary>The name shown in the list, e.g. "JPEG".</summary>
        Public ReadOnly Property Caption As String
        ''' <summary>The usual extension, with its dot.</summary>
        Public ReadOnly Property Extension As String
        ''' <summary>Whether a quality applies.</summary>
        Public ReadOnly Property Lossy As Boolean
        ''' <summary>Every extension that names this kind.</summary>
        Friend ReadOnly Property Extensions As String()

        Friend Sub New(Caption As String, Lossy As Boolean, ParamArray Extensions As String())
            Me.Caption = Caption
            Me.Lossy = Lossy
            Me.Extensions = Extensions
            Me.Extension = Extensions(0)
        End Sub

        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class

    Public Shared ReadOnly Property Kinds As New List(Of Kind) From {
        New Kind("JPEG", True, ".jpg", ".jpeg", ".jpe", ".jfif"), New Kind("PNG", False, ".png"), New Kind("BMP", False, ".bmp", ".dib"),
        New Kind("GIF", False, ".gif"), New Kind("TIFF", False, ".tif", ".tiff")}

    ''' <summary>The kind a file's extension names, or Nothing.</summary>
    Public Shared Function KindOf(Path As String) As Kind
        Dim Extension As String = IO.Path.GetExtension(If(Path, ""))
        Return Kinds.FirstOrDefault(Function(K) K.Extensions.Contains(Extension, StringComparer.OrdinalIgnoreCase))
    End Function

    ''' <summary>The suggested target: the source's name with the kind's extension, in the same folder.</summary>
    Public Shared Function Beside(Source As String, Kind As Kind) As String
        Return IO.Path.ChangeExtension(Source, Kind.Extension)
    End Function

End Class
