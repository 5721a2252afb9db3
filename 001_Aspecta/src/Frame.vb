Imports System.IO
Imports ImageMagick
Imports TelnoTix

Public Class Frame

    ' ===== State variables =====
    Private SourceImage As MagickImage = Nothing        ' The loaded image (for preview and conversion)
    ''' <summary>
    ''' Owned by this form; replaced and disposed on every preview rebuild.
    ''' </summary>
    Private TargetBitmap As Bitmap = Nothing            ' Current crop/resize preview
    Private SourcePath As String = Nothing              ' Original file path (for saving)

    ' ===== Preload (command line) =====
    Private _PreloadArgs As CommandLineArgs = Nothing

    ' ===== Tooltips =====
    Private _Tips As ToolTip = Nothing

    ' ===== Re-entrancy guard for event handlers =====
    Private _UpdatingPreview As Boolean = False

    ' ===== Saved saturation value (remembered before grayscale was checked) =====
    Private _SavedSaturation As Integer = 0

    ' ===== True when the image was pasted from the clipboard (not ready-to-convert) =====
    Private _IsPastedImage As Boolean = False

    ' ===== Last used folders (persisted in Registry) =====
    Private _InputFolder As String = Nothing            ' Last folder a file was dropped/chosen from
    Private _OutputFolder As String = Nothing           ' Last folder a file was saved to

    ' ===== Settings (Registry) =====
    Private _Registry As New SystemRegistry("Aspecta", "Bralatia")  ' App = Aspecta, Publisher = Bralatia

    ' ===== Batch processing =====
    Private _BatchFiles As List(Of String) = Nothing    ' Files queued for batch processing
    Private _IsBatchMode As Boolean = False             ' True when multiple files are selected

    ' Supported input formats
    Private Shared ReadOnly InputExtensions() As String = {".jpg", ".jpeg", ".jpe", ".jfif", ".png", ".bmp", ".dib", ".gif", ".tif", ".tiff", ".tga",
                                                     ".ico", ".webp", ".avif", ".heif", ".heic", ".psd", ".jp2", ".j2k", ".cr2", ".nef", ".arw",
                                                     ".dng", ".orf", ".rw2", ".svg", ".pcx", ".ppm", ".pgm", ".pbm"}

    ' Supported output formats (source of display names in Output list)
    Friend Shared ReadOnly OutputFormats() As String = {"JPEG (.jpg)", "PNG (.png)", "BMP (.bmp)", "GIF (.gif)", "WebP (.webp)", "AVIF (.avif)",
                                                       "TIFF (.tif)", "TGA (.tga)", "ICO (.ico)", "JPEG2000 (.jp2)", "PDF (.pdf)"}

    ' Crop / Resize options
    Friend Shared ReadOnly AspectRatios() As String = {"Free ratio", "Current Aspect", "Fixed Size",
                                                       "1:1", "2:1", "3:1", "3:2", "4:3", "13:9", "15:10", "16:9",
                                                       "1280 x 720 px", "1920 x 1080 px", "800 x 500 px",
                                                       "Facebook: Cover (820 x 312)",
                                                       "Facebook: Event (1920 x 1005)",
                                                       "Facebook: Post (1200 x 630)",
                                                       "Facebook: Profile (170 x 170)",
                                                       "Facebook: Story (1080 x 1920)",
                                                       "Instagram: Landscape (1080 x 566)",
                                                       "Instagram: Portrait (1080 x 1350)",
                                                       "Instagram: Square (1080 x 1080)",
                                                       "Instagram: Story (1080 x 1920)",
                                                       "LinkedIn: Cover (1584 x 396)",
                                                       "LinkedIn: Post (1200 x 627)",
                                                       "LinkedIn: Profile (400 x 400)",
                                                       "X: Header (1500 x 500)",
                                                       "X: Post (1600 x 900)",
                                                       "X: Profile (400 x 400)",
                                                       "YouTube: Banner (2560 x 1440)",
                                                       "YouTube: Thumbnail (1280 x 720)"}


    ' ===== Custom crop offset tracking =====
    Private _CropOffsetX As Double = 0.5
    ''' <summary>
    ''' Both offsets are fractions from 0 to 1; dragging and loading clamp them to that range.
    ''' </summary>
    Private _CropOffsetY As Double = 0.5
    Private _IsDragging As Boolean = False
    Private _DragStart As Point = Point.Empty
    Private _DragStartOffsetX As Double = 0.5
    Private _DragStartOffsetY As Double = 0.5
    ''' <summary>
    ''' Set while code moves the orientation grid, so its handler leaves custom offsets alone.
    ''' </summary>
    Private _SyncingOrientation As Boolean = False

    ' ===== Aspect list filtering =====
    Private _WantedAspect As String = Nothing          ' The user's intended aspect choice
    Private _FilteringAspects As Boolean = False       ' Re-entrancy guard

    ' ===== Bit depth (set from command line / registry without triggering rebuilds) =====
    Private _WantedBitDepth As Integer = 16
    ''' <summary>
    ''' For a dropped batch this is the deepest file, not the first.
    ''' </summary>
    Private _SourceBitDepth As Integer = 16
    Private _SyncingBitDepth As Boolean = False

    ' ===== Watermark (dialog holds persistent settings; main window shows a short summary) =====
    Private _WatermarkDlg As WatermarkDialog
    ''' <summary>
    '''  Create the main Aspecta window. An optional preload of command-line
    '''  options may be supplied; it is applied once the window is shown, so that
    '''  the front end can behave exactly as if the user had made the choices.
    ''' </summary>
    Public Sub New(Optional ByVal PreloadArgs As CommandLineArgs = Nothing)
        ' Kept until OnShown. The lists must be filled by ApplyDesign before LoadAllSettings
        ' selects from them by index and name.
        _PreloadArgs = PreloadArgs

        ' Initialize the form components
        InitializeComponent()

        ' Apply design
        ApplyDesign()

        ' Load settings
        LoadAllSettings()

        ' Accept keystrokes
        KeyPreview = True

    End Sub

    ''' <summary>
    '''  Allow keyboard shortcuts (e.g. Ctrl‑V to paste) regardless of which
    '''  control happens to have the focus.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)

        MyBase.OnKeyDown(e)

        ' Do not hijack paste for editable input controls — let them keep
        ' the focus and handle Ctrl‑V as text editing.
        Dim FocusIsTextInput As Boolean = TypeOf ActiveControl Is TextBox _
                                         OrElse TypeOf ActiveControl Is NumericUpDown

        ' Only image data triggers a paste; file lists or text on the clipboard fall through.
        If e.Control AndAlso e.KeyCode = Keys.V AndAlso Not FocusIsTextInput AndAlso
           Clipboard.ContainsImage() Then

            PasteFromClipboard()
            ' Marked handled so the focused control does not also act on the keys.
            e.Handled = True

        End If

    End Sub

    ''' <summary>
    '''  Handle the Paste context-menu item (shown on right-click in the drop
    '''  zone); paste is enabled only when there is an image on the clipboard.
    ''' </summary>
    Private Sub PasteMenu_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) _
        Handles PasteMenu.Opening

        PasteMenuItem.Enabled = Clipboard.ContainsImage()

    End Sub

    Private Sub PasteMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PasteMenuItem.Click

        If Clipboard.ContainsImage() Then

            PasteFromClipboard()

        End If

    End Sub

    Private Sub PasteFromClipboard()

        Cursor = Cursors.WaitCursor
        Try
            Dim ClipboardImage As Image = Clipboard.GetImage()
            If ClipboardImage Is Nothing Then Exit Sub

            ' Every paste overwrites this same file, and SourcePath points to it, so saving
            ' re-reads whichever image was pasted last.
            Dim TempPath As String = Path.Combine(Path.GetTempPath(), "Aspecta_clipboard.png")
            ClipboardImage.Save(TempPath, Imaging.ImageFormat.Png)
            ClipboardImage.Dispose()

            SourceImage?.Dispose()
            SourceImage = New MagickImage(TempPath)
            SourcePath = TempPath
            _IsPastedImage = True
            LeaveBatchMode()

            DropLabel.Visible = False
            DropZone.BackColor = Color.FromArgb(255, 240, 240, 240)
            _Tips?.SetToolTip(DropZone, "")

            _SourceBitDepth = CInt(SourceImage.Depth)
            UpdateBitDepthRange()

            FilterAspectRatios()
            UpdateButtonState()
            RebuildTarget()

        Catch ex As Exception
            SuperMessages.MsgBox("Could not paste image: " & ex.Message, Me.Text)
        Finally
            Cursor = Cursors.Default
        End Try

    End Sub

    Private Sub ApplyDesign()


        ' Try to load the app icon from the runtime directory
        Try
            Dim IconPath As String = IO.Path.Combine(Application.StartupPath, "Aspecta.ico")
            If File.Exists(IconPath) Then
                Icon = New Icon(IconPath)
            End If
        Catch : End Try

        ' === Try to load the background image from the runtime directory ===
        Try
            Dim BgPath As String = IO.Path.Combine(Application.StartupPath, "Background.png")
            If File.Exists(BgPath) Then
                ' Image.FromFile keeps the file locked while the image is in use.
                BackgroundImage = Image.FromFile(BgPath)
            End If
            BackgroundImageLayout = ImageLayout.Stretch
        Catch : End Try

        ' === Try to load the logo from the runtime directory ===
        Try
            Dim LogoPath As String = IO.Path.Combine(Application.StartupPath, "Logo.png")
            If File.Exists(LogoPath) Then
                cmd_About.Image = Image.FromFile(LogoPath)
            End If
        Catch : End Try

        ' Apply background colors to panels
        GroupOutput.BackColor = Color.FromArgb(80, 40, 40, 40)
        ' Alpha 80 of 255 lets the background image show through the panels.
        GroupCrop.BackColor = Color.FromArgb(80, 40, 40, 40)
        GroupAdjust.BackColor = Color.FromArgb(80, 40, 40, 40)
        ' Faint until an image loads; loading or pasting sets it opaque.
        DropZone.BackColor = Color.FromArgb(60, 240, 240, 240)

        ' Populate combo boxes with defaults (last saved settings will be applied in LoadOutputSettings() and LoadAdjustSettings())
        ' Output Format
        OutputFormatList.Items.AddRange(OutputFormats)
        ' This fires the selection handler before any image is loaded, and RebuildTarget returns
        ' early while SourceImage is Nothing.
        OutputFormatList.SelectedIndex = 0 ' Default to JPEG
        ' Aspect Ratio
        AspectRatioList.Items.AddRange(AspectRatios)
        AspectRatioList.SelectedIndex = 0 ' Default to Free ratio

        ' Populate bit-depth slider (16-bit enabled only when the source has
        ' real depth to offer and the output format stores 16-bit images).
        val_BitDepth.Items.Add(New Slider.SliderItem(BitDepths.Bit8, "8-bit"))
        val_BitDepth.Items.Add(New Slider.SliderItem(BitDepths.Bit16, "16-bit"))
        val_BitDepth.ShowTicks = True
        val_BitDepth.ShowTickLabels = True
        UpdateBitDepthRange()

        CropOrientation.Enabled = chk_Fill.Checked

        ' The label over the drop zone accepts drops too
        DropLabel.AllowDrop = True
        ' The label lies over the drop zone, so without these handlers drops on the text would be
        ' refused.
        AddHandler DropLabel.DragEnter, AddressOf DropZone_DragEnter
        AddHandler DropLabel.DragDrop, AddressOf DropZone_DragDrop

        ' Watermark options live in the settings dialog, which holds the persistent state
        _WatermarkDlg = New WatermarkDialog()
        chk_Watermark.Checked = _WatermarkDlg.VisibleEnabled OrElse _WatermarkDlg.InvisibleEnabled
        chk_Watermark.ForeColor = If(chk_Watermark.Checked, Color.Cyan, Color.White)

        UpdateSwatches()

        ' Tooltips
        _Tips = New ToolTip With {.AutoPopDelay = 5000, .InitialDelay = 400, .ReshowDelay = 200}
        With _Tips
            .SetToolTip(DropZone, "Drop a file here, paste from clipboard (Ctrl+V), or double-click to browse. The original will not be changed unless you choose to overwrite it.")
            .SetToolTip(cmd_About, "About Aspecta...")
            .SetToolTip(chk_Watermark, "Add a visible or invisible watermark to output images")
            .SetToolTip(OutputFormatList, "Choose the output file format")
            .SetToolTip(val_Quality, "Compression quality (higher = better quality, larger file)")
            .SetToolTip(val_BitDepth, "Color depth per channel. 16-bit is offered when the source has more than 8 bits per channel and the format stores 16 (PNG, TIFF, JPEG2000).")
            .SetToolTip(AspectRatioList, "Choose an aspect ratio or target size for cropping/resizing")
            .SetToolTip(chk_Fit, "Resize to fit within the target dimensions (no pixels lost)")
            .SetToolTip(chk_Fill, "Resize to fill the target dimensions, cropping the excess")
            .SetToolTip(CropOrientation, "When filling, choose which part of the image to keep")
            .SetToolTip(CustomWidthBox, "Target width in pixels")
            .SetToolTip(CustomHeightBox, "Target height in pixels")
            .SetToolTip(val_Hue, "Adjust color hue")
            .SetToolTip(val_Saturation, "Adjust color saturation")
            .SetToolTip(chk_Grayscale, "Convert the image to grayscale (sets saturation to zero)")
            .SetToolTip(ConvertButton, "Convert and save to the same folder as the original")
            .SetToolTip(SaveAsButton, "Convert and choose where to save")
            .SetToolTip(cmd_Reset, "Clear all saved Aspecta settings from the Registry")
        End With

        ' Right-click paste on the drop zone and its label
        DropZone.ContextMenuStrip = PasteMenu
        DropLabel.ContextMenuStrip = PasteMenu

    End Sub





    ''' <summary>
    '''  Apply any preloaded command-line options once the window is on screen.
    ''' </summary>
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        ' This runs after the constructor has loaded saved settings, so command-line values
        ' override them.
        If _PreloadArgs IsNot Nothing Then ApplyArgs(_PreloadArgs)
        UpdateChecker.CheckAndInstall("Aspecta", System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(3), Me)
    End Sub

    ''' <summary>
    '''  Apply command-line switch values so that the preview and conversion
    '''  behave exactly as if the corresponding user choices had been made.
    ''' </summary>
    Private Sub ApplyArgs(ByVal Args As CommandLineArgs)

        If Args.InputFileCount > 1 Then
            ' Several files passed with no recognizable task flag: queue them
            _BatchFiles = New List(Of String)
            For Each FilePath As String In Args.InputFiles
                If File.Exists(FilePath) Then _BatchFiles.Add(FilePath)
            Next
            _IsBatchMode = True
            DropZone.AllowDrop = False
            DropLabel.Text = $"{_BatchFiles.Count} files to process"
            DropLabel.Visible = True
            If _BatchFiles.Count > 0 Then
                If LoadImage(_BatchFiles(0), KeepBatch:=True) Then
                    ' Image loaded OK, bring the label to front for display
                    DropLabel.Visible = True
                    DropLabel.BringToFront()
                Else
                    ' Loading the first image failed; batch list is stale, leave it
                    LeaveBatchMode()
                    DropLabel.Visible = False
                End If
            End If
        ElseIf Args.InputFile IsNot Nothing AndAlso File.Exists(Args.InputFile) Then
            LoadImage(Args.InputFile)
        End If

        ' -Format  (unknown values are skipped)
        If Args.Has("Format") Then
            Dim TargetExtension As String = ConversionSettings.NormalizeExtension(Args.Value("Format"))
            For FormatIndex As Integer = 0 To OutputFormatList.Items.Count - 1
                If TargetExtension IsNot Nothing AndAlso ExtensionOf(OutputFormatList.Items(FormatIndex).ToString()) = TargetExtension Then
                    OutputFormatList.SelectedIndex = FormatIndex
                    Exit For
                End If
            Next
        End If

        ' -Quality  (10..100, fits the slider range)
        If Args.Has("Quality") Then
            val_Quality.Value = Math.Max(10, Math.Min(100, Args.IntValue("Quality", val_Quality.Value)))
        End If

        ' -Aspect  (preset values are used exactly; text in the dropdown is
        '           matched case-insensitively; WxH syntax becomes an exact size,
        '           a unique name becomes that preset, anything else becomes a
        '           custom ratio)
        If Args.Has("Aspect") Then
            Try
                Dim MatchedAspect As String = MatchAspect(Args.Value("Aspect"))
                ' Only text already in the list is selected. A custom ratio or size not in
                ' AspectRatios leaves the current selection as it was.
                If AspectRatioList.Items.Contains(MatchedAspect) Then AspectRatioList.SelectedItem = MatchedAspect
            Catch Ex As ArgumentException
                ' More than one preset matches the name: ignore the switch
            End Try
        End If

        ' -Width / -Height  (give both to set a fixed output size)
        If Args.Has("Width") OrElse Args.Has("Height") Then
            ' Capped at the NumericUpDown maximum of 10000, since a larger Value throws. Zero,
            ' negative or missing values leave the box as it is.
            Dim TargetWidth As Integer = Math.Min(ConversionSettings.MaxDimension, Args.IntValue("Width", 0))
            Dim TargetHeight As Integer = Math.Min(ConversionSettings.MaxDimension, Args.IntValue("Height", 0))
            If TargetWidth > 0 Then CustomWidthBox.Value = TargetWidth
            If TargetHeight > 0 Then CustomHeightBox.Value = TargetHeight
            If TargetWidth > 0 AndAlso TargetHeight > 0 AndAlso AspectRatioList.Items.Contains("Fixed Size") Then
                AspectRatioList.SelectedItem = "Fixed Size"
            End If
        End If

        ' -Mode  (fit or fill)
        If Args.Has("Mode") Then
            Select Case Args.Value("Mode").Trim().ToLowerInvariant()
                Case "fill" : chk_Fill.Checked = True
                Case "fit" : chk_Fit.Checked = True
            End Select
        End If

        ' -Orientation  (align the crop window)
        Dim PresetOrientation As Orientations
        ' Enum.TryParse ignores case here and also accepts numeric text.
        If Args.Has("Orientation") AndAlso [Enum].TryParse(Args.Value("Orientation"), True, PresetOrientation) Then
            ApplyOrientationPreset(PresetOrientation)
        End If

        ' -Hue and -Saturation (Being cognizant of grayscale)
        If Args.Has("Hue") Then
            val_Hue.Value = Math.Max(-180, Math.Min(180, Args.IntValue("Hue", val_Hue.Value)))
        End If

        If Args.Has("Saturation") Then
            ' A -Saturation value is meant to be seen, so grayscale is turned off unless
            ' -Grayscale is also given. With -Grayscale, the value is parked in _SavedSaturation
            ' and shows when grayscale is turned off later.
            If chk_Grayscale.Checked AndAlso Not Args.Has("Grayscale") Then chk_Grayscale.Checked = False

            Dim WantedSaturation As Integer = Math.Max(-180, Math.Min(180, Args.IntValue("Saturation", val_Saturation.Value)))

            If chk_Grayscale.Checked Then
                ' Zero replaces the minimum, as in the grayscale handler, so unchecking cannot
                ' re-check grayscale.
                _SavedSaturation = If(WantedSaturation = val_Saturation.Minimum, 0, WantedSaturation)
            Else
                val_Saturation.Value = WantedSaturation
            End If
        End If

        ' -Grayscale (default is True, but may be disabled if -Saturation is explicitly called)
        If Args.Has("Grayscale") Then chk_Grayscale.Checked = Args.BoolValue("Grayscale", True)


        ' -BitDepth  (16 is adopted only when the source offers it)
        If Args.Has("BitDepth") Then
            Try
                ' An unsupported depth throws ArgumentException and the switch is ignored. The
                ' wish is kept either way, but 16-bit is only shown when the source and format
                ' allow it.
                _WantedBitDepth = ConversionSettings.ParseBitDepth(Args.IntValue("BitDepth", 16))
                UpdateBitDepthRange()
            Catch Ex As ArgumentException
            End Try
        End If

    End Sub

#Region "DropZone / Main Preview Events"
    ' ===== Drag & Drop =====
    Private Sub DropZone_DragEnter(sender As Object, e As DragEventArgs) Handles DropZone.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub
    Private Sub DropZone_DoubleClick(sender As Object, e As EventArgs) Handles DropZone.DoubleClick
        Using OpenFileDialog As New OpenFileDialog()
            OpenFileDialog.Filter = "Image files|" & String.Join(";", InputExtensions.Select(Function(x) "*" & x)) & "|All files|*.*"
            OpenFileDialog.InitialDirectory = If(_InputFolder, Environment.GetFolderPath(Environment.SpecialFolder.MyPictures))
            If OpenFileDialog.ShowDialog() = DialogResult.OK Then
                LoadImage(OpenFileDialog.FileName)
            End If
        End Using
    End Sub
    Private Sub DropZone_DragDrop(sender As Object, e As DragEventArgs) Handles DropZone.DragDrop
        Dim Files() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
        If Files Is Nothing OrElse Files.Length = 0 Then Exit Sub

        ' Filter to supported image formats
        Dim CandidateFiles As New List(Of String)
        For Each File As String In Files
            Dim Extension As String = Path.GetExtension(File).ToLower()
            ' Unsupported files in a drop are skipped silently, while a file chosen by browsing
            ' goes through LoadImage, which reports it.
            If InputExtensions.Contains(Extension) Then CandidateFiles.Add(File)
        Next

        If CandidateFiles.Count = 0 Then Exit Sub

        If CandidateFiles.Count = 1 Then
            LoadImage(CandidateFiles(0))
            Exit Sub
        End If

        ' Multiple files — enable batch mode
        _BatchFiles = CandidateFiles
        _IsBatchMode = True
        ' Further drops are refused while a batch is queued. Loading a single image by browsing or
        ' pasting calls LeaveBatchMode, which allows them again.
        DropZone.AllowDrop = False

        ' Load the first image for preview
        If Not LoadImage(CandidateFiles(0), KeepBatch:=True) Then
            LeaveBatchMode()
            Exit Sub
        End If

        ' Compute the maximum bit depth across all files
        Dim MaximumDepth As Integer = 0
        Dim MinimumDepth As Integer = Integer.MaxValue
        For Each FilePath As String In CandidateFiles
            Try
                Using img As New MagickImage(FilePath)
                    Dim fileDepth As Integer = CInt(img.Depth)
                    If fileDepth > MaximumDepth Then MaximumDepth = fileDepth
                    If fileDepth < MinimumDepth Then MinimumDepth = fileDepth
                End Using
            Catch : End Try
        Next
        ' The deepest file in the batch decides whether 16-bit is offered, overriding the first
        ' file's depth set by LoadImage. Every file is decoded once more for this, and files that
        ' fail to load are skipped.
        _SourceBitDepth = MaximumDepth
        UpdateBitDepthRange()

        ' Warn if not all files share the same bit depth
        If MinimumDepth < MaximumDepth Then
            ' This is written after LoadImage's preview has set InfoLabel, and the next preview
            ' rebuild replaces it. Example: a mix of 16-bit and 8-bit files offers 16-bit and
            ' shows "Note: some files are 8-bit".
            InfoLabel.Text = $"Note: some files are {MinimumDepth}-bit"
        End If


        DropLabel.Text = $"{CandidateFiles.Count} files to process"
        DropLabel.Visible = True
        DropLabel.BringToFront()
    End Sub

    Private Function LoadImage(ByVal FilePath As String, Optional ByVal KeepBatch As Boolean = False) As Boolean
        ' A path without a supported extension, or with none at all, is refused before any
        ' decoding.
        Dim Extension As String = Path.GetExtension(FilePath).ToLower()
        If Not InputExtensions.Contains(Extension) Then
            SuperMessages.MsgBox("Unsupported format: " & Extension, Me.Text)
            Return False
        End If

        Cursor = Cursors.WaitCursor
        Try
            ' The new image goes into a local first, so a file that fails to decode leaves the
            ' previous image and path in place.
            Dim NewImage As New MagickImage(FilePath)
            SourceImage?.Dispose()
            SourceImage = NewImage
            SourcePath = FilePath
            _IsPastedImage = False
            If Not KeepBatch Then LeaveBatchMode()

            ' Remember the source folder for subsequent file dialogs
            _InputFolder = Path.GetDirectoryName(FilePath)

            DropLabel.Visible = False
            DropZone.BackColor = Color.FromArgb(255, 240, 240, 240)
            _Tips?.SetToolTip(DropZone, "")

            ' Track source bit depth
            _SourceBitDepth = CInt(SourceImage.Depth)
            UpdateBitDepthRange()

            FilterAspectRatios()
            UpdateButtonState()
            RebuildTarget()
            Return True
        Catch ex As Exception
            SuperMessages.MsgBox("Could not load image: " & ex.Message, Me.Text)
            Return False
        Finally
            Cursor = Cursors.Default
        End Try
    End Function
    ''' <summary>
    '''  Rebuild the crop/resize preview from the current source image
    '''  and settings so the user can see what the output will look like.
    ''' </summary>
    Private Sub RebuildTarget()
        ' Calls made while a rebuild is running are dropped, not queued. The Finally block always
        ' clears the flag.
        If SourceImage Is Nothing OrElse _UpdatingPreview Then Exit Sub

        _UpdatingPreview = True
        Cursor = Cursors.WaitCursor

        Try
            ' All work happens on a copy; previews never change SourceImage itself.
            Using TempImage As New MagickImage(SourceImage)
                Dim Settings As ConversionSettings = CurrentSettings()

                ' Apply crop/resize and color adjustment to a scratch copy
                Settings.ApplyLook(TempImage)

                ' Estimate output file size from the processed image
                Try
                    TempImage.Quality = CUInt(Settings.Quality)
                    Dim ImageFormat As MagickFormat = GetMagickFormat(GetOutputExtension())
                    Using Stream As New System.IO.MemoryStream()
                        ' The processed copy is fully encoded in memory, so the estimate is a real
                        ' encoded size. For example, 1536 KB shows as "1.5 MB" and 900 KB as "900
                        ' KB".
                        TempImage.Write(Stream, ImageFormat)
                        Dim SizeKB As Double = Stream.Length / 1024
                        Dim SizeText As String = If(SizeKB >= 1024,
                                                    $"{SizeKB / 1024:F1} MB",
                                                    $"{SizeKB:F0} KB")
                        InfoLabel.ForeColor = Color.White
                        InfoLabel.Text = $"Estimated output file size: {SizeText}"
                    End Using
                Catch ex As Exception
                    InfoLabel.Text = $"Size estimate error: {ex.Message}"
                End Try

                ' Convert to Bitmap for the preview picture box
                Dim OldBitmap As Bitmap = TargetBitmap
                TargetBitmap = New Bitmap(New System.IO.MemoryStream(TempImage.ToByteArray(MagickFormat.Png)))

                ' Size the drop zone to fit the preview image
                Dim ImageWidth = TargetBitmap.Width
                Dim ImageHeight = TargetBitmap.Height

                ' Scale to fit within 500x500
                Dim FitScale As Double = Math.Min(500.0 / ImageWidth, 500.0 / ImageHeight)

                ' Don't scale up small images
                If FitScale > 1.0 Then FitScale = 1.0

                Dim ScaledW As Integer = CInt(ImageWidth * FitScale)
                Dim ScaledH As Integer = CInt(ImageHeight * FitScale)

                ' Fixed center of the 500x500 preview area
                Dim CenterX As Integer = 262
                Dim CenterY As Integer = 262

                ' Center the drop zone on that point; the frame stays the same size.
                DropZone.Location = New Point(CenterX - ScaledW \ 2, CenterY - ScaledH \ 2)
                DropZone.Size = New Size(ScaledW, ScaledH)
                DropZone.Image = TargetBitmap

                ' Dispose the old bitmap
                OldBitmap?.Dispose()
            End Using

        Catch ex As Exception
            ' Silently handle preview errors to avoid annoying the user during control changes
        Finally
            _UpdatingPreview = False
            Cursor = Cursors.Default
        End Try
    End Sub


#End Region

#Region "Output Format"
    Private Sub OutputFormatList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles OutputFormatList.SelectedIndexChanged
        MarkUserChange()
        Dim FormatName As String = If(OutputFormatList.SelectedItem?.ToString(), "").ToLower()

        ' ICO format: force 1:1 aspect ratio and disable fit/fill
        If FormatName.Contains("ico") Then
            ' "1:1" has no pixel size, so it is always in the filtered list. Selecting it in code
            ' also makes it the wanted aspect, so leaving ICO does not bring back the earlier
            ' choice.
            AspectRatioList.SelectedIndex = AspectRatioList.Items.IndexOf("1:1")
            AspectRatioList.Enabled = False
            chk_Fill.Checked = True
            chk_Fit.Enabled = False
            chk_Fill.Enabled = False
        Else
            AspectRatioList.Enabled = True
            chk_Fit.Enabled = True
            chk_Fill.Enabled = True
        End If


        ' JPEG quality slider is only active for JPEG-like formats
        Dim CanControlQuality As Boolean = FormatName.Contains("jpg") OrElse FormatName.Contains("jpeg") OrElse FormatName.Contains("webp") OrElse FormatName.Contains("avif")
        val_Quality.Enabled = CanControlQuality


        ' Offer 16-bit only when the source has more depth and the format stores it
        UpdateBitDepthRange()

        RebuildTarget()
    End Sub
#End Region

#Region "Adjustments"

    ''' <summary>
    '''  Keep the bit-depth slider's range and labels in sync with the source
    '''  image and the output format. The 16-bit stop is usable only when the
    '''  source has more than 8 bits per channel and the output format stores
    '''  images that deep (PNG, TIFF, JPEG2000).
    ''' </summary>
    Private Sub UpdateBitDepthRange()
        ' Example: an 8-bit source never offers 16-bit. A 16-bit source offers it only for a
        ' format whose MaxBitDepthFor exceeds 8.
        Dim Has16 As Boolean = Math.Min(_SourceBitDepth, ConversionSettings.MaxBitDepthFor(GetOutputExtension())) > 8

        _SyncingBitDepth = True
        Try
            For Each Item As Slider.SliderItem In val_BitDepth.Items
                If Item.Value = BitDepths.Bit16 Then Item.Enabled = Has16
            Next
            ' _WantedBitDepth is left untouched, so a 16-bit wish returns on switching back to a
            ' format that stores it. Stop 1 is 8-bit and stop 2 is 16-bit; the display shows the
            ' stop times 8.
            val_BitDepth.Value = If(Has16 AndAlso _WantedBitDepth > 8, BitDepths.Bit16, BitDepths.Bit8)
            val_BitDepth.ValueDisplay = (val_BitDepth.Value * 8).ToString() & "-bit"
            val_BitDepth.Invalidate()
        Finally
            _SyncingBitDepth = False
        End Try

    End Sub

    Private Sub val_Quality_ValueChanged(sender As Object, e As EventArgs) Handles val_Quality.ValueChanged
        MarkUserChange()
        RebuildTarget()
    End Sub

    Private Sub val_BitDepth_ValueChanged(sender As Object, e As EventArgs) Handles val_BitDepth.ValueChanged
        val_BitDepth.ValueDisplay = (val_BitDepth.Value * 8).ToString() & "-bit"
        ' While UpdateBitDepthRange moves the slider, the forced value must not replace the user's
        ' wanted depth.
        If Not _SyncingBitDepth Then
            MarkUserChange()
            _WantedBitDepth = val_BitDepth.Value * 8
            RebuildTarget()
        End If
    End Sub

    Private Sub val_Hue_ValueChanged(sender As Object, e As EventArgs) Handles val_Hue.ValueChanged
        MarkUserChange()
        UpdateSwatches()
        RebuildTarget()
    End Sub
    
    Private Sub val_Saturation_ValueChanged(sender As Object, e As EventArgs) Handles val_Saturation.ValueChanged

        ' Pulling saturation to its minimum switches to grayscale. The grayscale handler then
        ' rebuilds the preview, so this branch skips its own rebuild.
        If val_Saturation.Value = val_Saturation.Minimum AndAlso Not chk_Grayscale.Checked Then
            chk_Grayscale.Checked = True
        Else
            UpdateSwatches()
            RebuildTarget()
        End If
    End Sub

    Private Sub chk_Grayscale_CheckedChanged(sender As Object, e As EventArgs) Handles chk_Grayscale.CheckedChanged
        MarkUserChange()
        If chk_Grayscale.Checked Then
            ' Ignore minimum saturation when saving
            _SavedSaturation = If(val_Saturation.Value = val_Saturation.Minimum,
                                  0,
                                  val_Saturation.Value)
            val_Saturation.Value = val_Saturation.Minimum
            val_Saturation.Enabled = False
        Else
            val_Saturation.Enabled = True
            ' Every path that sets _SavedSaturation replaces the minimum with 0, so restoring it
            ' cannot re-trigger grayscale.
            val_Saturation.Value = _SavedSaturation
        End If
        RebuildTarget()
    End Sub

    Private Sub UpdateSwatches()
        ' Hue -180..180 maps to an angle of 0..360, and saturation -180..180 maps to 0..1.
        ' Example: Hue 0 gives angle 180, which is cyan (0, 255, 255), and saturation 0 gives 0.5.
        Dim HueAngle As Integer = val_Hue.Value + 180
        val_Hue.AccentColor = ColorFromHSL(HueAngle, 1.0, 0.5)
        Dim SaturationLevel As Double = (val_Saturation.Value + 180) / 360.0
        val_Saturation.AccentColor = ColorFromHSL(HueAngle, SaturationLevel, 0.5)

    End Sub


    Private Shared Function ColorFromHSL(ByVal H As Integer, ByVal S As Double, ByVal L As Double) As Color

        ' Callers pass 0..360, and Mod folds 360 back to 0, which is red.
        H = H Mod 360
        Dim Chroma As Double = (1.0 - Math.Abs(2.0 * L - 1.0)) * S
        ' Example: H = 90 gives 1.5 Mod 2 = 1.5, so SectorX = Chroma * 0.5.
        Dim SectorX As Double = Chroma * (1.0 - Math.Abs((H / 60.0) Mod 2.0 - 1.0))
        Dim Match As Double = L - Chroma / 2.0

        Dim Red As Double, Green As Double, Blue As Double
        Select Case True
            Case H < 60 : Red = Chroma : Green = SectorX : Blue = 0
            Case H < 120 : Red = SectorX : Green = Chroma : Blue = 0
            Case H < 180 : Red = 0 : Green = Chroma : Blue = SectorX
            Case H < 240 : Red = 0 : Green = SectorX : Blue = Chroma
            Case H < 300 : Red = SectorX : Green = 0 : Blue = Chroma
            Case Else : Red = Chroma : Green = 0 : Blue = SectorX
        End Select

        Return Color.FromArgb(
            CInt(Math.Round((Red + Match) * 255)),
            CInt(Math.Round((Green + Match) * 255)),
            CInt(Math.Round((Blue + Match) * 255)))

    End Function

#End Region

#Region "Crop / Resize"
    Private Sub AspectRatioList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles AspectRatioList.SelectedIndexChanged
        ' Remember the user's actual choice (skip filter-triggered changes)
        If Not _FilteringAspects AndAlso AspectRatioList.SelectedItem IsNot Nothing Then
            ' Only user choices are recorded, so filtering for a small image can hide a preset
            ' without forgetting it.
            _WantedAspect = AspectRatioList.SelectedItem.ToString()
        End If
        MarkUserChange()
        ' Show custom width/height controls only for the "custom" ratio
        Dim IsCustom As Boolean = (AspectRatioList.SelectedItem?.ToString() = "Fixed Size")
        CustomWidthLabel.Visible = IsCustom
        CustomWidthBox.Visible = IsCustom
        CustomHeightLabel.Visible = IsCustom
        CustomHeightBox.Visible = IsCustom
        RebuildTarget()
    End Sub

    Private Sub chk_Fit_CheckedChanged(sender As Object, e As EventArgs) Handles chk_Fit.CheckedChanged
        MarkUserChange()
        CropOrientation.Enabled = chk_Fill.Checked
        ' This is not guarded, so if the cell changes, the grid's handler also resets the crop
        ' offsets to the center.
        If chk_Fit.Checked Then CropOrientation.Orientation = Orientations.Center
        RebuildTarget()
    End Sub

    Private Sub chk_Fill_CheckedChanged(sender As Object, e As EventArgs) Handles chk_Fill.CheckedChanged
        MarkUserChange()
        CropOrientation.Enabled = chk_Fill.Checked
        RebuildTarget()
    End Sub

    Private Sub CustomWidthBox_ValueChanged(sender As Object, e As EventArgs) Handles CustomWidthBox.ValueChanged
        RebuildTarget()
    End Sub

    Private Sub CustomHeightBox_ValueChanged(sender As Object, e As EventArgs) Handles CustomHeightBox.ValueChanged
        RebuildTarget()
    End Sub

#End Region

#Region "Buttons"
    Private Sub ConvertButton_Click(sender As Object, e As EventArgs) Handles ConvertButton.Click

        ' Batch mode: process all files in the list
        If _IsBatchMode AndAlso _BatchFiles IsNot Nothing Then
            SaveSettings()
            Dim ConvertedCount As Integer = 0, ErrorCount As Integer = 0
            Cursor = Cursors.WaitCursor
            ' Build settings once for the whole batch
            Dim Settings As ConversionSettings = CurrentSettings()
            For Each FilePath As String In _BatchFiles
                Try
                    ' In a batch the conflict prompt can appear once per file. Cancel skips only
                    ' that file and counts it neither as converted nor as an error.
                    Dim OutputPath As String = GetOutputPath(FilePath)
                    If OutputPath Is Nothing Then
                        Continue For
                    End If
                    Using TempImage As New MagickImage(FilePath)
                        Settings.ApplyAll(TempImage)
                        Dim ImageFormat As MagickFormat = GetMagickFormat(IO.Path.GetExtension(OutputPath).ToLower())
                        TempImage.Write(OutputPath, ImageFormat)
                        ConvertedCount += 1
                    End Using
                Catch ex As Exception
                    ErrorCount += 1
                End Try
            Next
            Cursor = Cursors.Default
            Dim Message As String = $"Converted {ConvertedCount} of {_BatchFiles.Count} files."
            If ErrorCount > 0 Then Message &= $" ({ErrorCount} errors)"
            SuperMessages.MsgBox(Message, Me.Text)
            Exit Sub
        End If

        ' Single-image mode: use the target path (protected save within folder)
        If SourceImage Is Nothing Then Exit Sub
        Dim OutputPathSingle As String
        ' A pasted image has no folder of its own. It goes to the last output folder, or Pictures,
        ' with a name built from the current time as yyyyMMdd_HHmmss.
        If _IsPastedImage Then
            Dim ImageExt As String = GetOutputExtension()
            Dim PastedFileName As String = $"Aspecta_{Date.Now:yyyyMMdd_HHmmss}{ImageExt}"
            Dim PastedOutputFolder As String = If(_OutputFolder, Environment.GetFolderPath(Environment.SpecialFolder.MyPictures))
            OutputPathSingle = Path.Combine(PastedOutputFolder, PastedFileName)
            ' Remembered for the next paste; SaveSettings below persists it.
            _OutputFolder = PastedOutputFolder
        Else
            OutputPathSingle = GetOutputPath(SourcePath)
        End If
        If OutputPathSingle Is Nothing Then Exit Sub

        SaveSettings()
        ProcessAndSave(OutputPathSingle)
    End Sub

    Private Sub SaveAsButton_Click(sender As Object, e As EventArgs) Handles SaveAsButton.Click
        If SourceImage Is Nothing Then Exit Sub
        Using SaveDialog As New SaveFileDialog()
            SaveDialog.Filter = "JPEG (*.jpg)|*.jpg|PNG (*.png)|*.png|WebP (*.webp)|*.webp|AVIF (*.avif)|*.avif|" &
                                "BMP (*.bmp)|*.bmp|GIF (*.gif)|*.gif|TIFF (*.tif)|*.tif|TGA (*.tga)|*.tga|PDF (*.pdf)|*.pdf|" &
                                "ICO (*.ico)|*.ico|JPEG2000 (*.jp2)|*.jp2"
            SaveDialog.InitialDirectory = If(_OutputFolder,
                                             If(_InputFolder,
                                                Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)))

            ' Highlight the user's currently selected format in the filter dropdown
            Dim SelectedFormatText As String = ExtensionOf(OutputFormatList.SelectedItem?.ToString())
            ' SaveFileDialog.FilterIndex is one-based, so these numbers must follow the order of
            ' the entries in Filter above. The first key found in the entry's extension wins.
            Dim FormatIndexMap As New Dictionary(Of String, Integer) From {
                {"jpg", 1}, {"jpeg", 1}, {"png", 2}, {"webp", 3}, {"avif", 4},
                {"bmp", 5}, {"gif", 6}, {"tif", 7}, {"tiff", 7}, {"tga", 8}, {"pdf", 9}, {"ico", 10}, {"jp2", 11}}
            For Each Pair As KeyValuePair(Of String, Integer) In FormatIndexMap
                If SelectedFormatText.Contains(Pair.Key) Then
                    SaveDialog.FilterIndex = Pair.Value
                    Exit For
                End If
            Next
            If _IsPastedImage Then
                SaveDialog.FileName = $"Aspecta_{Date.Now:yyyyMMdd_HHmmss}"
            Else
                ' No extension is given here; the dialog adds the one belonging to the chosen
                ' filter.
                SaveDialog.FileName = Path.GetFileNameWithoutExtension(SourcePath)
            End If

            If SaveDialog.ShowDialog() = DialogResult.OK Then
                _OutputFolder = Path.GetDirectoryName(SaveDialog.FileName)
                SaveSettings()
                ProcessAndSave(SaveDialog.FileName)
            End If
        End Using
    End Sub

    ''' <summary>
    '''  Run all requested processing on a scratch copy of the source and
    '''  then save the result to OutputPath (single-image modes).
    ''' </summary>
    Private Sub ProcessAndSave(ByVal OutputPath As String)
        Try
            ' The source is decoded again from SourcePath. For a pasted image that is the
            ' temporary PNG, which must still exist.
            Using TempImage As New MagickImage(SourcePath)
                Dim Settings As ConversionSettings = CurrentSettings()
                Dim OutputExt As String = Path.GetExtension(OutputPath).ToLower()
                ' The extension of the chosen file name decides the settings' format. If
                ' NormalizeExtension does not recognise it, the result is Nothing and the list's
                ' format stays.
                Settings.OutputExtension = If(ConversionSettings.NormalizeExtension(OutputExt), Settings.OutputExtension)
                Settings.ApplyAll(TempImage)

                ' Save with proper format
                Dim ImageFormat As MagickFormat = GetMagickFormat(OutputExt)
                TempImage.Write(OutputPath, ImageFormat)
            End Using
            SuperMessages.MsgBox($"Saved: {OutputPath}", Me.Text)
        Catch ex As Exception
            SuperMessages.MsgBox($"Error saving: {ex.Message}", Me.Text)
        End Try
    End Sub

#End Region


#Region "Orientation Grid"

    Private Sub CropOrientation_OrientationChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles CropOrientation.OrientationChanged
        If Not _SyncingOrientation Then
            ' OrientationOffsets writes the chosen cell's canonical offsets into both fields,
            ' which discards any custom drag position.
            ConversionSettings.OrientationOffsets(CropOrientation.Orientation, _CropOffsetX, _CropOffsetY)
            RebuildTarget()
        End If
    End Sub

    ''' <summary>
    '''  Snap the crop window to a named position (from the orientation grid or
    '''  the command line) via the shared alignment math.
    ''' </summary>
    Private Sub ApplyOrientationPreset(ByVal O As Orientations)
        ConversionSettings.OrientationOffsets(O, _CropOffsetX, _CropOffsetY)
        ' The offsets are set just above. The guard stops the OrientationChanged handler from
        ' computing them again and rebuilding a second time.
        _SyncingOrientation = True
        CropOrientation.Orientation = O
        _SyncingOrientation = False
        RebuildTarget()
    End Sub

    Private Sub CropOrientation_OrientationClicked(ByVal sender As Object, ByVal e As EventArgs) _
        Handles CropOrientation.OrientationClicked
        ' Clicking the already-selected button: if there is custom drag offset,
        ' reset it to the canonical position for this orientation.
        Dim CanonX As Double, CanonY As Double
        ConversionSettings.OrientationOffsets(CropOrientation.Orientation, CanonX, CanonY)
        ' Both pairs come from the same OrientationOffsets call, so exact comparison is enough. An
        ' untouched preset compares equal and nothing is rebuilt, while any dragged position snaps
        ' back.
        If CanonX <> _CropOffsetX OrElse CanonY <> _CropOffsetY Then
            ApplyOrientationPreset(CropOrientation.Orientation)
        End If
    End Sub

    ''' <summary>
    '''  Find the nearest OrientationGrid cell for the current crop offset,
    '''  so the orientation indicators match the visible crop position.
    ''' </summary>
    Private Function OffsetToOrientation() As Orientations
        ' A 2% margin counts an offset of 0.02 or less, or 0.98 or more, as sitting at that edge.
        ' Both axes at an edge give a corner, one axis gives the middle cell of that edge, and
        ' anything else gives Center.
        Dim AtLeft As Boolean = _CropOffsetX <= 0.02
        Dim AtRight As Boolean = _CropOffsetX >= 0.98
        Dim AtTop As Boolean = _CropOffsetY <= 0.02
        Dim AtBottom As Boolean = _CropOffsetY >= 0.98

        ' Corners (extreme on both axes)
        If AtLeft AndAlso AtTop Then Return Orientations.TopLeft
        If AtRight AndAlso AtTop Then Return Orientations.TopRight
        If AtLeft AndAlso AtBottom Then Return Orientations.BottomLeft
        If AtRight AndAlso AtBottom Then Return Orientations.BottomRight

        ' Edge centers (extreme on one axis, centered on the other)
        If AtTop Then Return Orientations.TopCenter
        If AtBottom Then Return Orientations.BottomCenter
        If AtLeft Then Return Orientations.MiddleLeft
        If AtRight Then Return Orientations.MiddleRight

        ' Not at any extreme: just center
        Return Orientations.Center
    End Function


#End Region

#Region "Dragging on preview"
    Private Sub DropZone_MouseDown(sender As Object, e As MouseEventArgs) Handles DropZone.MouseDown
        ' Dragging only applies with Fill on and a fixed ratio or size selected; Free ratio and
        ' Current Aspect are excluded.
        If SourceImage Is Nothing OrElse Not chk_Fill.Checked Then Exit Sub
        Dim SelectedSize As String = AspectRatioList.SelectedItem?.ToString()
        If SelectedSize Is Nothing OrElse SelectedSize = "Free ratio" OrElse SelectedSize = "Current Aspect" Then Exit Sub
        _IsDragging = True
        _DragStart = e.Location
        _DragStartOffsetX = _CropOffsetX
        _DragStartOffsetY = _CropOffsetY
        DropZone.Cursor = Cursors.SizeAll
    End Sub

    Private Sub DropZone_MouseMove(sender As Object, e As MouseEventArgs) Handles DropZone.MouseMove
        If Not _IsDragging Then Exit Sub
        ' The offset moves against the mouse and scales with the preview size. In a 400 px wide
        ' preview, dragging 100 px right gives fracX = -0.25, which takes an X offset of 0.5 down
        ' to 0.25. The total is measured from the offset at mouse-down, not added up move by move.
        Dim fracX As Double = CDbl(-(e.X - _DragStart.X)) / DropZone.Width
        Dim fracY As Double = CDbl(-(e.Y - _DragStart.Y)) / DropZone.Height
        _CropOffsetX = Math.Max(0, Math.Min(1, _DragStartOffsetX + fracX))
        _CropOffsetY = Math.Max(0, Math.Min(1, _DragStartOffsetY + fracY))
        RebuildTarget()
    End Sub

    Private Sub DropZone_MouseUp(sender As Object, e As MouseEventArgs) Handles DropZone.MouseUp
        If Not _IsDragging Then Exit Sub
        _IsDragging = False
        DropZone.Cursor = Cursors.Default

        ' Update the orientation grid to show the nearest snap point
        _SyncingOrientation = True
        CropOrientation.Orientation = OffsetToOrientation()
        _SyncingOrientation = False
    End Sub
#End Region

#Region "Aspect Ratio Filtering"

    ''' <summary>
    '''  Remove aspect ratios with specific pixel sizes
    '''  from the list that are larger than the loaded image.
    ''' </summary>
    Private Sub FilterAspectRatios()
        If SourceImage Is Nothing Then Exit Sub

        Dim ImageWidth As Integer = CInt(SourceImage.Width)
        Dim ImageHeight As Integer = CInt(SourceImage.Height)

        ' Remember the user's actual choice before clearing the list
        Dim PreviousSelection As String = AspectRatioList.SelectedItem?.ToString()

        ' While this is set, selection changes caused by Clear and by the re-selection below do
        ' not overwrite _WantedAspect.
        _FilteringAspects = True
        AspectRatioList.Items.Clear()

        For Each Entry As String In AspectRatios
            ' Extract expected size from entries with explicit pixel dimensions
            Dim ExpectedWidth As Integer = 0, ExpectedHeight As Integer = 0

            ConversionSettings.ParsePlatformSize(Entry, ExpectedWidth, ExpectedHeight)

            ' Fallback for old-format entries "1280 x 720 px"
            If ExpectedWidth = 0 AndAlso ExpectedHeight = 0 AndAlso Entry.Contains(" x ") AndAlso Entry.Contains(" px") Then
                ' Example: "1280 x 720 px" becomes "1280 x 720", which splits on the x into 1280
                ' and 720. Ratios such as "16:9" contain no " x " and keep 0, so they are always
                ' listed.
                Dim Parts = Entry.Replace(" px", "").Trim().Split({"x"c, "X"c}, StringSplitOptions.None)
                If Parts.Length = 2 Then
                    Integer.TryParse(Parts(0).Trim(), ExpectedWidth)
                    Integer.TryParse(Parts(1).Trim(), ExpectedHeight)
                End If
            End If

            ' Include if no explicit size, or if the source is at least as large
            If ExpectedWidth = 0 OrElse ExpectedHeight = 0 OrElse (ImageWidth >= ExpectedWidth AndAlso ImageHeight >= ExpectedHeight) Then
                AspectRatioList.Items.Add(Entry)
            End If
        Next

        ' Restore the user's actual choice if still available; otherwise
        ' prefer whatever was currently selected; otherwise fall back to index 0.
        If _WantedAspect IsNot Nothing AndAlso AspectRatioList.Items.Contains(_WantedAspect) Then
            AspectRatioList.SelectedItem = _WantedAspect
        ElseIf PreviousSelection IsNot Nothing AndAlso AspectRatioList.Items.Contains(PreviousSelection) Then
            AspectRatioList.SelectedItem = PreviousSelection
        ElseIf AspectRatioList.Items.Count > 0 Then
            AspectRatioList.SelectedIndex = 0
        End If

        _FilteringAspects = False
    End Sub

#End Region

#Region "Current Output File Functions"
    ''' <summary>
    '''  Compute the output path for a single file. Tries BaseName.ext
    '''  in the source folder first, then BaseName (2).ext, etc.
    '''  Prompts the user on conflict. Returns Nothing if canceled.
    ''' </summary>
    Private Function GetOutputPath(ByVal InputPath As String) As String
        Dim BasePath As String = Path.GetDirectoryName(InputPath)
        Dim BaseName As String = Path.GetFileNameWithoutExtension(InputPath)
        Dim ImageExt As String = GetOutputExtension()

        ' First choice: the same name with the new extension, used directly
        ' when it is free or when it is the source file itself.
        Dim TargetFile As String = Path.Combine(BasePath, BaseName & ImageExt)
        ' Paths are compared ignoring case, so re-encoding a file to its own format overwrites the
        ' source without asking.
        If Not File.Exists(TargetFile) OrElse TargetFile.ToLower() = InputPath.ToLower() Then
            Return TargetFile
        End If

        ' Conflict — ask the user
        Dim Message As String = $"'{Path.GetFileName(TargetFile)}' already exists." &
                vbCrLf & vbCrLf & "Yes = Overwrite" &
                vbCrLf & "No = Save as new name" &
                vbCrLf & "Cancel = Don't save"
        Dim Response As DialogResult = MessageBox.Show(Message, "File Exists",
                                                       MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)

        Select Case Response
            Case DialogResult.Yes
                Return TargetFile

            Case DialogResult.No
                ' Use the next available suffix: BaseName (2).ext, ...
                ' Only consult the file system, not the in-memory batch list,
                ' to handle duplicate filenames without false collisions.
                Dim Suffix As Integer = 2
                Dim NewName As String
                Do
                    NewName = Path.Combine(BasePath, $"{BaseName} ({Suffix}){ImageExt}")
                    Suffix += 1
                Loop While File.Exists(NewName)
                Return NewName

            Case Else  ' Cancel
                Return Nothing
        End Select
    End Function

    ''' <summary>
    '''  Snapshot the currently selected conversion parameters so they
    '''  can be applied uniformly to every file in a batch.
    ''' </summary>
    Private Function CurrentSettings() As ConversionSettings

        ' BitDepth is 8 or 16 from the slider stop. Watermark texts are set only for the kinds
        ' enabled in the dialog.
        Dim Settings As New ConversionSettings With {
            .OutputExtension = GetOutputExtension(),
            .Quality = val_Quality.Value,
            .Aspect = If(AspectRatioList.SelectedItem?.ToString(), "Free ratio"),
            .Width = CInt(CustomWidthBox.Value),
            .Height = CInt(CustomHeightBox.Value),
            .Fill = chk_Fill.Checked,
            .CropOffsetX = _CropOffsetX,
            .CropOffsetY = _CropOffsetY,
            .Hue = val_Hue.Value,
            .Saturation = val_Saturation.Value,
            .Grayscale = chk_Grayscale.Checked,
            .BitDepth = val_BitDepth.Value * 8}

        If _WatermarkDlg IsNot Nothing Then
            If _WatermarkDlg.VisibleEnabled Then Settings.VisibleWatermark = _WatermarkDlg.VisibleText
            If _WatermarkDlg.InvisibleEnabled Then Settings.InvisibleWatermark = _WatermarkDlg.InvisibleText
        End If
        Return Settings

    End Function

    Private Sub LeaveBatchMode()
        _IsBatchMode = False
        _BatchFiles = Nothing
        DropZone.AllowDrop = True
    End Sub

    Private Function GetOutputExtension() As String
        ' The format entry is "JPEG (.jpg)" — the real extension is inside the
        ' parentheses. IO.Path.GetExtension would return ".jpg)" because the
        ' entry has no real "." file extension.
        Return ExtensionOf(OutputFormatList.SelectedItem?.ToString())
    End Function

    ''' <summary>
    '''  Translate a display-format entry as it appears in the list
    '''  (e.g. "JPEG (.jpg)") into its Extension e.g. ".jpg".
    '''  Falls back to ".jpg" for unrecognized entries.
    ''' </summary>
    Friend Shared Function ExtensionOf(ByVal FormatEntry As String) As String
        If FormatEntry Is Nothing Then Return ".jpg"
        Dim Start As Integer = FormatEntry.IndexOf("(.")
        ' Math.Max keeps the search start at zero or above when "(." is absent, since IndexOf
        ' throws on a negative start index.
        Dim [End] As Integer = FormatEntry.IndexOf(")"c, Math.Max(0, Start))
        If Start >= 0 AndAlso [End] > Start Then
            ' Example: in "JPEG (.jpg)", "(." is at 5 and ")" at 10, which gives Substring(6, 4) =
            ' ".jpg".
            Return FormatEntry.Substring(Start + 1, [End] - Start - 1).ToLowerInvariant()
        End If
        Return ".jpg"
    End Function

    ''' <summary>
    '''  Translate free-form aspect text from the command line into an entry
    '''  of AspectRatios, so that "-Aspect 4:3", "-Aspect 1920x1080" and
    '''  "-Aspect square" all work. Preset values pass through unchanged
    '''  (the caller matches them against the list); a "W:H" ratio is kept
    '''  as given; WxH syntax becomes an exact "W x H px" size (or a ratio
    '''  when both numbers are small); a word or phrase matches a preset
    '''  uniquely; anything else is returned as given.
    ''' </summary>
    Friend Shared Function MatchAspect(ByVal Text As String) As String

        Dim Wanted As String = If(Text, "").Trim()

        If Wanted = "" Then Return "Free ratio"

        ' Preset values pass through unchanged so that the caller's
        ' comparison against the dropdown list works.
        For Each Entry As String In AspectRatios
            ' Returning the list's own spelling lets the caller's case-sensitive Contains find it.
            If String.Equals(Entry, Wanted, StringComparison.OrdinalIgnoreCase) Then Return Entry
        Next

        ' "W:H" for an exact aspect ratio
        Dim RatioWidth As Integer, RatioHeight As Integer
        If ConversionSettings.TryParseRatio(Wanted, RatioWidth, RatioHeight) Then
            Return Wanted
        End If

        ' "WxH" for an exact pixel size
        Dim Width As Integer, Height As Integer
        If ConversionSettings.TryParsePixelSize(Wanted, Width, Height) Then
            ' Small pairs are read as ratios: "16x9" becomes "16:9", while "1920x1080" becomes
            ' "1920 x 1080 px", which matches a preset.
            If Width < 100 AndAlso Height < 100 Then Return $"{Width}:{Height}"
            Return $"{Width} x {Height} px"
        End If

        ' A phrase naming a preset (case-insensitive, matching the start of
        ' the name or of the preset after the platform): usable only when it
        ' picks one preset alone
        If Wanted.Length >= 2 AndAlso Wanted.Any(AddressOf Char.IsLetter) Then

            Dim Matches = AspectRatios.Where(Function(Entry) NameMatches(Entry, Wanted)).ToList()

            If Matches.Count = 1 Then Return Matches(0)

            ' Presets on different platforms may share one size: when all
            ' matches have the same size, any of them will do.
            If Matches.Count > 0 Then

                ' Matches are grouped by their size suffix. "story" hits Facebook and Instagram
                ' Story, both "(1080 x 1920)", so the first one is returned. "profile" hits 170 x
                ' 170 and 400 x 400 and throws.
                Dim DistinctNames As Integer =
                    Matches.Select(Function(M) If(M.Contains("("c), M.Substring(M.IndexOf("("c)), M)).
                            Distinct().Count()

                If DistinctNames = 1 Then Return Matches(0)

                Throw New ArgumentException(
                    $"-Aspect '{Wanted}' fits more than one preset: {String.Join(", ", Matches)}")

            End If

        End If

        ' Anything else: a custom ratio, returned as given
        Return Wanted

    End Function

    ''' <summary>
    '''  True when an AspectRatios entry's display name (the part before any
    '''  " (" size suffix) starts with the lookup text, or when the preset
    '''  name after the platform starts with it: "instagram" matches four
    '''  entries, "landscape" picks one.
    ''' </summary>
    Private Shared Function NameMatches(ByVal Entry As String, ByVal T As String) As Boolean

        Dim FormatSuffix As Integer = Entry.IndexOf(" (")
        Dim Display As String = If(FormatSuffix > 0, Entry.Substring(0, FormatSuffix), Entry)

        If Display.StartsWith(T, StringComparison.OrdinalIgnoreCase) Then Return True

        ' Platform entries read "Platform: preset name"; try the preset alone
        Dim Colon As Integer = Display.IndexOf(": ")

        Return Colon > 0 AndAlso
               Display.Substring(Colon + 2).StartsWith(T, StringComparison.OrdinalIgnoreCase)

    End Function

    Public Shared Function GetMagickFormat(ByVal Ext As String) As MagickFormat
        Select Case Ext.ToLower()
            Case ".jpg", ".jpeg", ".jpe", ".jfif" : Return MagickFormat.Jpeg
            Case ".png" : Return MagickFormat.Png
            Case ".bmp", ".dib" : Return MagickFormat.Bmp
            Case ".gif" : Return MagickFormat.Gif
            Case ".webp" : Return MagickFormat.WebP
            Case ".avif" : Return MagickFormat.Avif
            Case ".tif", ".tiff" : Return MagickFormat.Tiff
            Case ".tga" : Return MagickFormat.Tga
            Case ".ico" : Return MagickFormat.Icon
            Case ".jp2", ".j2k" : Return MagickFormat.Jp2
            Case ".pdf" : Return MagickFormat.Pdf
            Case Else : Return MagickFormat.Jpeg
        End Select
    End Function
#End Region

#Region "Change State"
    ' ===== Enable and label the convert buttons for the current source =====
    Private Sub UpdateButtonState()
        If SourceImage Is Nothing Then
            ConvertButton.Enabled = False
            SaveAsButton.Enabled = False
            ConvertButton.Text = "Convert"
            SaveAsButton.Text = "Convert As..."
            Exit Sub
        End If

        ' A pasted image has only a temporary path, so only Save As is enabled for it.
        If _IsPastedImage Then
            ConvertButton.Text = "Save"
            SaveAsButton.Text = "Save As..."
            ConvertButton.Enabled = False
        Else
            ConvertButton.Text = "Convert"
            SaveAsButton.Text = "Convert As..."
            ConvertButton.Enabled = True
        End If
        SaveAsButton.Enabled = True
    End Sub

    Private Sub MarkUserChange()
        ' Once a pasted image is changed, the labels switch to Convert. The enabled state is left
        ' as it is.
        If _IsPastedImage Then
            ConvertButton.Text = "Convert"
            SaveAsButton.Text = "Convert As..."
        End If
    End Sub
#End Region

#Region "Get / Save Settings"



    Private Sub SaveSettings()
        Try
            Dim OutputIndex As Integer = OutputFormatList.SelectedIndex
            _Registry.Value("OutputFormat") = OutputIndex.ToString()
            ' The intended aspect is saved rather than the visible selection. A preset hidden
            ' because the current image is too small is still remembered.
            _Registry.Value("AspectRatio") = If(_WantedAspect, If(AspectRatioList.SelectedItem?.ToString(), "Free ratio"))
            _Registry.Value("FixedWidth") = CInt(CustomWidthBox.Value).ToString()
            _Registry.Value("FixedHeight") = CInt(CustomHeightBox.Value).ToString()
            _Registry.Value("CropOffsetX") = _CropOffsetX.ToString(System.Globalization.CultureInfo.InvariantCulture)
            _Registry.Value("CropOffsetY") = _CropOffsetY.ToString(System.Globalization.CultureInfo.InvariantCulture)
            _Registry.Value("Fit") = chk_Fit.Checked.ToString()
            _Registry.Value("Quality") = val_Quality.Value.ToString()
            _Registry.Value("Hue") = val_Hue.Value.ToString()
            ' While grayscale is on, the slider sits at its minimum, so the saturation to restore
            ' is saved instead.
            _Registry.Value("Saturation") = (If(chk_Grayscale.Checked, _SavedSaturation, val_Saturation.Value)).ToString()
            _Registry.Value("Grayscale") = chk_Grayscale.Checked.ToString()
            _Registry.Value("Orientation") = CInt(CropOrientation.Orientation).ToString()
            ' Save the output folder (the input folder is not saved)
            If _OutputFolder IsNot Nothing Then
                _Registry.Value("OutputFolder") = _OutputFolder
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    '''  Load all saved settings from the Registry.
    ''' </summary>
    Private Sub LoadAllSettings()
        ' Runs from the constructor, before any image filters the aspect list, so a saved preset
        ' is looked up in the full list. Any parse failure below, such as Boolean.Parse or CInt on
        ' unexpected text, jumps to the Catch and leaves the remaining settings at their defaults.
        Try
            LoadOutputSettings()

            ' Aspect ratio (by display name)
            Dim AspectValue As String = _Registry.Value("AspectRatio")
            ' VB compares Nothing as an empty string, so this test is False for a missing value as
            ' well as an empty one. Selecting the item also records it as _WantedAspect.
            If AspectValue > "" AndAlso AspectRatioList.Items.Contains(AspectValue) Then
                AspectRatioList.SelectedItem = AspectValue
            End If

            ' Fixed crop/resize width/height
            Dim FixedWidth As Integer = _Registry.IntValue("FixedWidth", 0)
            If FixedWidth > 0 Then
                ' NumericUpDown throws on a Value beyond Maximum, hence the cap.
                CustomWidthBox.Value = Math.Min(CustomWidthBox.Maximum, FixedWidth)
            End If
            Dim FixedHeight As Integer = _Registry.IntValue("FixedHeight", 0)
            If FixedHeight > 0 Then
                CustomHeightBox.Value = Math.Min(CustomHeightBox.Maximum, FixedHeight)
            End If

            Dim FitValue As String = _Registry.Value("Fit")
            If FitValue > "" Then
                chk_Fit.Checked = Boolean.Parse(FitValue)
                chk_Fill.Checked = Not chk_Fit.Checked
            End If

            ' Quality JPEG quality ( 10 - 100)
            Dim QualityValue As String = _Registry.Value("Quality")
            If QualityValue > "" Then
                val_Quality.Value = Math.Max(10, Math.Min(100, CInt(QualityValue)))
            End If

            ' Hue — clamp to the track range
            Dim HueValue As String = _Registry.Value("Hue")
            If HueValue > "" Then
                val_Hue.Value = Math.Max(val_Hue.Minimum, Math.Min(val_Hue.Maximum, CInt(HueValue)))
            End If

            ' Saturation and Grayscale — saturation stored separately from grayscale
            Dim SatValue As String = _Registry.Value("Saturation")
            Dim GrayValue As String = _Registry.Value("Grayscale")
            If SatValue > "" OrElse GrayValue > "" Then
                ' A missing Grayscale value keeps the current check state, and a missing
                ' Saturation value keeps the current effective saturation.
                Dim grayVal As Boolean = If(GrayValue > "", Boolean.Parse(GrayValue), chk_Grayscale.Checked)
                Dim satVal As Integer = If(SatValue > "",
                                           Math.Max(val_Saturation.Minimum, Math.Min(val_Saturation.Maximum, CInt(SatValue))),
                                           If(chk_Grayscale.Checked, _SavedSaturation, val_Saturation.Value))
                ' A stored minimum becomes grayscale plus a neutral 0. This way, setting the
                ' slider below cannot auto-check grayscale, and unchecking later restores 0.
                If satVal = val_Saturation.Minimum Then
                    ' Minimum saturation means grayscale; remember a neutral saturation
                    grayVal = True
                    satVal = 0
                End If
                ' Grayscale is cleared first so the slider is enabled and takes satVal. Checking
                ' it again afterwards stores satVal as the value to restore. Example: stored
                ' Saturation 40 and Grayscale True end with the slider at its minimum, grayscale
                ' checked and 40 remembered.
                chk_Grayscale.Checked = False
                val_Saturation.Value = satVal
                chk_Grayscale.Checked = grayVal
            End If

            ' Crop orientation
            Dim OrientationValue As String = _Registry.Value("Orientation")
            If OrientationValue > "" Then
                ' This is not guarded, so the OrientationChanged handler also sets the crop
                ' offsets to this cell's canonical position. A saved drag offset below replaces
                ' them when both values parse.
                CropOrientation.Orientation = CInt(OrientationValue)
            End If

            ' Custom drag offset (takes priority over the saved orientation when present)
            Dim CropOffsetXValue As String = _Registry.Value("CropOffsetX")
            Dim CropOffsetYValue As String = _Registry.Value("CropOffsetY")
            Dim SavedOffsetX As Double, SavedOffsetY As Double
            ' Parsed with the invariant culture that SaveSettings uses, so "0.25" reads the same
            ' in locales with a decimal comma.
            If Double.TryParse(CropOffsetXValue, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, SavedOffsetX) AndAlso
               Double.TryParse(CropOffsetYValue, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, SavedOffsetY) Then
                ' Both parse — use the saved drag position
                _CropOffsetX = Math.Max(0, Math.Min(1, SavedOffsetX))
                _CropOffsetY = Math.Max(0, Math.Min(1, SavedOffsetY))
                _SyncingOrientation = True
                ' The grid shows the nearest cell while the guard keeps the restored custom
                ' offset.
                CropOrientation.Orientation = OffsetToOrientation()
                _SyncingOrientation = False
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    '''  Load output settings from the Registry (called from LoadAllSettings).
    ''' </summary>
    Private Sub LoadOutputSettings()
        Try
            Dim FormatValue As String = _Registry.Value("OutputFormat")
            If FormatValue > "" Then
                Dim formatIdx As Integer = CInt(FormatValue)
                If formatIdx >= 0 AndAlso formatIdx < OutputFormatList.Items.Count Then
                    OutputFormatList.SelectedIndex = formatIdx
                End If
            End If

            Dim OutputFolderValue As String = _Registry.Value("OutputFolder")
            ' A folder that no longer exists is dropped, so dialogs fall back to the input folder
            ' or Pictures.
            If OutputFolderValue > "" AndAlso IO.Directory.Exists(OutputFolderValue) Then
                _OutputFolder = OutputFolderValue
            Else
                _OutputFolder = Nothing
            End If
        Catch
        End Try
    End Sub

#End Region

#Region "Toolbox Buttons"
    Private Sub chk_Watermark_Click(ByVal sender As Object, ByVal e As EventArgs) Handles chk_Watermark.Click

        ' A CheckBox with button appearance toggles itself on click, so both branches reset
        ' Checked from the dialog's own state.
        If _WatermarkDlg.ShowDialog(Me) = DialogResult.OK Then

            chk_Watermark.Checked = _WatermarkDlg.VisibleEnabled OrElse _WatermarkDlg.InvisibleEnabled
            RebuildTarget()

        Else
            chk_Watermark.Checked = _WatermarkDlg.VisibleEnabled OrElse _WatermarkDlg.InvisibleEnabled
        End If
        chk_Watermark.ForeColor = If(chk_Watermark.Checked, Color.Cyan, Color.White)
    End Sub

    Private Sub cmd_Reset_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmd_Reset.Click
        If MessageBox.Show("Clear all saved Aspecta settings from the Registry?",
                           "Reset Settings",
                           MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
            ' Only the stored values are removed. The controls keep their current choices, and the
            ' next conversion writes them back through the new instance.
            _Registry.DeleteApp()
            _Registry.Dispose()
            _Registry = New SystemRegistry("Aspecta", "Bralatia")
            SuperMessages.MsgBox("Aspecta settings have been reset.", Me.Text)
        End If
    End Sub
    ' ===== Display the about message =====
    Private Sub cmd_About_Click(sender As Object, e As EventArgs) Handles cmd_About.Click
        Dim MsgAppNameVersion As String = "Aspecta " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        Dim MsgImageMagickNET As String = "Powered by ImageMagick " & MagickNET.Version & vbCrLf & "TelnoTix " & LibVersion.GetLibraryVersion()
        SuperMessages.AboutBox(Me, "Aspecta", MsgAppNameVersion, "by Morgan Sample", MsgImageMagickNET,
                                                        IO.Path.Combine(Application.StartupPath, "AboutLogo.png"))
    End Sub
#End Region

End Class
