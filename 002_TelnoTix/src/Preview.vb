Imports System.Drawing.Drawing2D
Imports System.IO

''' <summary>
''' Shows one selected document.
''' 
''' Pictures show through AlbumArt.In_ (a file, or the folder's cover art) and
''' the catalogue's own Pictures function, so a picture the catalogue holds in
''' the database previews just as well.
''' Anything that has no picture falls to an Unavailable notice, as does
''' anything it's not wanted for: if Previewable answers no, the document isn't
''' opened at all.
''' 
''' Text is read instead where it's worth reading: if AsText is wired up and
''' answers yes for a document, the first part of the file is drawn on a white
''' page instead of an image.
''' </summary>
<System.ComponentModel.DesignerCategory("Code")>
<System.ComponentModel.DefaultProperty("Caption")>
Public Class PreviewBox
    Inherits Control

    ' === What it's asked ===

    ' The file or folder asked for, remembered only so it isn't asked twice.
    Private _Path As String = ""

    ' The name under the picture.
    Private _Caption As String = ""

    ' The file's own name under the picture, on by default.
    ' Off, there's room for more of the picture itself.
    Private _ShowCaption As Boolean = True

    ' What's showing: a picture, or some words.
    Private Picture As Image = Nothing
    Private Words As String = ""

    ' === Concurrency ===

    ' The Present doesn't wait for its picture: it's fetched in the background,
    ' carrying this number with it.
    ' If a later Present has moved on by the time the picture's back, it's thrown away.
    Private Asked As Integer = 0

    ' === Setup ===

    ' Room the caption's line and its band of air need.
    Private Const CaptionRoom As Integer = 34

    ' How many characters of a file are read to show.
    Private Const TextRoom As Integer = 8192

    ' === What's it do for you ===

    ' Should this document be shown as text?
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property AsText As Func(Of String, Boolean) = Nothing

    ' Is this document worth a preview at all?
    ' When Previewable answers no, the document's not opened: it's shown as unavailable instead.
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Previewable As Func(Of String, Boolean) = Nothing

    ' The picture the catalogue holds for this document,
    ' at up to this many pixels; Nothing if none.
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Pictures As Func(Of String, Integer, Image) = Nothing

    ' What to show when there's nothing to show for a document.
    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.DefaultValue("Preview unavailable for the selected document type.")>
    Public Property Unavailable As String = "Preview unavailable for the selected document type."

    ' === Your ground truth ===

    ' Was the latest document refused or left without a picture?
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Refused As Boolean
        Get
            Return _Refused
        End Get
    End Property
    Private _Refused As Boolean = False

    ' === Presentation ===

    Private ReadOnly ReadingFont As New Font("Consolas", 7.5!)

    Public Sub New()
        ' ResizeRedraw repaints everything on resize, which the centred picture and caption need.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        Me.BackColor = SystemColors.Window
        Me.ForeColor = SystemColors.WindowText
        Me.Size = New Size(260, 260)
    End Sub

    ' === The picture being shown ===

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Source As String
        Get
            Return _Path
        End Get
    End Property

    ' The words being shown, if any.
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Showing As String
        Get
            Return Words
        End Get
    End Property

    ' Is a picture being shown?
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property HasPicture As Boolean
        Get
            Return Picture IsNot Nothing
        End Get
    End Property

    ' Show this file.
    ' Empty "" means nothing is selected.
    ' Doesn't wait for the picture: asks in the background and shows it when it's back.
    ' If Previewable says no, doesn't touch it.
    Public Sub Present(ByVal FullPath As String)
        Dim Showing As String = If(FullPath, "")
        ' The same path again, ignoring case, does nothing, so reselecting a document doesn't
        ' refetch it. Nothing is treated as "".
        If String.Equals(Showing, _Path, StringComparison.OrdinalIgnoreCase) Then Return

        _Path = Showing
        _Caption = SafeName(Showing)

        ' The old picture and words are dropped at once, so "..." shows while the new one is
        ' fetched instead of the previous document.
        Hand(Nothing)
        Words = ""
        _Refused = False

        If _Path = "" Then
            Invalidate()
            Return
        End If

        If Not Wanted_(_Path) Then
            ' Anything still on its way belongs to an older document now.
            Asked += 1
            _Refused = True
            Invalidate()
            Return
        End If

        Fetch()
        Invalidate()
    End Sub

    ' Does the catalogue want a preview of this document?
    ' If Previewable is nothing, everything is wanted.
    Private Function Wanted_(ByVal FullPath As String) As Boolean
        Dim Answer = Previewable
        If Answer Is Nothing Then Return True
        Try
            Return Answer(FullPath)
        Catch ex As Exception
            ' A Previewable that throws counts as yes, so a faulty filter never hides a preview.
            Return True
        End Try
    End Function

    ' Nothing to show.
    Public Sub Clear()
        Present("")
    End Sub

    Private Sub Fetch()
        Asked += 1
        ' Each fetch takes a new number; only the result carrying the latest number is shown, so a
        ' slow answer for an earlier document can never replace a newer one. The comparison runs
        ' on the UI thread, where Asked is changed.
        Dim Number As Integer = Asked
        ' The thumbnail size asked for is the control's shorter side, kept between 64 and 512:
        ' 260x260 asks 260, 40x300 asks 64, 900x700 asks 512.
        Dim ThumbSize = Math.Max(64, Math.Min(512, Math.Min(Width, Height)))

        ' Words, if it asks for words.
        ' Else, a picture.
        If AsText IsNot Nothing AndAlso Asks(_Path) Then
            Dim Showing = _Path
            Task.Run(Sub()
                         Dim File = Head(Showing)
                         Try
                             If IsDisposed OrElse Not IsHandleCreated Then Return
                             BeginInvoke(Sub()
                                             If Number = Asked AndAlso Not IsDisposed Then
                                                 Words = File
                                                 Invalidate()
                                             End If
                                         End Sub)
                         Catch
                         End Try
                     End Sub)
            Return
        End If

        Dim Source = _Path                  ' what to show: the document itself...
        Dim Art = AlbumArt.In_(_Path)       ' ...or this folder's cover.
        If Art <> "" Then Source = Art

        Dim CatalogueHolds = Pictures
        Task.Run(Sub()
                     ' A copy of the catalogue's picture, or a thumbnail of the file.
                     Dim holding As Image = Nothing
                     If CatalogueHolds IsNot Nothing Then
                         Try
                             Dim File = CatalogueHolds(Source, ThumbSize)
                             ' The catalogue's image is copied into a new Bitmap, so this control
                             ' owns and disposes its own picture and never disposes the one the
                             ' catalogue handed over.
                             If File IsNot Nothing Then holding = New Bitmap(File)
                         Catch
                             holding = Nothing
                         End Try
                     Else
                         holding = Thumbnails.Of_(Source, ThumbSize, False)
                     End If

                     Try
                         If IsDisposed OrElse Not IsHandleCreated Then
                             If holding IsNot Nothing Then holding.Dispose()
                             Return
                         End If
                         BeginInvoke(Sub()
                                         If Number = Asked AndAlso Not IsDisposed Then
                                             If holding Is Nothing Then
                                                 _Refused = True
                                             Else
                                                 Hand(holding)
                                             End If
                                             Invalidate()
                                         ElseIf holding IsNot Nothing Then
                                             holding.Dispose()
                                         End If
                                     End Sub)
                     Catch
                         ' If the handle goes away between the check and BeginInvoke, the call
                         ' throws and the picture would otherwise be lost undisposed.
                         If holding IsNot Nothing Then holding.Dispose()
                     End Try
                 End Sub)
    End Sub

    ' Should this document be shown as text?
    Private Function Asks(ByVal FullPath As String) As Boolean
        Try
            Return AsText.Invoke(FullPath)
        Catch
            ' An AsText that throws counts as no, and the document falls through to the picture
            ' path.
            Return False
        End Try
    End Function

    ' Reads just enough of the file to show.
    Private Shared Function Head(ByVal FullPath As String) As String
        Try
            ' True lets the reader pick the encoding from a byte order mark. At most TextRoom
            ' characters are returned.
            Using ShowFile As New StreamReader(FullPath, True)
                Dim HeadRoom As Char() = New Char(TextRoom - 1) {}
                Dim CharsRead = ShowFile.Read(HeadRoom, 0, HeadRoom.Length)
                ' An empty file and an unreadable one still give non-empty words, so a text
                ' document shows a notice on the page rather than Unavailable.
                If CharsRead <= 0 Then Return "(empty)"
                Return New String(HeadRoom, 0, CharsRead)
            End Using
        Catch ex As Exception
            Return "(could not be read)"
        End Try
    End Function

    Private Sub Hand(ByVal Fresh As Image)
        Dim Withdrawn = Picture
        Picture = Fresh
        If Withdrawn IsNot Nothing Then Withdrawn.Dispose()
    End Sub

    ' Shows the file's name under the picture.
    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.DefaultValue(True)>
    <System.ComponentModel.Description("Show the file's name under the picture.")>
    Public Property ShowCaption As Boolean
        Get
            Return _ShowCaption
        End Get
        Set(ByVal Show As Boolean)
            _ShowCaption = Show
            Invalidate()
        End Set
    End Property

    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.DefaultValue("")>
    Public Property Caption As String
        Get
            Return _Caption
        End Get
        Set(ByVal Name As String)
            _Caption = If(Name, "")
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim Draw = e.Graphics
        Draw.SmoothingMode = SmoothingMode.AntiAlias
        Using BackColor As New SolidBrush(Me.BackColor)
            Draw.FillRectangle(BackColor, ClientRectangle)
        End Using

        If _Path = "" Then Middle(Draw, "Nothing selected.") : Return

        ' An 8 pixel margin all round; the caption's room comes off the bottom only when it's
        ' shown.
        Dim Room As Rectangle = New Rectangle(8, 8, Width - 16, Height - 16 - If(_ShowCaption, CaptionRoom, 0))
        ' Below 9 pixels either way there's no room to draw, and only the caption is painted.
        If Room.Width > 8 AndAlso Room.Height > 8 Then Me.Draw(Draw, Room)

        If _ShowCaption Then Underneath(Draw)
    End Sub

    ' Words, if there's any.
    ' Else, the picture, or a notice saying why there's none.
    Private Sub Draw(ByVal Surface As Graphics, ByVal Room As Rectangle)
        ' Words are checked first, so text, including its notices, always takes precedence over
        ' the picture state.
        If Words <> "" Then Read_(Surface, Room) : Return

        ' Refused, or still waiting.
        If _Refused Then Middle(Surface, Unavailable) : Return
        If Picture Is Nothing Then Middle(Surface, "...") : Return

        ' Aspect ratio kept, never enlarged, centered.
        Dim Scale As Double = Math.Min(Room.Width / Picture.Width, Room.Height / Picture.Height)
        ' Never enlarged: a 100x50 picture stays 100x50. A 1000x500 picture in a 244x210 room
        ' scales by 0.244 to 244x122.
        Scale = Math.Min(1, Scale)

        Dim Width = Math.Max(1, CInt(Picture.Width * Scale))
        Dim Height = Math.Max(1, CInt(Picture.Height * Scale))
        ' Centred with integer halves: 244x122 in a 210-high room sits (210-122)\2 = 44 pixels
        ' down; an odd spare pixel goes right or below.
        Dim At = New Rectangle(Room.Left + (Room.Width - Width) \ 2, Room.Top + (Room.Height - Height) \ 2, Width, Height)

        Dim Was = Surface.InterpolationMode
        Surface.InterpolationMode = InterpolationMode.HighQualityBicubic
        Surface.DrawImage(Picture, At)
        ' The interpolation mode is put back so later drawing on the same Graphics isn't affected.
        Surface.InterpolationMode = Was

        ' Just a thin mark around its bounds.
        Using Edge As New Pen(Color.FromArgb(40, ForeColor))
            Surface.DrawRectangle(Edge, At)
        End Using
    End Sub

    ' The first part of the file, on a white page, in Consolas.
    Private Sub Read_(ByVal Surface As Graphics, ByVal Room As Rectangle)
        Using Page As New SolidBrush(Color.White)
            Surface.FillRectangle(Page, Room)
        End Using
        Using Edge As New Pen(Color.FromArgb(40, ForeColor))
            Surface.DrawRectangle(Edge, Room)
        End Using

        Dim Where = New RectangleF(Room.Left + 7, Room.Top + 6, Room.Width - 14, Room.Height - 12)
        ' LineLimit draws only whole lines; text past the bottom of the page is cut, not shrunk.
        Dim Lay = New StringFormat(StringFormatFlags.LineLimit) With {.Trimming = StringTrimming.None}
        Using Ink As New SolidBrush(Color.FromArgb(210, 20, 20, 20))
            Surface.DrawString(Words, ReadingFont, Ink, Where, Lay)
        End Using
    End Sub

    ' Draws the caption underneath the picture.
    Private Sub Underneath(ByVal Surface As Graphics)
        ' The caption band starts 2 pixels into CaptionRoom and is 30 tall, ending 2 pixels above
        ' the bottom edge.
        Dim Strip = New RectangleF(8, Height - CaptionRoom + 2, Width - 16, 30)
        Dim style = New StringFormat() With {
            .Alignment = StringAlignment.Center,
            .LineAlignment = StringAlignment.Center,
            .Trimming = StringTrimming.EllipsisCharacter,
            .FormatFlags = StringFormatFlags.NoWrap
        }
        Using Ink As New SolidBrush(ForeColor)
            Surface.DrawString(_Caption, Font, Ink, Strip, style)
        End Using
    End Sub

    Private Sub Middle(ByVal Surface As Graphics, ByVal Says As String)
        Dim style = New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
        Using Ink As New SolidBrush(Color.FromArgb(140, ForeColor))
            ' Notices are centred on the whole control, ignoring the caption's room.
            Surface.DrawString(Says, Font, Ink, New RectangleF(0, 0, Width, Height), style)
        End Using
    End Sub

    ' A bigger window can hold a bigger thumbnail.
    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        ' The picture is smaller than the box now has room for: fetch it again.
        If Words = "" AndAlso _Path <> "" AndAlso Picture IsNot Nothing AndAlso
           Picture.Width < Width - 32 AndAlso Picture.Height < Height - 80 Then Fetch()
    End Sub

    ' === Identification ===

    ' The name under the picture: after the last separator.
    ' If it cannot be made sense of, the whole path is shown.
    Private Shared Function SafeName(ByVal FullPath As String) As String
        Try
            If FullPath = "" Then Return ""
            ' The trailing separator is trimmed first, so a folder path ending in a separator
            ' still gives the folder's name.
            Return Path.GetFileName(FullPath.TrimEnd(Path.DirectorySeparatorChar))
        Catch ex As Exception
            Return FullPath
        End Try
    End Function

    Protected Overrides Sub Dispose(ByVal disposing_ As Boolean)
        If disposing_ Then
            ' Disposes the picture being shown.
            Hand(Nothing)
            ReadingFont.Dispose()
        End If
        MyBase.Dispose(disposing_)
    End Sub

End Class


''' <summary>
''' A thin bar showing how far along something is, such as playback or volume.
'''
''' A click sets it; if Slides is on, dragging along the bar keeps moving it.
''' Grip draws a round knob at the end of the filled part.
''' Faded draws it dim and unfilled, as for a muted volume.
''' </summary>
Public Class Rail
    Inherits Control

    Public Sub New()
        ' SupportsTransparentBackColor has to be set before BackColor is made Transparent; Windows
        ' Forms refuses a transparent back colour otherwise.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor, True)
        Me.BackColor = Color.Transparent
        Me.Size = New Size(100, 20)
        Me.Cursor = Cursors.Hand
    End Sub

    Public Event Moved(ByVal Fraction As Single)

    ' How far along, between 0 and 1.
    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.DefaultValue(0.0F)>
    <System.ComponentModel.Description("How much of the bar is filled, 0 to 1.")>
    Public Property Fraction As Single
        Get
            Return _Fraction
        End Get
        Set(ByVal value As Single)
            ' Values outside 0 to 1 are clamped, and setting the value it already has doesn't
            ' repaint.
            Dim Within As Single = Math.Max(0.0F, Math.Min(1.0F, value))
            If _Fraction <> Within Then
                _Fraction = Within
                Invalidate()
            End If
        End Set
    End Property
    Private _Fraction As Single = 0.0F

    ' Colours.

    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.Description("The colour of the whole bar.")>
    Public Property Track As Color
        Get
            Return _Track
        End Get
        Set(ByVal value As Color)
            _Track = value
            Invalidate()
        End Set
    End Property
    Private _Track As Color = Color.FromArgb(70, 70, 70)

    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.Description("The colour of the filled part.")>
    Public Property Filled As Color
        Get
            Return _Filled
        End Get
        Set(ByVal value As Color)
            _Filled = value
            Invalidate()
        End Set
    End Property
    Private _Filled As Color = Color.FromArgb(0, 150, 255)

    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.Description("The colour of the grip.")>
    Public Property GripInk As Color
        Get
            Return _GripInk
        End Get
        Set(ByVal value As Color)
            _GripInk = value
            Invalidate()
        End Set
    End Property
    Private _GripInk As Color = Color.Gainsboro

    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.Description("The colour of the grip when faded.")>
    Public Property DimInk As Color
        Get
            Return _DimInk
        End Get
        Set(ByVal value As Color)
            _DimInk = value
            Invalidate()
        End Set
    End Property
    Private _DimInk As Color = Color.FromArgb(110, 110, 110)

    ' A round knob at the filled end.
    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.DefaultValue(False)>
    <System.ComponentModel.Description("A round knob at the filled end.")>
    Public Property Grip As Boolean
        Get
            Return _Grip
        End Get
        Set(ByVal Show As Boolean)
            If _Grip <> Show Then
                _Grip = Show
                Invalidate()
            End If
        End Set
    End Property
    Private _Grip As Boolean = False

    ' Dim and unfilled, as for a muted volume.
    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.DefaultValue(False)>
    <System.ComponentModel.Description("Dim and unfilled: a muted volume.")>
    Public Property Faded As Boolean
        Get
            Return _Faded
        End Get
        Set(ByVal Showing As Boolean)
            If _Faded <> Showing Then
                _Faded = Showing
                Invalidate()
            End If
        End Set
    End Property
    Private _Faded As Boolean = False

    ' Sliding it is a choice.
    <System.ComponentModel.Category("Behavior")>
    <System.ComponentModel.DefaultValue(False)>
    <System.ComponentModel.Description("Whether dragging along the bar moves it, as well as clicking.")>
    Public Property Slides As Boolean = False

    ' How tall the bar is, at least 1.
    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.DefaultValue(4)>
    <System.ComponentModel.Description("How tall the bar is drawn, down the middle of the control.")>
    Public Property Thickness As Integer
        Get
            Return _Thickness
        End Get
        Set(ByVal Thick As Integer)
            ' Below 1 is raised to 1, so the bar never disappears.
            _Thickness = Math.Max(1, Thick)
            Invalidate()
        End Set
    End Property
    Private _Thickness As Integer = 4

    ' The designer writes a colour back only when it differs from the default.
    Private Function ShouldSerializeTrack() As Boolean
        Return _Track <> Color.FromArgb(70, 70, 70)
    End Function
    Private Function ShouldSerializeFilled() As Boolean
        Return _Filled <> Color.FromArgb(0, 150, 255)
    End Function
    Private Function ShouldSerializeGripInk() As Boolean
        Return _GripInk <> Color.Gainsboro
    End Function
    Private Function ShouldSerializeDimInk() As Boolean
        Return _DimInk <> Color.FromArgb(110, 110, 110)
    End Function

    Private ReadOnly Property Line_ As Rectangle
        Get
            ' The bar runs the full width, centred top to bottom, and is at least 1 pixel wide.
            Return New Rectangle(0, (Height - _Thickness) \ 2, Math.Max(1, Width), _Thickness)
        End Get
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim Draw = e.Graphics
        Draw.SmoothingMode = SmoothingMode.AntiAlias

        Dim Along = Line_
        Using Bare As New SolidBrush(_Track)
            Draw.FillRectangle(Bare, Along)
        End Using

        ' The filled width is rounded from the fraction: a width of 100 at 0.333 fills 33 pixels.
        Dim Reached As Integer = CInt(Along.Width * _Fraction)
        ' Faded leaves the bar unfilled whatever the fraction.
        If Reached > 0 AndAlso Not _Faded Then
            Using Filled_ As New SolidBrush(_Filled)
                Draw.FillRectangle(Filled_, Along.Left, Along.Top, Reached, Along.Height)
            End Using
        End If

        ' The knob at the end of the filled part.
        If _Grip Then
            ' The knob is 5 pixels wider than the bar, 9 with the default thickness, centred on
            ' the end of the filled part, so at 0 or 1 half of it lies past the bar's end.
            Dim Knob As Integer = _Thickness + 5
            Using Ink As New SolidBrush(If(_Faded, _DimInk, _GripInk))
                Draw.FillEllipse(Ink, Along.Left + Reached - Knob \ 2, Along.Top + Along.Height \ 2 - Knob \ 2, Knob, Knob)
            End Using
        End If
    End Sub

    ' How far along this X is, as a share of the width.
    Private Function At(ByVal X As Integer) As Single
        ' Clamped to 0 to 1, because a captured drag can report X outside the bar: with a width of
        ' 100, X 25 gives 0.25 and X -10 gives 0.
        Return CSng(Math.Max(0.0, Math.Min(1.0, X / Math.Max(1, Width))))
    End Function

    ' A left click moves it, and starts a slide if sliding is on.
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> Windows.Forms.MouseButtons.Left Then Exit Sub
        ' Moved only reports where the click fell; the bar doesn't change Fraction itself, so
        ' whoever handles Moved must set it for the fill to follow.
        RaiseEvent Moved(At(e.X))
        ' Capture keeps mouse moves and the release coming here when the pointer leaves the bar,
        ' so a drag always ends in OnMouseUp.
        If Slides Then Sliding = True : Capture = True
    End Sub

    ' Set while the left button is held down on a sliding rail.
    Private Sliding As Boolean = False
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Sliding Then RaiseEvent Moved(At(e.X))
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If Sliding Then Sliding = False : [Capture] = False
    End Sub

End Class
