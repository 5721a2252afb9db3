Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' Writes one multi-size .ico file from bitmaps, since GDI+ has no ICO encoder. Images of 256 pixels
''' and up are stored as PNG, smaller ones as 32-bit DIBs.
''' </summary>
Public Class IconStreamWriter
    Implements IDisposable

    Private ReadOnly _Path As String
    Private ReadOnly _Images As New List(Of Bitmap)

    Public Sub New(Path As String)
        _Path = Path
    End Sub

    ''' <summary>Adds an image; the caller keeps it and disposes it.</summary>
    Public Sub Add(Picture As Bitmap)
        _Images.Add(Picture)
    End Sub

    ''' <summary>Writes the icon file with every image added.</summary>
    Public Sub Write()
        Dim Entries As New List(Of Byte())
        For Each Picture In _Images
            Entries.Add(If(Picture.Width >= 256, AsPng(Picture), AsDib(Picture)))
        Next
        Using Stream As New FileStream(_Path, FileMode.Create, FileAccess.Write), Writer As New BinaryWriter(Stream)
            Writer.Write(0US)
            Writer.Write(1US)
            Writer.Write(CUShort(_Images.Count))
            Dim Offset As Integer = 6 + 16 * _Images.Count
            For I As Integer = 0 To _Images.Count - 1
                ' A width or height of 256 is written as 0.
                Writer.Write(CByte(_Images(I).Width And 255))
                Writer.Write(CByte(_Images(I).Height And 255))
                Writer.Write(CByte(0))
                Writer.Write(CByte(0))
                Writer.Write(1US)
                Writer.Write(32US)
                Writer.Write(Entries(I).Length)
                Writer.Write(Offset)
                Offset += Entries(I).Length
            Next
            For Each Entry In Entries
                Writer.Write(Entry)
            Next
        End Using
    End Sub

    Private Shared Function AsPng(Picture As Bitmap) As Byte()
        Using Stream As New MemoryStream()
            Picture.Save(Stream, ImageFormat.Png)
            Return Stream.ToArray()
        End Using
    End Function

    ''' <summary>A BITMAPINFOHEADER of double height, the BGRA rows bottom-up, then an empty AND mask.</summary>
    Private Shared Function AsDib(Picture As Bitmap) As Byte()
        Dim W As Integer = Picture.Width, H As Integer = Picture.Height
        Dim Pixels(W * H * 4 - 1) As Byte
        Dim Data = Picture.LockBits(New Rectangle(0, 0, W, H), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Try
            For Row As Integer = 0 To H - 1
                Runtime.InteropServices.Marshal.Copy(Data.Scan0 + Row * Data.Stride, Pixels, (H - 1 - Row) * W * 4, W * 4)
            Next
        Finally
            Picture.UnlockBits(Data)
        End Try
        Dim MaskStride As Integer = ((W + 31) \ 32) * 4
        Using Stream As New MemoryStream(), Writer As New BinaryWriter(Stream)
            Writer.Write(40)
            Writer.Write(W)
            Writer.Write(H * 2)
            Writer.Write(1US)
            Writer.Write(32US)
            Writer.Write(0)
            Writer.Write(Pixels.Length + MaskStride * H)
            Writer.Write(0)
            Writer.Write(0)
            Writer.Write(0)
            Writer.Write(0)
            Writer.Write(Pixels)
            Writer.Write(New Byte(MaskStride * H - 1) {})
            Writer.Flush()
            Return Stream.ToArray()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Images.Clear()
    End Sub

End Class
