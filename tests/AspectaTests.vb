Imports Aspecta

''' <summary>Aspecta's command line, run as a user runs it, and the rules in ConversionSettings that it rests on.</summary>
Public Class AspectaTests

    ''' <summary>
    ''' The program under test is started from the test assembly's own folder, so Aspecta.exe must
    ''' sit beside the tests.
    ''' </summary>
    Private Shared ReadOnly Exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Aspecta.exe")

    ''' <summary>The window's tests load Magick.NET in this process, as the program's start does.</summary>
    Shared Sub New()
        Program.KeepNativeLibrariesApart()
    End Sub

    ''' <summary>A 300×200 PNG (or BMP, by its name) whose left half is red and right half blue.</summary>
    Private Shared Function MakeImage(Folder As String, Optional Name As String = "in.png") As String
        ' The red fill covers x 0 to 149 and the blue clear shows from 150 to 299. The tests can
        ' then tell which side a crop kept by sampling one pixel on each side.
        Dim FilePath As String = Path.Combine(Folder, Name)
        Using B As New Bitmap(300, 200), G As Graphics = Graphics.FromImage(B)
            G.Clear(Color.Blue)
            G.FillRectangle(Brushes.Red, 0, 0, 150, 200)
            ' The format follows only a lower-case .bmp ending. Any other name, whatever its
            ' extension, is written as PNG.
            B.Save(FilePath, If(Name.EndsWith(".bmp"), Imaging.ImageFormat.Bmp, Imaging.ImageFormat.Png))
        End Using
        Return FilePath
    End Function

    Private Shared Function Aspecta(Folder As String, Arguments As String) As (Code As Integer, Output As String)
        ' Tests pass bare names such as in.png and look for results under Folder, so the scratch
        ' folder goes to RunProgram with the arguments. The exit code and the printed text come
        ' back for asserting.
        Return RunProgram(Exe, Arguments, Folder)
    End Function

    <Fact>
    Public Sub ConvertsOneFileWithCropOrientationAndLook()
        Dim Folder = ScratchFolder()
        MakeImage(Folder)
        ' Fill at 1:1 crops the 300×200 picture to 200×200. With MiddleLeft the kept columns are 0
        ' to 199, so x 10 is still red and x 190 falls in the blue that starts at 150. Hue 0 and
        ' Saturation 0 map to 100% in ModulatePercent, which leaves the colours exact.
        Dim Run = Aspecta(Folder, "in.png -Display=None -Format=png -Aspect=1:1 -Mode=Fill -Orientation=MiddleLeft -Hue=0 -Saturation=0 -Output=left.png")
        Assert.Equal(0, Run.Code)
        Using Result As New Bitmap(Path.Combine(Folder, "left.png"))
            Assert.Equal(New Size(200, 200), Result.Size)
            Assert.Equal(Color.Red.ToArgb(), Result.GetPixel(10, 100).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), Result.GetPixel(190, 100).ToArgb())
        End Using

        ' Fit inside 150×150 scales 300×200 by 0.5, giving 150×100. Grayscale makes red and blue
        ' nearly equal, and the slack of 4 in the check allows for JPEG rounding.
        Run = Aspecta(Folder, "in.png -Display=None -Format=jpg -Width=150 -Height=150 -Mode=Fit -Grayscale -Quality=90 -Watermark=Sample -InvisibleWatermark=Secret123 -Output=fit.jpg")
        Assert.Equal(0, Run.Code)
        Using Result As New Bitmap(Path.Combine(Folder, "fit.jpg"))
            Assert.Equal(New Size(150, 100), Result.Size)
            Dim Pixel = Result.GetPixel(10, 10)
            Assert.InRange(Math.Abs(CInt(Pixel.R) - Pixel.B), 0, 4)
        End Using
        ' Code page 28591 turns each byte into one character, so the raw JPEG can be searched for
        ' the invisible watermark text.
        Assert.Contains("Secret123", File.ReadAllText(Path.Combine(Folder, "fit.jpg"), Text.Encoding.GetEncoding(28591)))
        Assert.Contains("Visible watermark: Sample", Run.Output)
    End Sub

    <Fact>
    Public Sub HueTurnsRedAndBitDepthCapGivesTwo()
        Dim Folder = ScratchFolder()
        MakeImage(Folder)
        ' Exit code 2 still leaves a written picture: the cap is reported as a warning while the
        ' conversion goes on. With no -Output and the input's own format, the result is read back
        ' from in.png.
        Dim Run = Aspecta(Folder, "in.png -Display=None -Format=png -Hue=120 -BitDepth=16")
        Assert.Equal(2, Run.Code)
        Assert.Contains("Bit depth capped", Run.Output)
        Using Result As New Bitmap(Path.Combine(Folder, "in.png"))
            Dim Pixel = Result.GetPixel(10, 100)
            ' A 120° hue turn moves the red half towards green or blue. The check accepts either,
            ' so it doesn't depend on the direction of the turn.
            Assert.True(Pixel.R < 100 AndAlso (Pixel.G > 150 OrElse Pixel.B > 150), Pixel.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub OutputRulesAndSeveralFiles()
        Dim Folder = ScratchFolder()
        MakeImage(Folder, "a.png")
        MakeImage(Folder, "b.png")
        Assert.Equal(0, Aspecta(Folder, "a.png -Display=None -Format=gif").Code)
        ' Converting the same file again doesn't overwrite a.gif; the new file is numbered
        ' instead.
        Assert.Equal(0, Aspecta(Folder, "a.png -Display=None -Format=gif").Code)
        Assert.True(File.Exists(Path.Combine(Folder, "a (2).gif")))

        ' An -Output ending in a slash names a folder, which is created. Each input keeps its base
        ' name there.
        Assert.Equal(0, Aspecta(Folder, "a.png b.png -Display=None -Format=bmp -Output=out/").Code)
        Assert.True(File.Exists(Path.Combine(Folder, "out", "a.bmp")))
        Assert.True(File.Exists(Path.Combine(Folder, "out", "b.bmp")))

        ' Several inputs with one file name as -Output fail with exit code 1 and a hint to give a
        ' folder.
        Dim Run = Aspecta(Folder, "a.png b.png -Display=None -Output=one.png")
        Assert.Equal(1, Run.Code)
        Assert.Contains("give a folder instead", Run.Output)
        ' An unknown format ends with exit code 1, and so does a missing input.
        Assert.Equal(1, Aspecta(Folder, "a.png -Display=None -Format=xyz").Code)
        Assert.Equal(1, Aspecta(Folder, "missing.png c.png -Display=None").Code)
    End Sub

    <Fact>
    Public Sub WildcardsConvertHeadless()
        Dim Folder = ScratchFolder()
        MakeImage(Folder, "x.png")
        Directory.CreateDirectory(Path.Combine(Folder, "sub"))
        MakeImage(Path.Combine(Folder, "sub"), "a1.png")
        ' There is no -Display switch here, and the run still completes. The pattern *.png matches
        ' only x.png in Folder, not the picture in sub.
        Assert.Equal(0, Aspecta(Folder, "*.png -Format=jpg").Code)
        Assert.True(File.Exists(Path.Combine(Folder, "x.jpg")))
        ' A quoted full path with ? in the file name also expands as a wildcard.
        Assert.Equal(0, Aspecta(Folder, """" & Path.Combine(Folder, "sub", "a?.png") & """ -Format=tif").Code)
        Assert.True(File.Exists(Path.Combine(Folder, "sub", "a1.tif")))
        ' A pattern that matches nothing fails with exit code 1 rather than succeeding with no
        ' work.
        Dim Run = Aspecta(Folder, "*.webp")
        Assert.Equal(1, Run.Code)
        Assert.Contains("No files match", Run.Output)
    End Sub

    <Fact>
    Public Sub WindowConvertSavesWhatABatchAndTheNextWindowUseAndResetClearsIt()
        ' Saved settings are deleted first, so values stored by earlier runs or tests can't change
        ' this test's results.
        Using Reg As New SystemRegistry("Aspecta", "Bralatia")
            Reg.DeleteApp()
        End Using
        Dim Folder = ScratchFolder()
        Dim Photo = MakeImage(Folder, "photo.bmp")
        For Each Name In {"a.bmp", "b.bmp", "c.bmp", "d.bmp"}
            MakeImage(Folder, Name)
        Next
        ' The PNG entry is found by its text, so the test doesn't depend on where it sits in the
        ' list.
        Dim Png = Array.FindIndex(Frame.OutputFormats, Function(F) F.Contains(".png"))
        Using Window As New Frame(New CommandLineArgs({Photo}))
            Window.Show()
            Application.DoEvents()
            Window.OutputFormatList.SelectedIndex = Array.FindIndex(Frame.OutputFormats, Function(F) F.Contains(".jp2"))
            ' Answer stands in for the user on the Save dialog and on the message that follows.
            ' Save As writes photo.jp2 beside the photo.
            Using Saving = Answer("Save", New List(Of String)), Telling = Answer("OK", New List(Of String))
                Window.SaveAsButton.PerformClick()
            End Using
            Assert.True(File.Exists(Path.Combine(Folder, "photo.jp2")))
            Window.OutputFormatList.SelectedIndex = Png
            Window.AspectRatioList.SelectedItem = "1:1"
            ' Convert with PNG and 1:1 writes photo.png at 200×200 and stores the choices, which
            ' the checks below read back.
            Using Answer("OK", New List(Of String))
                Window.ConvertButton.PerformClick()
            End Using
        End Using
        Using Result As New Bitmap(Path.Combine(Folder, "photo.png"))
            Assert.Equal(New Size(200, 200), Result.Size)
        End Using
        Using Reg As New SystemRegistry("Aspecta", "Bralatia")
            Assert.Equal("1:1", Reg("AspectRatio"))
        End Using

        ' A command-line run with no switches uses the settings the window saved, so b.png also
        ' comes out 200×200.
        Assert.Equal(0, Aspecta(Folder, "a.bmp b.bmp").Code)
        Using Result As New Bitmap(Path.Combine(Folder, "b.png"))
            Assert.Equal(New Size(200, 200), Result.Size)
        End Using

        Using Window As New Frame(Nothing)
            Window.Show()
            ' A new window opened with no file shows the saved PNG choice.
            Assert.Equal(Png, Window.OutputFormatList.SelectedIndex)
            Using Answer("OK", New List(Of String), Times:=2)
                ' Reset asks twice, and each question is answered with OK. Afterwards a headless
                ' run writes JPEG again.
                Window.cmd_Reset.PerformClick()
            End Using
        End Using
        Assert.Equal(0, Aspecta(Folder, "c.bmp -Display=None").Code)
        Assert.True(File.Exists(Path.Combine(Folder, "c.jpg")))

        Using Reg As New SystemRegistry("Aspecta", "Bralatia")
            ' PNG is stored again so that -Reset on the command line has something to clear. After
            ' that, d.bmp converts to JPEG.
            Reg.SetValue("OutputFormat", Png)
        End Using
        Assert.Equal(0, Aspecta(Folder, "-Reset").Code)
        Assert.Equal(0, Aspecta(Folder, "d.bmp -Display=None").Code)
        Assert.True(File.Exists(Path.Combine(Folder, "d.jpg")))
        ' -? prints the usage and counts as success.
        Dim Run = Aspecta(Folder, "-?")
        Assert.Equal(0, Run.Code)
        Assert.Contains("Usage: Aspecta", Run.Output)
    End Sub

    <Fact>
    Public Sub WatermarkTextCanBeTypedAgainAfterItWasEmptied()
        ' Emptying the text must not disable the box, or the user couldn't type a new mark.
        ' Retyping must enable the checkbox again.
        Using Dialog As New WatermarkDialog()
            Dialog.Show()
            Dialog.chk_Visible.Checked = True
            Dialog.txt_Visible.Text = ""
            Assert.True(Dialog.txt_Visible.Enabled)
            Dialog.txt_Visible.Text = "New mark"
            Assert.True(Dialog.chk_Visible.Enabled)
            Dialog.chk_Visible.Checked = True
            Dialog.cmd_OK.PerformClick()
            Assert.True(Dialog.VisibleEnabled)
            Assert.Equal("New mark", Dialog.VisibleText)
        End Using
        Using Reg As New SystemRegistry("Aspecta", "Bralatia")
            ' OK writes the mark to the saved settings. They are then deleted so other tests start
            ' clean.
            Assert.Equal("New mark", Reg("WatermarkVisible"))
            Reg.DeleteApp()
        End Using
    End Sub

    <Fact>
    Public Sub AspectParsing()
        Dim W, H As Integer
        Assert.True(ConversionSettings.TryParseRatio("16:9", W, H))
        Assert.Equal((16, 9), (W, H))
        Assert.True(ConversionSettings.TryParsePixelSize("1920 x 1080 px", W, H))
        Assert.Equal((1920, 1080), (W, H))
        Assert.False(ConversionSettings.TryParsePixelSize("0x10", W, H))
        ' Typed sizes like 16x9 or 1920x1080 are matched to the list's own spellings.
        Assert.Equal("16:9", Frame.MatchAspect("16x9"))
        Assert.Equal("1920 x 1080 px", Frame.MatchAspect("1920x1080"))
        Dim Settings As New ConversionSettings()
        ' A leading part of a list entry selects the full entry, while an unknown word throws
        ' ArgumentException.
        Settings.ApplyArgs(New CommandLineArgs({"-Aspect=Instagram: Portrait"}))
        Assert.Equal("Instagram: Portrait (1080 x 1350)", Settings.Aspect)
        Settings.ApplyArgs(New CommandLineArgs({"-Aspect=Free ratio"}))
        Assert.Equal("Free ratio", Settings.Aspect)
        Assert.Throws(Of ArgumentException)(Sub() Settings.ApplyArgs(New CommandLineArgs({"-Aspect=wide"})))
        ' A free pixel size outside the list is accepted, and ApplyAll resizes the 300×200 image
        ' to exactly 150×100.
        Settings.Aspect = "150x100"
        Using Img As New ImageMagick.MagickImage(ImageMagick.MagickColors.Red, 300, 200)
            Settings.ApplyAll(Img)
            Assert.Equal((150, 100), (CInt(Img.Width), CInt(Img.Height)))
        End Using
    End Sub

    <Fact>
    Public Sub ModeOrientationAndColourFolding()
        Dim Settings As New ConversionSettings()
        ' Values are matched ignoring case. bottomright gives crop offsets of 1.0 on both axes,
        ' the far corner.
        Settings.ApplyArgs(New CommandLineArgs({"-Mode=fit", "-Orientation=bottomright"}))
        Assert.False(Settings.Fill)
        Assert.Equal((1.0, 1.0), (Settings.CropOffsetX, Settings.CropOffsetY))
        Assert.Throws(Of ArgumentException)(Sub() Settings.ApplyArgs(New CommandLineArgs({"-Mode=stretch"})))

        ' Saturation -180 folds into grayscale with saturation 0. A hue of 500 is held at 180
        ' rather than wrapped to 140.
        Settings.ApplyArgs(New CommandLineArgs({"-Saturation=-180", "-Hue=500"}))
        Assert.True(Settings.Grayscale)
        Assert.Equal(0, Settings.Saturation)
        Assert.Equal(180, Settings.Hue)
        ' An explicit -Grayscale=False wins over the -180 saturation. A later positive saturation
        ' also switches grayscale off.
        Settings.ApplyArgs(New CommandLineArgs({"-Saturation=-180", "-Grayscale=False"}))
        Assert.False(Settings.Grayscale)
        Settings.ApplyArgs(New CommandLineArgs({"-Grayscale"}))
        Settings.ApplyArgs(New CommandLineArgs({"-Saturation=40"}))
        Assert.False(Settings.Grayscale)
        ' ModulatePercent maps -180 to 90 linearly onto 0 to 150, so 0 gives the unchanged 100%.
        Assert.Equal(0.0, ConversionSettings.ModulatePercent(-180))
        Assert.Equal(150.0, ConversionSettings.ModulatePercent(90))
    End Sub

    <Fact>
    Public Sub BitDepthCap()
        ' 24 gives 8, 16 stays 16, and an unlisted depth such as 12 throws.
        Assert.Equal(8, ConversionSettings.ParseBitDepth(24))
        Assert.Equal(16, ConversionSettings.ParseBitDepth(16))
        Assert.Throws(Of ArgumentException)(Function() ConversionSettings.ParseBitDepth(12))
        ' MaxBitDepthFor takes the extension with or without its dot.
        Assert.Equal(16, ConversionSettings.MaxBitDepthFor(".tiff"))
        Assert.Equal(8, ConversionSettings.MaxBitDepthFor("jpg"))
    End Sub

End Class
