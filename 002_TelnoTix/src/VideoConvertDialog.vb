' A modal Windows Forms dialog for converting one video file into another container. The user
' picks the container, chooses to copy or re-encode the picture and the sound, decides which
' embedded subtitles to keep, names them, adds subtitle files and can export text subtitles to
' .srt. The shared Ask function describes the source first, then builds the dialog, shows it and
' returns Written. The constructor lays out the control fields and wires their handlers; Asked
' turns the control state into a VideoConvert.Options when Convert is pressed. Went runs the
' conversion on a worker task whose CancellationTokenSource is held in Working, and while Working
' is set, Left_ and OnFormClosing cancel the run instead of closing.
Option Strict On
Option Explicit On
Imports System.Threading

''' <summary>Converts a film into another wrapper. One place for several jobs: change the wrapper,
''' copy or re-encode the picture and the sound, keep, name or add subtitles, and extract text
''' subtitles to .srt.  Hence "convert" and not "wrap" -- this moves bits, and
''' may re-encode the video or the sound.
''' </summary>
<System.ComponentModel.DesignerCategory("Code")>
Public Class VideoConvertDialog : Inherits Form

  ''' <summary>
  ''' Only Ask creates the dialog. NewTold can be Nothing, and each section below checks for that
  ''' before listing streams or subtitles, leaving the lists empty.
  ''' </summary>
  Private Sub New(NewSource As String, NewTold As VideoConvert.Description)
    Source = NewSource
    Told = NewTold

    Me.Text = "Convert " & System.IO.Path.GetFileName(Source)
    Me.FormBorderStyle = FormBorderStyle.FixedDialog
    Me.StartPosition = FormStartPosition.CenterParent
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.ShowInTaskbar = False
    Me.AutoScaleMode = AutoScaleMode.Font
    Me.ClientSize = New Size(600, 520)
    ' Escape presses Leave. Its DialogResult of Cancel would close the modal form, but
    ' OnFormClosing refuses to close while a run is active, and its Click handler Left_ cancels
    ' the token.
    Me.CancelButton = Leave

    ' The grid has two columns: captions size to their text in column 0, and each control fills
    ' the rest in column 1. Row is passed ByRef to Put, which advances it, so the order of the Put
    ' calls is the order of the rows from top to bottom.
    Dim Grid As New TableLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(12), .ColumnCount = 2}
    Grid.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
    Grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
    Dim Row As Integer = 0

    '--- STREAMS ---
    If Told IsNot Nothing Then
      For Each Stream As VideoConvert.Stream_ In Told.Streams
        ' Each entry is a plain string made of the stream kind and its ToString. The list is for
        ' display only, and nothing reads its items back.
        Streams.Items.Add(Stream.Kind.ToString & ": " & Stream.ToString)
      Next
    End If
    Streams.Anchor = AnchorStyles.Left Or AnchorStyles.Right
    Put(Grid, Row, "Holds:", Streams)

    '--- WRAPPER ---
    For Each Type_ As VideoConvert.Container In VideoConvert.Containers
      Wrapper.Items.Add(Type_)
    Next
    ' When ContainerOf does not recognise the source, the first entry of Containers is
    ' preselected. No handlers are attached yet, so this does not set a file name.
    Wrapper.SelectedItem = If(VideoConvert.ContainerOf(Source), VideoConvert.Containers(0))
    Put(Grid, Row, "Wrap in:", Wrapper)

    ' Asked reads only the index: index 1 maps to libx265 and any other index to libx264, so
    ' inserting an item here would shift that mapping.
    VideoCodec.Items.AddRange(New Object() {"H.264", "H.265"})
    VideoCodec.SelectedIndex = 0
    Dim VideoLine As FlowLayoutPanel =
      Line_(VideoCopy, VideoEncode, VideoCodec,
            New Label With {.Text = "quality", .AutoSize = True, .Margin = New Padding(8, 6, 0, 0)},
            VideoQuality,
            New Label With {.Text = "(16 best, 32 smallest)", .AutoSize = True,
                            .ForeColor = SystemColors.GrayText, .Margin = New Padding(6, 6, 0, 0)})
    Put(Grid, Row, "Picture:", VideoLine)

    AudioCodec.Items.AddRange(New Object() {"AAC", "Opus"})
    AudioCodec.SelectedIndex = 0
    Dim AudioLine As FlowLayoutPanel =
      Line_(AudioCopy, AudioEncode, AudioCodec,
            New Label With {.Text = "at", .AutoSize = True, .Margin = New Padding(8, 6, 0, 0)},
            AudioKbps,
            New Label With {.Text = "kbps", .AutoSize = True, .Margin = New Padding(4, 6, 0, 0)})
    Put(Grid, Row, "Sound:", AudioLine)

    '--- SUBTITLES ---
    If Told IsNot Nothing Then
      For Each Subtitle As VideoConvert.Stream_ In Told.Subtitles
        ' The Stream_ objects themselves are the items, all ticked, so CheckedItems yields objects
        ' that Asked and Extracted cast back. An empty DisplayMember makes each item show its
        ' ToString.
        Kept.Items.Add(Subtitle, True)
      Next
    End If
    Kept.DisplayMember = ""
    Kept.Anchor = AnchorStyles.Left Or AnchorStyles.Right
    Dim SubtitleGrid As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Anchor = AnchorStyles.Left Or AnchorStyles.Right,
                                           .Margin = New Padding(0)}
    SubtitleGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
    SubtitleGrid.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
    Dim SubtitleButtons As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Margin = New Padding(0), .WrapContents = False}
    SubtitleButtons.Controls.Add(TakeOut)
    SubtitleButtons.Controls.Add(Rename)
    SubtitleGrid.Controls.Add(Kept, 0, 0)
    SubtitleGrid.Controls.Add(SubtitleButtons, 1, 0)
    SubtitleGrid.Controls.Add(Added, 0, 1)
    SubtitleGrid.Controls.Add(AddOne, 1, 1)
    Added.Anchor = AnchorStyles.Left Or AnchorStyles.Right
    SubtitleButtons.Anchor = AnchorStyles.Top
    AddOne.Anchor = AnchorStyles.Top
    Put(Grid, Row, "Subtitles:", SubtitleGrid)
    ' With no embedded subtitles, an unticked placeholder string stands in the list. Because it is
    ' a String and not a Stream_, the OfType and TryCast filters elsewhere skip it. WrapperChanged
    ' keeps the list disabled, because it tests Told.Subtitles.Any().
    If Kept.Items.Count = 0 Then
      TakeOut.Enabled = False
      Kept.Items.Add("(none in the film)", False)
      Kept.Enabled = False
    End If

    '--- WHERE TO ---
    Dim Place As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Anchor = AnchorStyles.Left Or AnchorStyles.Right,
                                            .Margin = New Padding(0)}
    Place.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
    Place.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
    Where.Anchor = AnchorStyles.Left Or AnchorStyles.Right
    Place.Controls.Add(Where, 0, 0)
    Place.Controls.Add(Browse, 1, 0)
    Put(Grid, Row, "Save as:", Place)

    Bar.Anchor = AnchorStyles.Left Or AnchorStyles.Right
    ' An empty caption makes Put add no label, so the progress bar and the buttons sit in column 1
    ' only.
    Put(Grid, Row, "", Bar)
    Dim Buttons As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft, .AutoSize = True,
                                             .Anchor = AnchorStyles.Right, .Margin = New Padding(0)}
    ' In a RightToLeft flow, Leave is added first and sits rightmost, with Go to its left.
    Buttons.Controls.Add(Leave)
    Buttons.Controls.Add(Go)
    Put(Grid, Row, "", Buttons)
    Me.Controls.Add(Grid)

    AddHandler Wrapper.SelectedIndexChanged, Sub() WrapperChanged()
    AddHandler VideoCopy.CheckedChanged, Sub() Modes()
    AddHandler AudioCopy.CheckedChanged, Sub() Modes()
    ' Only typing in the box while it has focus stops the name from following the wrapper.
    ' WrapperChanged sets the text while the focus is normally on the wrapper combo, and Browsed
    ' clears NameFollows itself.
    AddHandler Where.TextChanged, Sub()
                                    If Where.Focused Then NameFollows = False
                                  End Sub
    AddHandler Browse.Click, Sub() Browsed()
    AddHandler AddOne.Click, Sub() AddedOne()
    ' The form and all three lists accept drops, and Dragged and Dropped decide whether the data
    ' holds subtitle files.
    For Each Surface As Control In New Control() {Me, Added, Kept, Streams}
      Surface.AllowDrop = True
      AddHandler Surface.DragEnter, AddressOf Dragged
      AddHandler Surface.DragDrop, AddressOf Dropped
    Next
    AddHandler Rename.Click, Sub() Renaming()
    AddHandler Added.DoubleClick, Sub() Renaming()
    AddHandler Kept.DoubleClick, Sub() Renaming()
    AddHandler TakeOut.Click, Sub() Extracted()
    AddHandler Go.Click, Sub() Went()
    AddHandler Leave.Click, Sub() Left_()

    ' Wrapper.SelectedItem was set above, before the handlers were attached. These calls set the
    ' first file name and the enabled states by hand.
    WrapperChanged()
    Modes()
  End Sub

  ' A single row of the dialog, many controls
  Private Shared Function Line_(ParamArray Parts As Control()) As FlowLayoutPanel
    Dim Whole As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0)}
    For Each Part As Control In Parts
      ' Radio buttons get a top margin of 4 and a right margin of 8 so that they line up with the
      ' combo boxes. Other parts keep the margins they were created with.
      If TypeOf Part Is RadioButton Then Part.Margin = New Padding(0, 4, 8, 0)
      Whole.Controls.Add(Part)
    Next
    Return Whole
  End Function

  ' A caption name and the tool, one grid row
  Private Shared Sub Put(Grid As TableLayoutPanel, ByRef Row As Integer, Caption As String, What As Control)
    ' Each call adds exactly one AutoSize row, so the row styles stay in step with Row.
    Grid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
    If Caption <> "" Then
      Grid.Controls.Add(New Label With {.Text = Caption, .AutoSize = True,
                                        .Anchor = AnchorStyles.Top Or AnchorStyles.Left, .Margin = New Padding(0, 6, 8, 0)}, 0, Row)
    End If
    Grid.Controls.Add(What, 1, Row)
    Row += 1
  End Sub

#Region "  What goes where "

  Private ReadOnly Source As String
  Private ReadOnly Told As VideoConvert.Description
  Private ReadOnly Streams As New ListBox With {.Height = 70, .IntegralHeight = False}

  Private ReadOnly Wrapper As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}

  Private ReadOnly VideoCopy As New RadioButton With {.Text = "Copy", .AutoSize = True, .Checked = True}
  Private ReadOnly VideoEncode As New RadioButton With {.Text = "Re-encode as", .AutoSize = True}
  Private ReadOnly VideoCodec As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 90}
  Private ReadOnly VideoQuality As New NumericUpDown With {.Minimum = 16, .Maximum = 32, .Value = 23, .Width = 55}

  Private ReadOnly AudioCopy As New RadioButton With {.Text = "Copy", .AutoSize = True, .Checked = True}
  Private ReadOnly AudioEncode As New RadioButton With {.Text = "Re-encode as", .AutoSize = True}
  Private ReadOnly AudioCodec As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 90}
  Private ReadOnly AudioKbps As New NumericUpDown With {.Minimum = 64, .Maximum = 512, .Increment = 32, .Value = 192, .Width = 60}

  Private ReadOnly Kept As New CheckedListBox With {.Height = 60, .IntegralHeight = False, .CheckOnClick = True}
  Private ReadOnly Added As New ListBox With {.Height = 44, .IntegralHeight = False}
  Private ReadOnly AddOne As New Button With {.Text = "Add file...", .AutoSize = True}
  Private ReadOnly Rename As New Button With {.Text = "Name...", .AutoSize = True}
  Private ReadOnly TakeOut As New Button With {.Text = "Extract ticked to .srt", .AutoSize = True}
  Private ReadOnly AddedFiles As New List(Of String)
  Private ReadOnly AddedNames As New List(Of String)
  Private ReadOnly Renamed As New Dictionary(Of Integer, String)

  Private ReadOnly Where As New TextBox With {.Width = 380}
  Private ReadOnly Browse As New Button With {.Text = "Browse...", .AutoSize = True}
  Private ReadOnly Bar As New ProgressBar With {.Minimum = 0, .Maximum = 100, .Height = 14, .Visible = False}
  Private ReadOnly Go As New Button With {.Text = "Convert", .AutoSize = True}
  Private ReadOnly Leave As New Button With {.Text = "Cancel", .AutoSize = True, .DialogResult = DialogResult.Cancel}
  Private NameFollows As Boolean = True

#End Region

#Region "  The desk "

  Private ReadOnly Property Chosen As VideoConvert.Container
    Get
      Return TryCast(Wrapper.SelectedItem, VideoConvert.Container)
    End Get
  End Property

  ' Naming follows the wrapper until they rename it
  Private Sub WrapperChanged()
    Dim Goes As VideoConvert.Container = Chosen
    If Goes Is Nothing Then Return

    If NameFollows Then
      ' Example: for D:\f\a.mkv with a wrapper whose Extension is .mp4, the name becomes
      ' D:\f\a.mp4. If the chosen wrapper has the source's own extension, ChangeExtension gives
      ' back the source path, so the name becomes D:\f\a (converted).mkv instead.
      Dim NewName As String = System.IO.Path.ChangeExtension(Source, Goes.Extension)
      If String.Equals(NewName, Source, StringComparison.OrdinalIgnoreCase) Then
        NewName = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Source),
                                         System.IO.Path.GetFileNameWithoutExtension(Source) & " (converted)" & Goes.Extension)
      End If
      Where.Text = NewName
    End If

    ' Subtitles only where the wrapper can hold them.
    Dim CanSubtitles As Boolean = Goes.SubtitleCodec <> ""
    Kept.Enabled = CanSubtitles AndAlso Told IsNot Nothing AndAlso Told.Subtitles.Any()
    Added.Enabled = CanSubtitles
    AddOne.Enabled = CanSubtitles
  End Sub

  Private Sub Modes()
    ' The Copy and Re-encode buttons of each line share one panel, so they are exclusive. Watching
    ' only the Copy button's CheckedChanged therefore catches every switch.
    VideoCodec.Enabled = VideoEncode.Checked
    VideoQuality.Enabled = VideoEncode.Checked
    AudioCodec.Enabled = AudioEncode.Checked
    AudioKbps.Enabled = AudioEncode.Checked
  End Sub

#End Region

#Region "  Files "

  Private Sub Browsed()
    ' An empty or illegal name in the box leaves the dialog at its own folder and name.
    Dim Folder As String = "", FileName As String = ""
    ' GetDirectoryName and GetFileName can throw on characters that are illegal in a path. The
    ' empty catch then leaves both values empty.
    Try : Folder = System.IO.Path.GetDirectoryName(Where.Text) : FileName = System.IO.Path.GetFileName(Where.Text) : Catch ex As Exception : End Try
    Using SaveDialog As New SaveFileDialog With
          {.Title = "Convert to", .InitialDirectory = Folder,
           .FileName = FileName,
           .Filter = String.Join("|", VideoConvert.Containers.Select(Function(C As VideoConvert.Container) C.Caption & "|*" & C.Extension)),
           .OverwritePrompt = False}
      If Chosen IsNot Nothing Then SaveDialog.FilterIndex = VideoConvert.Containers.IndexOf(Chosen) + 1
      ' OverwritePrompt is off because Went asks about overwriting when Convert is pressed.
      If SaveDialog.ShowDialog(Me) <> DialogResult.OK Then Return

      NameFollows = False
      Where.Text = SaveDialog.FileName
      ' With an unrecognised extension the wrapper stays as it was, and Went later replaces the
      ' extension with that of the chosen wrapper.
      Dim Goes As VideoConvert.Container = VideoConvert.ContainerOf(SaveDialog.FileName)
      ' NameFollows was set to False above, before this line fires WrapperChanged, so the new
      ' wrapper does not overwrite the file name just chosen.
      If Goes IsNot Nothing Then Wrapper.SelectedItem = Goes
    End Using
  End Sub

  Private Sub AddedOne()
    Using Files As New OpenFileDialog With
          {.Title = "Add subtitles", .InitialDirectory = System.IO.Path.GetDirectoryName(Source),
           .Filter = "Subtitle files (*.srt;*.ass;*.ssa;*.vtt)|*.srt;*.ass;*.ssa;*.vtt|All files|*.*", .Multiselect = True}
      If Files.ShowDialog(Me) <> DialogResult.OK Then Return
      ' Take handles duplicates and naming, and cancelling the open dialog adds nothing.
      Take(Files.FileNames)
    End Using
  End Sub

  ' A drag and drop can hold any file who knows what. We only take the subtitle files.
  Private Shared Function SubtitleFiles(e As DragEventArgs) As List(Of String)
    Dim Files As New List(Of String)
    Try
      ' Any failure while reading the drag data is swallowed by the catch below, so a bad drop
      ' yields an empty list. Dropped files may also be .sub, which the Add file dialog does not
      ' filter on.
      If e.Data Is Nothing OrElse Not e.Data.GetDataPresent(DataFormats.FileDrop) Then Return Files
      Dim Given As String() = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
      If Given Is Nothing Then Return Files
      For Each FileName As String In Given
        Dim Extension As String = System.IO.Path.GetExtension(FileName).ToLowerInvariant
        If Extension = ".srt" OrElse Extension = ".ass" OrElse Extension = ".ssa" OrElse Extension = ".vtt" OrElse Extension = ".sub" Then
          ' Only paths that exist as files are kept, so folders and paths that have gone drop out.
          If System.IO.File.Exists(FileName) Then Files.Add(FileName)
        End If
      Next
    Catch ex As Exception

    End Try

    Return Files
  End Function

  Private Sub Dragged(sender As Object, e As DragEventArgs)
    ' The Copy effect needs at least one subtitle file and a wrapper that takes subtitles.
    ' Otherwise the cursor shows no-drop, and Dropped checks AddOne.Enabled again anyway.
    If SubtitleFiles(e).Count > 0 AndAlso AddOne.Enabled Then
      e.Effect = DragDropEffects.Copy
    Else
      e.Effect = DragDropEffects.None
    End If
  End Sub

  Private Sub Dropped(sender As Object, e As DragEventArgs)
    If AddOne.Enabled Then Take(SubtitleFiles(e))
  End Sub

  Private Sub Take(Files As IEnumerable(Of String))
    For Each FullFile As String In Files
      ' Paths are compared ignoring case, so a file dropped or picked a second time is skipped
      ' without asking for a name.
      If AddedFiles.Contains(FullFile, StringComparer.OrdinalIgnoreCase) Then Continue For
      Dim Guessed As String = Languages.Guess(FullFile)
      ' NameBox.Ask returns Nothing on Cancel, and the guessed name is kept then, so cancelling
      ' the prompt still adds the file.
      Dim Name As String = NameBox.Ask(Me, System.IO.Path.GetFileName(FullFile), Guessed)
      If Name Is Nothing Then Name = Guessed
      ' AddedFiles, AddedNames and Added.Items grow together, so one index addresses the same file
      ' in all three. Renaming and Asked depend on this.
      AddedFiles.Add(FullFile)
      AddedNames.Add(Name)
      Added.Items.Add(Shown(Name, FullFile))
    Next
  End Sub

  Private Shared Function Shown(Name As String, FileName As String) As String
    ' Example: the name English with C:\s\film.en.srt shows "English  --  film.en.srt", and an
    ' empty name shows "(unnamed)".
    Return (If(Name = "", "(unnamed)", Name)) & "  --  " & System.IO.Path.GetFileName(FileName)
  End Function

  ' Name the added file or the subtitle in the film
  Private Sub Renaming()
    ' This picks the list the rename is for. It is Added when Added has the focus, or when neither
    ' list has it and only Added has a selection, as after clicking the Name button. Otherwise it
    ' is the selected item of Kept.
    If Added.Focused OrElse (Not Kept.Focused AndAlso Added.SelectedIndex >= 0 AndAlso Kept.SelectedIndex < 0) Then
      Dim Row As Integer = Added.SelectedIndex
      If Row >= 0 Then
        Dim Name As String = NameBox.Ask(Me, System.IO.Path.GetFileName(AddedFiles(Row)), AddedNames(Row))
        If Name IsNot Nothing Then
          AddedNames(Row) = Name
          Added.Items(Row) = Shown(Name, AddedFiles(Row))
        End If
      End If
      Return
    End If

    ' TryCast returns Nothing for the placeholder string shown when the film has no subtitles.
    Dim Spot As VideoConvert.Stream_ = TryCast(Kept.SelectedItem, VideoConvert.Stream_)
    If Spot Is Nothing Then Return

    ' The prompt is prefilled with the stream's existing title, or else with the name
    ' Languages.Named gives for its language code.
    Dim Before As String = If(Spot.Title <> "", Spot.Title, Languages.Named(Spot.Language))
    Dim About As String = Spot.ToString
    Dim NewName As String = NameBox.Ask(Me, About, Before)
    If NewName Is Nothing Then Return

    ' The name is keyed by stream index so that Asked can pass it on, and renaming the same stream
    ' again overwrites the earlier name. The Stream_ object is also changed in place.
    Renamed(Spot.Index) = NewName
    Spot.Title = NewName
    ' If the new name matches a known language, the stream's language code follows it. An empty
    ' code leaves the language unchanged.
    Dim Code As String = Languages.CodeOf(NewName)
    If Code <> "" Then Spot.Language = Code

    ' Put the item back in the list box, otherwise it keeps showing the original title
    Dim Mark As Integer = Kept.SelectedIndex
    ' The tick state is saved before RemoveAt and restored after Insert. Otherwise the reinserted
    ' item would come back unticked, and the selection is put back too.
    Dim Checked As Boolean = Kept.GetItemChecked(Mark)
    Kept.Items.RemoveAt(Mark)
    Kept.Items.Insert(Mark, Spot)
    Kept.SetItemChecked(Mark, Checked)
    Kept.SelectedIndex = Mark
  End Sub

  ' We can only write text subtitles as .srt. The picture subtitles need OCR.

  Private Sub Extracted()
    ' OfType skips the placeholder string, so a film without subtitles returns here at once.
    Dim Ticked As List(Of VideoConvert.Stream_) = Kept.CheckedItems.OfType(Of VideoConvert.Stream_)().ToList
    If Ticked.Count = 0 Then Return

    Dim Written As New List(Of String)
    Dim Skipped As New List(Of String)
    ' Extraction runs synchronously on the UI thread, one ticked stream after another.
    Using New Busy
      For Each Spot As VideoConvert.Stream_ In Ticked
        ' Picture subtitles are not attempted; they go to the Could not write list with the reason
        ' attached.
        If Not VideoConvert.IsText(Spot) Then
          Skipped.Add(Spot.ToString & " (a picture subtitle; only text can be written as .srt)")
          Continue For
        End If

        Dim Into As String = VideoConvert.SubtitleFileFor(Source, Spot)
        If System.IO.File.Exists(Into) Then
          ' The default button is No, so pressing Enter keeps the existing file.
          Dim Answer As DialogResult = MessageBox.Show(Me, System.IO.Path.GetFileName(Into) &
                  " already exists." & vbCrLf & vbCrLf &
                  "Overwrite it?", "Extract subtitles", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
          If Answer <> DialogResult.Yes Then Continue For
        End If

        ' When ExtractSubtitle returns False, the stream is listed under Could not write with no
        ' reason given.
        If VideoConvert.ExtractSubtitle(Source, Spot, Into) Then
          Written.Add(System.IO.Path.GetFileName(Into))
        Else
          Skipped.Add(Spot.ToString)
        End If
      Next
    End Using

    Dim Report As String = ""
    If Written.Count > 0 Then Report = "Written:" & vbCrLf & String.Join(vbCrLf, Written)
    ' Example: two written and one skipped gives a Written block, a blank line and a Could not
    ' write block, shown with a warning icon. If the user declines every overwrite, Report stays
    ' empty and no message appears.
    If Skipped.Count > 0 Then Report &= If(Report = "", "", vbCrLf & vbCrLf) & "Could not write:" & vbCrLf & String.Join(vbCrLf, Skipped)
    If Report <> "" Then MessageBox.Show(Me, Report, "Extract subtitles", MessageBoxButtons.OK, If(Skipped.Count > 0, MessageBoxIcon.Warning, MessageBoxIcon.Information))

    ' _Written is the backing field of the auto-property Written, and it only ever turns True
    ' here. Ask therefore reports True even if the user cancels the conversion afterwards.
    _Written = _Written OrElse (Written.Count > 0)
  End Sub

#End Region

#Region "  Name a subtitle "

  ' A prompt with the languages in a list, can also type in something of its own
  Private NotInheritable Class NameBox : Inherits Form

    ''' <summary>
    ''' The prompt is a label above an editable combo. The combo lists Languages.Names but accepts
    ''' any text.
    ''' </summary>
    Private Sub New(About As String, Prefilled As String)

      Me.Text = "Name the subtitles"
      Me.FormBorderStyle = FormBorderStyle.FixedDialog
      Me.StartPosition = FormStartPosition.CenterParent
      Me.MaximizeBox = False
      Me.MinimizeBox = False
      Me.ShowInTaskbar = False
      Me.AutoScaleMode = AutoScaleMode.Font
      Me.ClientSize = New Size(300, 110)

      Dim Grid As New TableLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(12), .ColumnCount = 1, .RowCount = 3}
      Grid.Controls.Add(New Label With {.Text = About, .AutoSize = True, .AutoEllipsis = True, .Width = 270}, 0, 0)
      For Each LanguageName As String In Languages.Names
        Choice.Items.Add(LanguageName)
      Next
      ' Because of the DropDown style, the prefilled text shows even when it is not one of the
      ' listed names.
      Choice.Text = Prefilled
      Grid.Controls.Add(Choice, 0, 1)
      Dim Ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .AutoSize = True}
      Dim Cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .AutoSize = True}
      Dim Buttons As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft, .AutoSize = True,
                                               .Anchor = AnchorStyles.Right}
      Buttons.Controls.Add(Cancel)
      Buttons.Controls.Add(Ok)
      Grid.Controls.Add(Buttons, 0, 2)
      Me.Controls.Add(Grid)
      ' Enter means OK and Escape means Cancel. Each button's DialogResult ends ShowDialog in Ask.
      Me.AcceptButton = Ok
      Me.CancelButton = Cancel

    End Sub

    Private ReadOnly Choice As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDown, .Width = 240}

    Public Shared Function Ask(Owner As IWin32Window, About As String, Prefilled As String) As String
      Using Dialog As New NameBox(About, Prefilled)
        If Dialog.ShowDialog(Owner) <> DialogResult.OK Then Return Nothing
        ' Nothing means the prompt was cancelled, while an OK with a blank box gives an empty
        ' string, which Shown renders as "(unnamed)".
        Return Dialog.Choice.Text.Trim()
      End Using
    End Function

  End Class

#End Region

#Region "  Go "

  ''' <summary>
  ''' Working is set exactly while a conversion runs. Left_ and OnFormClosing read it to choose
  ''' between stopping the run and closing.
  ''' </summary>
  Private Working As CancellationTokenSource = Nothing

  ''' <summary>
  ''' As an Async Sub event handler, this returns to the message loop at the Await and resumes on
  ''' the UI thread afterwards, so the code after the Await can touch controls.
  ''' </summary>
  Private Async Sub Went()
    Dim Run As VideoConvert.Options = Asked()
    ' An empty Save as box does nothing and shows no message.
    If Run.Target = "" Then Return
    ' Example: D:\out\film, or film.xyz with an unrecognised extension, becomes D:\out\film.mp4
    ' under a wrapper whose Extension is .mp4. A recognised extension that differs from the chosen
    ' wrapper is kept as typed.
    If VideoConvert.ContainerOf(Run.Target) Is Nothing AndAlso Chosen IsNot Nothing Then
      Run.Target = System.IO.Path.ChangeExtension(Run.Target, Chosen.Extension)
    End If

    ' This is checked after the extension fix, so a name that only becomes the source once its
    ' extension changes is caught too.
    If String.Equals(Run.Target, Source, StringComparison.OrdinalIgnoreCase) Then
      MessageBox.Show(Me, "That would write the film over itself. Give the copy another name.", "Convert", MessageBoxButtons.OK, MessageBoxIcon.Warning)
      Return
    End If

    If System.IO.File.Exists(Run.Target) Then
      Dim Answer As DialogResult = MessageBox.Show(Me, System.IO.Path.GetFileName(Run.Target) &
            " already exists." & vbCrLf & vbCrLf &
            "Overwrite it?", "Convert", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
      If Answer <> DialogResult.Yes Then Return
    End If

    Working = New CancellationTokenSource()
    ' The token is copied locally because Working is cleared before the cancellation check below.
    Dim TokenHere As CancellationToken = Working.Token
    Go.Enabled = False
    Bar.Value = 0
    Bar.Visible = True
    Leave.Text = "Stop"

    Dim OK As Boolean
    Try
      ' The conversion runs on a pool thread, and so does its progress callback. The callback
      ' therefore posts the value to the UI thread with BeginInvoke and clamps it to 0 through
      ' 100, because ProgressBar.Value throws outside its range; a report of 105 shows as 100.
      OK = Await Task.Run(Function() VideoConvert.Convert(Source, Run,
                Sub(Percent As Integer)
                  Try
                    ' The IsDisposed test and the empty catch keep a late progress report after
                    ' the form has gone from throwing on the worker thread.
                    If Not Me.IsDisposed Then Me.BeginInvoke(New Action(Sub() Bar.Value = Math.Max(0, Math.Min(100, Percent))))
                  Catch ex As Exception
                  End Try
                End Sub, TokenHere))
    Catch ex As Exception
      OK = False
      ' A thrown exception is stored in LastComplaint, so the failure message below shows it in
      ' the same way as a reported failure.
      VideoConvert.LastComplaint = ex.Message
    End Try

    If Not IsDisposed Then
      ' Working must be cleared before the Close below, or OnFormClosing would see a run in progress,
      ' cancel the close and keep the dialog open.
      Working = Nothing
      Leave.Text = "Cancel"
      Go.Enabled = True
      Bar.Visible = False
      ' A stopped run shows no message and leaves the dialog open with its controls reset, ready
      ' for another try.
      If Not TokenHere.IsCancellationRequested Then
        If OK Then
          _Written = True
          ' Setting DialogResult on a modal form already ends ShowDialog, and Close is called as
          ' well.
          DialogResult = DialogResult.OK
          Close()
        Else
          MessageBox.Show(Me, "The film could not be written." & vbCrLf & vbCrLf & VideoConvert.LastComplaint, "Convert", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
      End If
    End If

  End Sub

  Private Sub Left_()
    If Working IsNot Nothing Then
      ' During a run, Stop only requests cancellation, and Went restores the buttons once the task
      ' returns.
      Working.Cancel()
    Else
      DialogResult = DialogResult.Cancel
      Me.Close()
    End If
  End Sub

  Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
    ' Any attempt to close during a run, such as the title bar button, Escape or Leave's
    ' DialogResult, cancels the work and keeps the form open. A later close succeeds once Went has
    ' cleared Working.
    If Working IsNot Nothing Then
      Working.Cancel()
      e.Cancel = True
    End If
    MyBase.OnFormClosing(e)
  End Sub

  ''' <summary>
  ''' Written is True when Went finished a conversion successfully or Extracted wrote at least one
  ''' .srt.
  ''' </summary>
  Public ReadOnly Property Written As Boolean

  ' Describe the film, show the dialog; True if anything was written
  Public Shared Function Ask(Owner As IWin32Window, Source As String) As Boolean
    ' Describe runs before the dialog appears. If it gives Nothing, the dialog opens with empty
    ' stream and subtitle lists.
    Dim Told As VideoConvert.Description = Nothing
    Using New Busy
      Told = VideoConvert.Describe(Source)
    End Using

    Using Dialog As New VideoConvertDialog(Source, Told)
      ' The result of ShowDialog is ignored and only Written decides the return value, so
      ' extracted subtitles count even when the dialog is cancelled.
      Dialog.ShowDialog(Owner)
      Ask = Dialog.Written
    End Using
  End Function

#End Region

#Region "  Options "

  ' The desk becomes options object
  Public Function Asked() As VideoConvert.Options
    ' The codec, quality and bitrate are always filled in, even when Copy is selected. The quality
    ' comes from a spinner limited to 16 through 32, and the bitrate from one limited to 64
    ' through 512.
    Dim Run As New VideoConvert.Options With {.Target = Where.Text.Trim(),
      .Video = If(VideoCopy.Checked, VideoConvert.Treatment.Copy, VideoConvert.Treatment.Encode),
      .VideoCodec = If(VideoCodec.SelectedIndex = 1, "libx265", "libx264"),
      .Quality = CInt(VideoQuality.Value),
      .Audio = If(AudioCopy.Checked, VideoConvert.Treatment.Copy, VideoConvert.Treatment.Encode),
      .AudioCodec = If(AudioCodec.SelectedIndex = 1, "libopus", "aac"),
      .AudioKbps = CInt(AudioKbps.Value)}

    For Each Spot As VideoConvert.Stream_ In Kept.CheckedItems.OfType(Of VideoConvert.Stream_)()
      Run.KeptSubtitles.Add(Spot.Index)
    Next
    ' Subtitles are dropped only when the Kept list is enabled and nothing in it is ticked.
    ' Example: three embedded subtitles, all unticked, give an empty KeptSubtitles and
    ' DropSubtitles True. A disabled list gives False with KeptSubtitles empty.
    Run.DropSubtitles = Kept.Enabled AndAlso Run.KeptSubtitles.Count = 0

    ' The two parallel lists are copied index by index, so each name stays paired with its file.
    For Mark As Integer = 0 To AddedFiles.Count - 1
      Run.AddedSubtitles.Add(AddedFiles(Mark))
      Run.AddedNames.Add(AddedNames(Mark))
    Next

    ' Every rename is passed on, including those for streams that are no longer ticked.
    For Each Rename As KeyValuePair(Of Integer, String) In Renamed
      Run.Renamed(Rename.Key) = Rename.Value
    Next

    Return Run
  End Function

#End Region

End Class
