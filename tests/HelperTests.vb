''' <summary>TelnoTix's helper modules: images, colours, dates, percentages, the ledger and the message boxes.</summary>
Public Class HelperTests

    ''' <summary>A 300×200 picture, red in the top-left 100×100 and blue elsewhere.</summary>
    Private Shared Function Picture() As Bitmap
        Dim Made As New Bitmap(300, 200)
        Using G = Graphics.FromImage(Made)
            G.Clear(Color.Blue)
            G.FillRectangle(Brushes.Red, 0, 0, 100, 100)
        End Using
        Return Made
    End Function

    <Fact>
    Public Sub ImagesKeepWidthAndHeightInTheirPlaces()
        Using Source = Picture()
            ' Sizes go height first, then width, so 50 and 80 must give a crop 80 wide and 50
            ' high.
            Using Cropped = SuperImages.Crop(Source, CShort(50), CShort(80))
                Assert.Equal(New Size(80, 50), Cropped.Size)
            End Using
            ' With an offset of 100 on either axis the crop starts outside the red square, so its
            ' pixel at (5, 5) must be blue whichever order the offsets take.
            Using Cropped = SuperImages.Crop(Source, CShort(100), CShort(0), CShort(50), CShort(80))
                Assert.Equal(New Size(80, 50), Cropped.Size)
                Assert.Equal(Color.Blue.ToArgb(), CType(Cropped, Bitmap).GetPixel(5, 5).ToArgb())
            End Using
            Using Stretched = SuperImages.Stretch(Source, CShort(100), CShort(30))
                Assert.Equal(New Size(30, 100), Stretched.Size)
            End Using
            Using Covered = SuperImages.Cover(Source, CShort(100), CShort(100))
                Assert.Equal(New Size(100, 100), Covered.Size)
            End Using
            ' Fit only promises to stay within 60 wide and 100 high; the actual size goes into the
            ' failure message.
            Using Fitted = SuperImages.Fit(Source, CShort(100), CShort(60))
                Assert.True(Fitted.Width <= 60 AndAlso Fitted.Height <= 100, Fitted.Size.ToString())
            End Using
        End Using
        Dim IconFile = Path.Combine(ScratchFolder(), "picture.ico")
        ' A non-square 48×32 bitmap makes an icon whose size was swapped or squared fail the check
        ' after reloading.
        Using Small As New Bitmap(48, 32)
            SuperImages.SaveAsIcon(Small, IconFile)
        End Using
        Using Saved As New Icon(IconFile)
            Assert.Equal(New Size(48, 32), Saved.Size)
        End Using
    End Sub

    <Fact>
    Public Sub TransparencyAndFlatten()
        Using Clear As New Bitmap(20, 20, Imaging.PixelFormat.Format32bppArgb)
            Using G = Graphics.FromImage(Clear)
                G.Clear(Color.Transparent)
                G.FillRectangle(Brushes.Red, 0, 0, 10, 20)
            End Using
            Assert.True(SuperImages.HasTransparency(Clear))
            ' Flattening onto white turns the transparent point (15, 5) white and leaves the
            ' opaque point (5, 5) red.
            Using Flat = CType(SuperImages.Flatten(Clear, Color.White), Bitmap)
                Assert.False(SuperImages.HasTransparency(Flat))
                Assert.Equal(Color.White.ToArgb(), Flat.GetPixel(15, 5).ToArgb())
                Assert.Equal(Color.Red.ToArgb(), Flat.GetPixel(5, 5).ToArgb())
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' libgdiplus holds property items only on images read from a file, and writes none, so the EXIF
    ''' copy is checked between two such images, and the resized copy by its size.
    ''' </summary>
    <Fact>
    Public Sub AResizedCopyKeepsItsExif()
        Dim Folder = ScratchFolder()
        Dim Source = Path.Combine(Folder, "photo.jpg")
        Using Made = Picture()
            Made.Save(Source, Imaging.ImageFormat.Jpeg)
        End Using
        Using Original = Image.FromFile(Source), Copy = Image.FromFile(Source)
            ' PropertyItem has no public constructor, so an uninitialised instance is made and its
            ' fields are filled by hand.
            Dim Tag = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Imaging.PropertyItem)), Imaging.PropertyItem)
            Tag.Id = &H10E : Tag.Type = 2
            Tag.Value = Text.Encoding.ASCII.GetBytes("Harbour at dawn" & vbNullChar)
            ' Len is the byte count: 15 characters plus the trailing null, 16.
            Tag.Len = Tag.Value.Length
            Original.SetPropertyItem(Tag)
            Call New ImageProperties(Original).CloneTo(New ImageProperties(Copy))
            Assert.Contains("Harbour at dawn", Text.Encoding.ASCII.GetString(Copy.GetPropertyItem(&H10E).Value))
        End Using
        Dim Target = Path.Combine(Folder, "small.jpeg")
        ' Height 100 and width 150 match the 3:2 shape of the 300×200 source, giving exactly
        ' 150×100; the .jpeg target is read back as small.jpg, so the copy is expected under that
        ' extension.
        SuperImages.CopyResized(New FileInfo(Source), Target, 100, 150)
        Using Small = Image.FromFile(Path.Combine(Folder, "small.jpg"))
            Assert.Equal(New Size(150, 100), Small.Size)
        End Using
        ' Stretch drops the 3:2 shape and fills height 150, width 100 exactly.
        SuperImages.CopyResized(New FileInfo(Source), Path.Combine(Folder, "tall.jpg"), 150, 100, Stretch:=True)
        Using Tall = Image.FromFile(Path.Combine(Folder, "tall.jpg"))
            Assert.Equal(New Size(100, 150), Tall.Size)
        End Using
    End Sub

    <Fact>
    Public Sub ColoursRoundTripAndContrast()
        For Each Sample In {Color.FromArgb(200, 30, 60), Color.FromArgb(10, 180, 90), Color.FromArgb(40, 40, 220), Color.FromArgb(128, 128, 128)}
            For Each Back In {SuperColors.FromHSL(SuperColors.ToHSL(Sample)), SuperColors.FromHSV(SuperColors.ToHSV(Sample)), SuperColors.FromHCL(SuperColors.ToHCL(Sample))}
                ' The three channel differences together may be at most 3, allowing for rounding
                ' in each conversion.
                Assert.InRange(Math.Abs(CInt(Back.R) - Sample.R) + Math.Abs(CInt(Back.G) - Sample.G) + Math.Abs(CInt(Back.B) - Sample.B), 0, 3)
            Next
        Next
        Assert.Equal(21.0, SuperColors.ContrastRatio(Color.Black, Color.White), 1)
        Assert.Equal(Color.White.ToArgb(), SuperColors.BestForeground(Color.Navy).ToArgb())
        Assert.Equal(Color.Black.ToArgb(), SuperColors.BestForeground(Color.Yellow).ToArgb())
        ' Upper-case #RRGGBB with no alpha by default: 128 becomes 80.
        Assert.Equal("#FF8000", SuperColors.ToHex(Color.FromArgb(255, 128, 0)))
        Assert.Equal(Color.FromArgb(255, 255, 0, 0).ToArgb(), SuperColors.FromHex("#f00").ToArgb())
        ' True adds the alpha to the hex, so a half-transparent 128 survives the round trip.
        Assert.Equal(Color.FromArgb(128, 1, 2, 3).ToArgb(), SuperColors.FromHex(SuperColors.ToHex(Color.FromArgb(128, 1, 2, 3), True)).ToArgb())
    End Sub

    <Fact>
    Public Sub DatesMonthsAndPercentages()
        Assert.Equal(1, SuperDates.Months(TimeSpan.FromDays(10)))
        Assert.Equal(12, SuperDates.Months(TimeSpan.FromDays(365)))
        ' November 2023 to February 2024 counts 3 across the year boundary.
        Assert.Equal(3, SuperDates.Months(New Date(2023, 11, 1), New Date(2024, 2, 1)))
        Dim March As New AbsoluteMonth(New Date(2024, 3, 15))
        Assert.Equal(New Date(2024, 3, 1), March.ToDate())
        ' Addition changes the AbsoluteMonth in place and returns the same instance, so March
        ' itself moves ten months on to January 2025.
        Dim Later = March + 10
        Assert.Same(March, Later)
        Assert.Equal(New Date(2025, 1, 1), March.ToDate())

        Dim Part As New Percentage(30, 120)
        Assert.Equal(25.0F, Part.Percent)
        ' Lowering MaxValue below the value of 30 pulls Value down to 20.
        Part.MaxValue = 20
        Assert.Equal(20.0F, Part.Value)
        Assert.Equal(50.0F, Percentage.CalcPercentage(5, 10))
        Assert.Equal(3.0F, Percentage.CalcValue(30, 10))
    End Sub

    <Fact>
    Public Sub LedgerNotesAndTurns()
        ' This first Since clears what earlier tests noted, so the later line holds only these
        ' entries.
        Ledger.Since()
        Ledger.Note("Page", 40)
        Ledger.Note("Page", 60)
        Ledger.Note("Booklet", 500)
        Using Ledger.Timing("Nap")
            Threading.Thread.Sleep(5)
        End Using
        Dim Line = Ledger.Since()
        ' Same names are summed with a count and listed by total time, largest first: 500, then 40
        ' + 60 = 100, then the roughly 5 ms nap.
        Assert.StartsWith("Booklet x1 (500 ms); Page x2 (100 ms); Nap x1", Line)
        ' Since also resets the tally, so a second call straight after no longer mentions Page.
        Assert.DoesNotContain("Page", Ledger.Since())
        Assert.NotEqual("", LibVersion.GetLibraryVersion())
    End Sub

    <Fact>
    Public Sub MessageBoxesAreAnswered()
        Using Owner As New Form With {.Text = "Owner"}
            Owner.Show()
            Dim Said As New List(Of String)
            ' The timer from Answer clicks Yes when the question opens, and disposing it at End
            ' Using stops it before the next box.
            Using Answer("Yes", Said)
                Assert.True(SuperMessages.AskBox("Keep going?", "Question"))
            End Using
            Said.Clear()
            Using Answer("OK", Said)
                Assert.Equal(DialogResult.OK, SuperMessages.AboutBox(Owner, "Sample App", "Sample App 1.2", "by Someone", "Powered by things", "/no/such/logo.png"))
            End Using
            ' Said holds the text of every control on the answered box, so the version and credit
            ' lines must appear among them.
            Assert.Contains(Said, Function(Text) Text.Contains("Sample App 1.2") AndAlso Text.Contains("Powered by things"))
        End Using
    End Sub

End Class
