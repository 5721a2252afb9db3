Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

Public Module SuperImages
    ''' <summary>
    ''' Returns whether the file is an image of a recognized type.
    ''' </summary>
    ''' <param name="aFile">FileInfo object on the object in question.</param>
    Public Function IsImage(ByVal aFile As FileInfo) As Boolean
        ' A file that doesn't exist is never an image, whatever its extension.
        If aFile.Exists Then
            Dim Extension As String = SuperStrings.LCase(aFile.Extension)
            ' Only these five extensions are accepted, and the file's contents are not checked.
            If Extension = ".jpg" OrElse Extension = ".jpeg" OrElse Extension = ".png" OrElse Extension = ".bmp" OrElse Extension = ".gif" Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns whether the file is an image of a recognized type.
    ''' </summary>
    ''' <param name="aFilename">The path to the object in question.</param>
    Public Function IsImage(ByVal aFilename As String) As Boolean
        Return IsImage(New FileInfo(aFilename))
    End Function

    ''' <summary>
    ''' Crops the image to the requested size
    ''' </summary>
    ''' <param name="anImage">The image to crop.</param>
    ''' <param name="DesiredRect">The dimensions of the desired image</param>
    Public Function Crop(ByVal anImage As Image, ByVal DesiredRect As Rectangle) As Image
        ' Width and height are capped at the image's own size; X and Y are used as given.
        DesiredRect.Width = Math.Min(DesiredRect.Width, anImage.Width)
        DesiredRect.Height = Math.Min(DesiredRect.Height, anImage.Height)
        Dim CroppedImage As New Bitmap(DesiredRect.Width, DesiredRect.Height)
        Using GraphicsObject As Graphics = Graphics.FromImage(CroppedImage)
            ' The source rectangle is copied pixel for pixel to (0, 0) of the new bitmap without
            ' scaling.
            GraphicsObject.DrawImage(anImage, New Rectangle(0, 0, DesiredRect.Width, DesiredRect.Height), DesiredRect, GraphicsUnit.Pixel)
        End Using
        Return CroppedImage
    End Function

    ''' <summary>
    ''' Crops the image to the requested size
    ''' </summary>
    ''' <param name="anImage">The image to crop.</param>
    ''' <param name="DesiredHeight">Height of the new image</param>
    ''' <param name="DesiredWidth">Width of the new image</param>
    Public Function Crop(ByVal anImage As Image, ByVal DesiredHeight As Short, ByVal DesiredWidth As Short) As Image
        ' Initialize the cropper with the crop settings
        Dim DesiredRect As New Rectangle(0, 0, DesiredWidth, DesiredHeight)
        Return Crop(anImage, DesiredRect)
    End Function

    ''' <summary>
    ''' Crops the image to the requested size
    ''' </summary>
    ''' <param name="anImage">The image to crop.</param>
    ''' <param name="FromX">X coordinate of the upper-left corner of the crop</param>
    ''' <param name="FromY">Y coordinate of the upper-left corner of the crop</param>
    ''' <param name="DesiredHeight">Height of the new image</param>
    ''' <param name="DesiredWidth">Width of the new image</param>
    Public Function Crop(ByVal anImage As Image, ByVal FromX As Short, ByVal FromY As Short, ByVal DesiredHeight As Short, ByVal DesiredWidth As Short) As Image
        ' Initialize the cropper with the crop settings
        Dim DesiredRect As New Rectangle(FromX, FromY, DesiredWidth, DesiredHeight)
        Return Crop(anImage, DesiredRect)
    End Function

    ''' <summary>
    ''' Stretches the image to the requested size
    ''' </summary>
    ''' <param name="anImage">The image to stretch.</param>
    ''' <param name="DesiredSize">The dimensions of the desired image.</param>
    Public Function Stretch(ByVal anImage As Image, ByVal DesiredSize As Size) As Image
        ' This constructor scales to exactly the given width and height, ignoring the aspect
        ' ratio.
        Return New Bitmap(anImage, DesiredSize.Width, DesiredSize.Height)
    End Function

    ''' <summary>
    ''' Stretches the image to the requested size
    ''' </summary>
    ''' <param name="anImage">The image to stretch.</param>
    ''' <param name="DesiredHeight">Height of the new image</param>
    ''' <param name="DesiredWidth">Width of the new image</param>
    Public Function Stretch(ByVal anImage As Image, ByVal DesiredHeight As Short, ByVal DesiredWidth As Short) As Image
        Dim DesiredSize As New Size(DesiredWidth, DesiredHeight)
        Return Stretch(anImage, DesiredSize)
    End Function

    ''' <summary>
    ''' Scales the image (if necessary) to ensure that it spans AT LEAST the requested size
    ''' </summary>
    ''' <param name="anImage">The image to scale</param>
    ''' <param name="DesiredHeight">The desired height</param>
    ''' <param name="DesiredWidth">The desired width</param>
    Public Function Cover(ByVal anImage As Image, ByVal DesiredHeight As Short, ByVal DesiredWidth As Short) As Image
        Dim DesiredSize As New Size(DesiredWidth, DesiredHeight)
        Return Cover(anImage, DesiredSize)
    End Function

    ''' <summary>
    ''' Scales the image (if necessary) to ensure that it spans AT LEAST the requested size
    ''' </summary>
    ''' <param name="anImage">The image to scale</param>
    ''' <param name="DesiredSize">The desired size</param>
    Public Function Cover(ByVal anImage As Image, ByVal DesiredSize As Size) As Image

        ' For a 200x100 source and a 100x100 target, Cover uses ratio max(0.5, 1) = 1 and draws
        ' 200x100 at (-50, 0), so the sides are clipped. Fit uses ratio min(0.5, 1) = 0.5 and
        ' draws 100x50 at (0, 25).
        Dim Calculator As New ImageScaleCalculator(anImage.Size, DesiredSize, ImageScaleCalculator.Modes.Cover)
        Dim CroppedImage As New Bitmap(DesiredSize.Width, DesiredSize.Height)

        Using GraphicsObject As Graphics = Graphics.FromImage(CroppedImage)

            GraphicsObject.DrawImage(anImage,
                                     Calculator.AdjustedTargetRect.Left,
                                     Calculator.AdjustedTargetRect.Top,
                                     Calculator.AdjustedTargetRect.Width,
                                     Calculator.AdjustedTargetRect.Height)
        End Using

        Return CroppedImage

    End Function

    ''' <summary>
    ''' Scales the image (if necessary) to ensure that it spans AT MOST the requested size.
    ''' </summary>
    ''' <param name="anImage">The image to scale</param>
    ''' <param name="DesiredHeight">The desired height</param>
    ''' <param name="DesiredWidth">The desired width</param>
    Public Function Fit(ByVal anImage As Image, ByVal DesiredHeight As Short, ByVal DesiredWidth As Short) As Image
        Dim DesiredSize As New Size(DesiredWidth, DesiredHeight)
        Return Fit(anImage, DesiredSize)
    End Function

    ''' <summary>
    ''' Scales the image (if necessary) to ensure that it spans AT MOST the requested size.
    ''' </summary>
    ''' <param name="anImage">The image to scale</param>
    ''' <param name="DesiredSize">The desired size</param>
    Public Function Fit(ByVal anImage As Image, ByVal DesiredSize As Size) As Image
        Dim Calculator As New ImageScaleCalculator(anImage.Size, DesiredSize, ImageScaleCalculator.Modes.Fit)
        ' The result is always exactly DesiredSize. In Fit mode the margins around the drawn
        ' rectangle are never painted.
        Dim CroppedImage As New Bitmap(DesiredSize.Width, DesiredSize.Height)

        Using GraphicsObject As Graphics = Graphics.FromImage(CroppedImage)

            GraphicsObject.DrawImage(anImage,
                                     Calculator.AdjustedTargetRect.Left,
                                     Calculator.AdjustedTargetRect.Top,
                                     Calculator.AdjustedTargetRect.Width,
                                     Calculator.AdjustedTargetRect.Height)
        End Using
        Return CroppedImage
    End Function

    ''' <summary>
    ''' Reads an Image from the specified filename and ensures that, if it has
    ''' transparency, it has a format that supports transparency.
    ''' </summary>
    ''' <param name="Pathname">The path to the image file.</param>
    ''' <returns>The image file, potentially converted to PNG.</returns>
    Public Function ReadImage(ByVal Pathname As String) As Image
        Using Temp As New FileStream(Pathname, FileMode.Open, FileAccess.Read)
            Using TransientImage = Image.FromStream(Temp)
                Dim Boundary As New Rectangle(0, 0, TransientImage.Width, TransientImage.Height)
                ' Copying into a new bitmap lets the result outlive the stream and the decoded
                ' image, both of which are disposed when the Using blocks end. It also gives the
                ' copy a format that carries alpha.
                Dim Newbitmap As New Bitmap(Boundary.Width, Boundary.Height, PixelFormat.Format32bppPArgb)
                Using Graphic = Graphics.FromImage(Newbitmap)

                    ' Starting from fully transparent pixels means the source's own alpha is what
                    ' ends up in the copy.
                    Graphic.Clear(Color.Transparent)
                    Graphic.DrawImage(TransientImage, Boundary)

                End Using
                ' The caller owns the returned bitmap and must dispose it.
                ReadImage = Newbitmap
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Scales an image to the provided size using the provided scaling mode.
    ''' </summary>
    ''' <param name="anImage">The incoming image.</param>
    ''' <param name="DesiredSize">The desired size.</param>
    ''' <param name="Mode">How to resize.</param>
    ''' <returns></returns>
    Public Function Rescale(ByVal anImage As Image, ByVal DesiredSize As Size, ByVal Mode As ImageScaleCalculator.Modes) As Image
        Select Case Mode
            Case ImageScaleCalculator.Modes.Cover
                Return SuperImages.Cover(anImage, DesiredSize)
            Case ImageScaleCalculator.Modes.Fit
                Return SuperImages.Fit(anImage, DesiredSize)
            ' Stretch, and any value not handled above, stretches the image.
            Case Else
                Return SuperImages.Stretch(anImage, DesiredSize)
        End Select
    End Function

    ''' <summary>
    ''' Determines if an image has any transparency
    ''' </summary>
    ''' <param name="anImage"></param>
    ''' <returns></returns>
    Public Function HasTransparency(ByVal anImage As Image) As Boolean

        ' If there is no image, it has no transparency.
        If anImage Is Nothing Then Return False

        ' This accounts for uses of gifs
        If (anImage.PixelFormat And PixelFormat.Indexed) = PixelFormat.Indexed Then
            ' An indexed image can only hold transparency through its palette, so a palette with
            ' no entry below alpha 255 ends the check without scanning pixels. Having such an
            ' entry doesn't mean any pixel uses it, which is why the scan still follows.
            Dim Entries() As Color = anImage.Palette.Entries
            If Not Entries.Any(Function(Entry) Entry.A < 255) Then Return False
        Else
            ' A non-indexed format without an alpha channel cannot hold a transparent pixel.
            If Not Image.IsAlphaPixelFormat(anImage.PixelFormat) Then Return False
        End If

        ' Redrawing into 32bppPArgb gives every source format the same 4-byte layout, which is the
        ' only layout the scanner reads.
        Using NewBitmap As New Bitmap(anImage.Width, anImage.Height, PixelFormat.Format32bppPArgb)
            Dim ImageBounds As New Rectangle(0, 0, anImage.Width, anImage.Height)
            Using Graphic = Graphics.FromImage(NewBitmap)
                Graphic.Clear(Color.Transparent)
                Graphic.DrawImage(anImage, ImageBounds)
            End Using
            Return AnyPixelTransparent(NewBitmap)
        End Using

    End Function

    ''' <summary>
    ''' This method scans to see if there is a transparent pixel in a bitmap
    ''' </summary>
    ''' <param name="aBitmap">The source bitmap</param>
    ''' <returns>True if any pixel has alpha less than 255.</returns>
    Private Function AnyPixelTransparent(ByVal aBitmap As Bitmap) As Boolean
        Dim ImageBounds As New Rectangle(0, 0, aBitmap.Width, aBitmap.Height)
        Dim CloneData As BitmapData = aBitmap.LockBits(ImageBounds, ImageLockMode.ReadOnly, PixelFormat.Format32bppPArgb)
        Try
            ' Stride can be negative for bottom-up bitmaps, so the buffer length uses its absolute
            ' value. The row offset keeps the signed stride, so IntPtr.Add still moves to the
            ' correct row in memory.
            Dim RowBuffer(Math.Abs(CloneData.Stride) - 1) As Byte

            For Row As Integer = 0 To CloneData.Height - 1
                Marshal.Copy(IntPtr.Add(CloneData.Scan0, Row * CloneData.Stride), RowBuffer, 0, RowBuffer.Length)

                ' Only the first Width*4 bytes of each row are pixels; anything after that up to
                ' the stride is padding and is never read. For example, a width of 3 checks bytes
                ' 3, 7 and 11.
                For Column As Integer = 3 To aBitmap.Width * 4 - 1 Step 4
                    'The alpha byte is every 4th byte: BGRA, BGRA, BGRA...
                    If RowBuffer(Column) < 255 Then Return True
                Next
            Next

        Finally
            ' Unlocking in Finally also covers the early Return True from inside the loop.
            aBitmap.UnlockBits(CloneData)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Paints a transparent image against a solid background.
    ''' </summary>
    ''' <param name="anImage">The transparent image.</param>
    ''' <param name="Backdrop">The background color to fill with.</param>
    ''' <returns>The resulting image with the transparency removed.</returns>
    Public Function Flatten(ByVal anImage As Image, ByVal Backdrop As Color) As Image

        Dim NewBitmap As New Bitmap(anImage.Width, anImage.Height, PixelFormat.Format32bppPArgb)

        Using GraphicsOBJ As Graphics = Graphics.FromImage(NewBitmap)

            ' The backdrop fills first and the image is alpha-blended over it. A backdrop colour
            ' with alpha below 255 leaves the result partly transparent.
            GraphicsOBJ.Clear(Backdrop)
            GraphicsOBJ.DrawImage(anImage, New Rectangle(0, 0, anImage.Width, anImage.Height))
            ' Returning inside Using disposes only the Graphics; the caller owns the bitmap.
            Return NewBitmap

        End Using

    End Function

    ''' <summary>
    ''' Draws a transparent image against a background image.
    ''' </summary>
    ''' <param name="anImage">The foreground image.</param>
    ''' <param name="Backdrop">The background image.</param>
    ''' <param name="Mode">The mode with which to fit the background image to the foreground image.</param>
    ''' <returns>The composition of the two images.</returns>
    Public Function Flatten(ByVal anImage As Image, ByVal Backdrop As Image, Optional ByVal Mode As ImageScaleCalculator.Modes = ImageScaleCalculator.Modes.Cover) As Image
        Dim ImageBounds As New Rectangle(0, 0, anImage.Width, anImage.Height)
        Dim NewBitmap As New Bitmap(ImageBounds.Width, ImageBounds.Height, PixelFormat.Format32bppPArgb)

        Using GraphicsOBJ As Graphics = Graphics.FromImage(NewBitmap)

            ' The backdrop is rescaled to exactly the foreground's size, and the temporary copy is
            ' disposed once drawn. With Fit, its margins stay unpainted.
            Using AlteredBackdrop = Rescale(Backdrop, ImageBounds.Size, Mode)
                GraphicsOBJ.DrawImage(AlteredBackdrop, ImageBounds)
            End Using
            ' Drawing the foreground after the backdrop puts it on top; reversing the order would
            ' hide it.
            GraphicsOBJ.DrawImage(anImage, ImageBounds)

        End Using

        Return NewBitmap

    End Function

    ''' <summary>
    ''' Save an icon from the given image
    ''' </summary>
    ''' <param name="anImage">The image to be saved as an icon (Will be converted to bitmap)</param>
    ''' <param name="TargetPathname">The pathname for the icon to be saved (should end in ".ico")</param>
    Public Sub SaveAsIcon(ByVal anImage As Image, ByVal TargetPathname As String)
        ' A copy is written, so anImage itself is never the object saved. GDI+ has no icon
        ' encoder (ImageFormat.Icon writes a PNG), so IconStreamWriter writes the .ico.
        Using ConvertedImage As New Bitmap(anImage), Writer As New IconStreamWriter(TargetPathname)
            Writer.Add(ConvertedImage)
            Writer.Write()
        End Using
    End Sub

    Public Sub CopyResized(aFile As FileInfo, TargetPath As String, NewHeight As Short, NewWidth As Short, Optional RetainProperties As Boolean = True, Optional Stretch As Boolean = False)
        ' Image.FromFile keeps the file open until OldImage is disposed at End Using, which a
        ' failed Save reaches too.
        Using OldImage As Image = Image.FromFile(aFile.FullName), NewImage As Image = ScaleImage(OldImage, NewHeight, NewWidth, Stretch)
            If RetainProperties Then
                Dim SourceProperties As New ImageProperties(OldImage)
                ' This runs before Save so that whatever it sets on NewImage is present when the
                ' file is written.
                SourceProperties.CloneTo(New ImageProperties(NewImage))
            End If
            ' The output is always encoded as JPEG, whatever TargetPath ends with. Every ".jpeg"
            ' in the path, not only the extension, becomes ".jpg".
            NewImage.Save(TargetPath.Replace(".jpeg", ".jpg"), ImageFormat.Jpeg)
        End Using
    End Sub

    Public Function ScaleImage(OldImage As Image, TargetHeight As Integer, TargetWidth As Integer, Optional Stretch As Boolean = False) As Image

        ' Stretched, the copy fills the target width and height whatever the aspect ratio.
        If Stretch Then Return New Bitmap(OldImage, TargetWidth, TargetHeight)

        Dim NewHeight As Integer = TargetHeight
        ' Here / is floating-point division, rounded on assignment. For example, a 400x300 image
        ' with target 150 high and 100 wide first gives width 200. That exceeds 100, so it becomes
        ' 100x75.
        Dim NewWidth As Integer = NewHeight / OldImage.Height * OldImage.Width
        If NewWidth > TargetWidth Then
            NewWidth = TargetWidth
            ' Height is recomputed from the capped width, keeping the aspect ratio within
            ' rounding.
            NewHeight = NewWidth / OldImage.Width * OldImage.Height
        End If

        Return New Bitmap(OldImage, NewWidth, NewHeight)

    End Function
End Module

''' <summary>
''' Facilitates calculation of image scaling operations to achieve the desired result
''' </summary>
Public Class ImageScaleCalculator

    ' These are the options for what the final size of the image should seek to be
    Public Enum Modes
        ''' <summary> The image is stretched to be exactly the same size as requested </summary>
        Stretch = 0
        ''' <summary> The image is scaled to completely cover the requested size.  Some of the original image may be cropped outside the requested size. </summary>
        Cover = 1
        ''' <summary> The image is scaled to match as closely as possible to the size requested, without cropping out any of the original image </summary>
        Fit = 2
    End Enum

    ' These are the dimensions of the source image
    Public SourceSize As Size
    ' These are the dimensions of the target rectangle that the source image should aim to fit within
    Public TargetSize As Size

    ' This is the desired size mode
    Public Mode As Modes = Modes.Fit

    ' The replacement rectangle that is slightly adjusted to conform to the size request
    Public ReadOnly Property AdjustedTargetRect As Rectangle
        Get
            Dim NewHeight As Integer
            Dim NewWidth As Integer

            ' A value outside Modes matches no case and returns an empty Rectangle.
            Select Case Mode
                Case Modes.Stretch
                    Return New Rectangle(0, 0, TargetSize.Width, TargetSize.Height)
                Case Modes.Cover, Modes.Fit
                    ' Assigning a Double to an Integer rounds to the nearest even integer, so 2.5
                    ' becomes 2. The offsets are rounded separately from the unrounded products,
                    ' so edges can land a pixel off from NewWidth and NewHeight.
                    NewHeight = SourceSize.Height * Ratio
                    NewWidth = SourceSize.Width * Ratio
                    Dim LeftOffset As Integer = (TargetSize.Width - (SourceSize.Width * Ratio)) / 2
                    Dim TopOffset As Integer = (TargetSize.Height - (SourceSize.Height * Ratio)) / 2
                    Return New Rectangle(LeftOffset, TopOffset, NewWidth, NewHeight)
            End Select

        End Get
    End Property

    ' The math to escape typing this over and over
    Private ReadOnly Property Ratio As Double
        Get
            ' A zero source width or height makes these ratios Infinity or NaN, and converting
            ' them to Integer in AdjustedTargetRect then throws.
            Dim HorizRatio = (TargetSize.Width / SourceSize.Width)
            Dim VertRatio = (TargetSize.Height / SourceSize.Height)
            If Mode = Modes.Fit Then
                Return Math.Min(HorizRatio, VertRatio)
            End If
            Return Math.Max(HorizRatio, VertRatio)
        End Get
    End Property

    ''' <summary>
    ''' The default mode here is Stretch, which overrides the field's Fit initializer. A calculator
    ''' built without arguments therefore stretches.
    ''' </summary>
    Public Sub New(Optional aSourceSize As Size = Nothing, Optional aTargetSize As Size = Nothing, Optional aMode As Modes = Modes.Stretch)
        SourceSize = aSourceSize
        TargetSize = aTargetSize
        Mode = aMode
    End Sub

End Class
