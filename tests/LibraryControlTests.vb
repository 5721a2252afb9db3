''' <summary>The TelnoTix controls that other programs place on their forms, each on a form under Xvfb.</summary>
Public Class LibraryControlTests

    ''' <summary>
    ''' Runs the message loop until the condition holds or the deadline passes; on timeout it
    ''' returns quietly, and the caller's next assertion reports the failure.
    ''' </summary>
    Private Shared Sub Pump(Until As Func(Of Boolean), Optional Seconds As Integer = 10)
        Dim Deadline = Date.Now.AddSeconds(Seconds)
        While Not Until() AndAlso Date.Now < Deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    <Fact>
    Public Sub FoldBoxOpensOnlyTheAskedSections()
        Using Host As New Form With {.Size = New Size(300, 600)}, Box As New FoldBox With {.Dock = DockStyle.Fill}
            Host.Controls.Add(Box)
            Dim Toggled As Integer = 0
            AddHandler Box.SectionToggled, Sub() Toggled += 1
            For Each Caption In {"One", "Two", "Three"}
                Box.AddSection(Caption).Body.Controls.Add(New Label With {.Height = 100, .Text = Caption})
            Next
            Host.Show()
            Application.DoEvents()
            Dim Header = Box.SectionNamed("One").HeaderHeight
            ' Sections start open: before any call, Two is taller than its header plus its
            ' 100-high label.
            Assert.True(Box.SectionNamed("Two").Height > Header + 100, Box.SectionNamed("Two").Height.ToString())
            ' OpenOnly closes every section not named, so One shrinks to exactly its header
            ' height.
            Box.OpenOnly({"Two"})
            Assert.Equal({"Two"}, Box.OpenCaptions)
            Assert.Equal(Header, Box.SectionNamed("One").Height)
            Assert.True(Box.SectionNamed("Two").Height > Header + 100)
            Assert.True(Toggled > 0)
            Box.CloseAll()
            Assert.Empty(Box.OpenCaptions)
            ' At 250 high the three open sections, each over header plus 100, overflow, so a
            ' vertical scroll bar appears and open sections must leave room for it.
            Host.Height = 250
            Box.OpenAll()
            Assert.True(Box.SectionNamed("One").Width <= Box.ClientSize.Width - SystemInformation.VerticalScrollBarWidth, Box.SectionNamed("One").Width.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub ListBuilderMovesItems()
        Using Host As New Form, Builder As New ListBuilder
            Host.Controls.Add(Builder)
            ' The designer parts are non-public properties reached by reflection; Mouse calls the
            ' protected mouse handlers of the available list directly.
            Dim Part = Function(Name As String) GetType(ListBuilder).GetProperty(Name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Builder)
            Dim Available = CType(Part("lst_Available"), ListBox)
            Dim Mouse = Sub(Name As String, Where As Point) GetType(Control).GetMethod(Name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
                            Invoke(Available, {New MouseEventArgs(MouseButtons.Left, 1, Where.X, Where.Y, 0)})

            ' Before Show the lists have no window, so the drag call returns at once, as under Mono it
            ' can before the drop is handled: outside text dropped then removes nothing, and the drag's
            ' own item dropped then leaves its list.
            Builder.SetLists({"Blue", "Red"}, {})
            Dim DropOnChosen = GetType(Control).GetMethod("OnDragDrop", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            Mouse("OnMouseDown", Available.GetItemRectangle(0).Location + New Size(2, 2))
            Mouse("OnMouseMove", Available.GetItemRectangle(0).Location + New Size(60, 2))
            ' A text drop without the ListBuilderItem marker counts as coming from outside: Blue
            ' is added to the chosen list but stays available.
            DropOnChosen.Invoke(Part("lst_Chosen"), {New DragEventArgs(New DataObject(DataFormats.Text, "Blue"), 0, 0, 0, DragDropEffects.Move, DragDropEffects.Move)})
            Assert.Equal({"Blue", "Red"}, Builder.AvailableItems)
            Mouse("OnMouseDown", Available.GetItemRectangle(0).Location + New Size(2, 2))
            Mouse("OnMouseMove", Available.GetItemRectangle(0).Location + New Size(60, 2))
            Dim Own As New DataObject(DataFormats.Text, "Blue")
            ' The marker makes the drop the builder's own drag, so Blue also leaves the available
            ' list.
            Own.SetData("ListBuilderItem", True)
            DropOnChosen.Invoke(Part("lst_Chosen"), {New DragEventArgs(Own, 0, 0, 0, DragDropEffects.Move, DragDropEffects.Move)})
            Assert.Equal({"Red"}, Builder.AvailableItems)
            ' Both drops added Blue and duplicates are kept, hence two entries.
            Assert.Equal({"Blue", "Blue"}, Builder.ChosenItems)

            Host.Show()
            ' SetLists replaces both lists entirely, discarding the earlier drag results.
            Builder.SetLists({"a", "b", "c"}, {"x"})
            Assert.Equal({"x"}, Builder.ChosenItems)
            Available.SelectedItem = "b"
            CType(Part("cmd_MoveRight"), Button).PerformClick()
            Assert.Contains("b", Builder.ChosenItems)
            Assert.DoesNotContain("b", Builder.AvailableItems)

            ' A double-click moves the last item; a later press below the items and a move start no drag.
            Mouse("OnMouseDown", Available.GetItemRectangle(1).Location + New Size(2, 2))
            ' After b moved, the available list is a, c, so index 1 is c.
            Available.SelectedIndex = 1
            GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Available, {EventArgs.Empty})
            Assert.Contains("c", Builder.ChosenItems)
            ' A press just above the bottom edge lies below the one remaining item, so the
            ' following move must start no drag and leave a in place.
            Mouse("OnMouseDown", New Point(5, Available.ClientSize.Height - 2))
            Mouse("OnMouseMove", New Point(60, Available.ClientSize.Height - 2))
            Assert.Equal({"a"}, Builder.AvailableItems)
        End Using
    End Sub

    <Fact>
    Public Sub GlassScrollBarClampsAndPaintsTranslucent()
        Using Host As New Form, Bar As New GlassScrollBar With {.Minimum = 0, .Maximum = 50, .Size = New Size(16, 200)}
            Host.Controls.Add(Bar)
            Dim Changes As Integer = 0
            AddHandler Bar.ValueChanged, Sub() Changes += 1
            Bar.Value = 500
            Assert.Equal(Bar.Most, Bar.Value)
            Bar.Value = -5
            Assert.Equal(0, Bar.Value)
            ' Each clamped assignment changed the value and raised ValueChanged once, two in all.
            Assert.Equal(2, Changes)
            Bar.Translucent = True
            Bar.Tint = 50
            Host.BackColor = Color.White
            Using Shot As New Bitmap(16, 200)
                Bar.DrawToBitmap(Shot, New Rectangle(0, 0, 16, 200))
                ' A red channel between 100 and 160 at the bottom-left corner rules out both the
                ' plain white host at 255 and black at 0.
                Dim Corner = Shot.GetPixel(0, 199)
                Assert.InRange(CInt(Corner.R), 100, 160)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub PreviewBoxPresentsPicturesFoldersTextAndRefusals()
        Dim Folder = ScratchFolder()
        Dim Picture = Path.Combine(Folder, "photo.png")
        Using B As New Bitmap(400, 200)
            B.Save(Picture, Imaging.ImageFormat.Png)
        End Using
        Dim Album = Path.Combine(Folder, "Album")
        Directory.CreateDirectory(Album)
        File.Copy(Picture, Path.Combine(Album, "cover.png"))
        Dim Notes = Path.Combine(Folder, "notes.txt")
        File.WriteAllText(Notes, "Hello there")
        Using Host As New Form, Box As New PreviewBox
            Host.Controls.Add(Box)
            Host.Show()
            Box.Present(Picture)
            ' Present returns before the picture is ready, so messages are pumped until it
            ' arrives.
            Pump(Function() Box.HasPicture)
            Assert.True(Box.HasPicture)
            Box.Present(Album)
            ' Presenting a new path clears the old picture at once; the folder's picture arrives
            ' later, and cover.png is the only image it holds.
            Assert.False(Box.HasPicture)
            Pump(Function() Box.HasPicture)
            Assert.True(Box.HasPicture)
            ' AsText decides which paths are shown as text, whose content then appears in Showing.
            Box.AsText = Function(P) P.EndsWith(".txt")
            Box.Present(Notes)
            Pump(Function() Box.Showing <> "")
            Assert.Contains("Hello there", Box.Showing)
            Box.Previewable = Function(P) False
            ' Previewable returning False refuses the path at once, with no pumping needed.
            Box.Present(Picture & ".other")
            Assert.True(Box.Refused)
            Box.Previewable = Nothing
            Box.Present(Path.Combine(Folder, "missing.png"))
            ' Pumping for a full second with a condition that never holds gives any background
            ' load time to finish before checking that the missing file produced no picture.
            Pump(Function() False, 1)
            Assert.False(Box.HasPicture)
        End Using
    End Sub

    <Fact>
    Public Sub FontListboxRowsHandTheirOwnStyleAndPrivateFontsTheirOwnFamily()
        Dim Folder = ScratchFolder()
        For Each Name In {"LiberationSans-Regular.ttf", "LiberationSerif-Regular.ttf", "LiberationMono-Regular.ttf"}
            ' The Liberation fonts are copied from the standard Debian location, so the test needs
            ' them installed there.
            File.Copy("/usr/share/fonts/truetype/liberation/" & Name, Path.Combine(Folder, Name))
        Next
        Assert.Equal("Liberation Sans", PrivateFonts.Load(Path.Combine(Folder, "LiberationSans-Regular.ttf")).Name)
        Assert.Equal("Liberation Serif", PrivateFonts.Load(Path.Combine(Folder, "LiberationSerif-Regular.ttf")).Name)
        ' The returned font uses the file's family, Liberation Mono, not the Sans name also
        ' passed.
        Assert.Equal("Liberation Mono", PrivateFonts.From(Path.Combine(Folder, "LiberationMono-Regular.ttf"), 10, FontStyle.Regular, "Sans").FontFamily.Name)
        Using Host As New Form, Fonts As New FontListbox
            Host.Controls.Add(Fonts)
            Dim Chosen As FontStyle? = Nothing
            AddHandler Fonts.FontSelected, Sub(F) Chosen = F.FontStyle
            Fonts.LoadFonts(New FontFileList(Folder))
            Dim List = CType(Fonts.Controls.Find("lst_Fonts", True).First(), ListBox)
            ' Rows include styled variants, so the last row has a non-regular style even though
            ' each file is a regular face.
            Assert.True(List.Items.Count >= 2)
            List.SelectedIndex = 0
            Assert.Equal(FontStyle.Regular, Chosen)
            List.SelectedIndex = List.Items.Count - 1
            Assert.NotEqual(FontStyle.Regular, Chosen)
            ' Each row's Tag holds its style, which is what FontSelected reports.
            Assert.Equal(List.Items(List.Items.Count - 1).Tag, Chosen)
            Assert.Equal(CType(List.Items(0), FontFileInfo).FontFamily.Name, CType(List.Items(0), FontFileInfo).Families(0).Name)
        End Using
    End Sub

    <Fact>
    Public Sub PieChartDrawsItsSlices()
        Dim Chart As New PieChart()
        Chart.Add(Color.Red, "A", 3)
        Chart.Add(Color.Blue, "B", 1)
        Using Picture = CType(Chart.Image(New Size(64, 64)), Bitmap)
            Assert.Equal(64, Picture.Width)
            Dim Quadrants = {Picture.GetPixel(44, 20), Picture.GetPixel(20, 20), Picture.GetPixel(20, 44), Picture.GetPixel(44, 44)}
            ' B's value of 1 in a total of 4 is a quarter turn, so exactly one quadrant centre is
            ' blue and the other three are red.
            Assert.Equal(1, Quadrants.Where(Function(C) C.B > 200 AndAlso C.R < 100).Count())
            Assert.Equal(3, Quadrants.Where(Function(C) C.R > 200 AndAlso C.B < 100).Count())
        End Using
        Assert.Equal(4.0F, Chart.Total)
    End Sub

End Class
