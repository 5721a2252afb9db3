' Lets the user pick music folders, set tagging and trimming options, and run a background job
' that measures loudness with rsgain, showing each album as it is done. The Registry object keeps
' the options, tool paths, last folder and window size. The form reads them at construction, saves
' the options when Start is pressed and saves the window size on close. StartButton_Click may
' first download ffmpeg, then runs NormalizeJob on a worker task whose updates come back on the UI
' thread through a Progress reporter into OnUpdate and Apply. The Finished update calls FinishRun,
' which clears Canceller; a non-Nothing Canceller is what Running reports, and Fetching blocks
' Start during the ffmpeg download.
Imports TelnoTix

Public Class Frame

    'The State of things ---------------------------------

    Private Const FolderHint As String = "Drop an album, an artist, or your whole library here — or Browse…"

    ''' <summary>
    ''' Every persisted value this form uses lives here: the tool paths, LastFolder, the window keys
    ''' and whatever ScanOptions loads and saves through it.
    ''' </summary>
    Private ReadOnly Registry As New SystemRegistry("Music Minder", "Zenratro")
    Private ReadOnly Options As New ScanOptions
    ''' <summary>
    ''' SetFolders replaces this list wholesale with full, de-duplicated folder paths; Start stays
    ''' disabled while it is empty.
    ''' </summary>
    Private ReadOnly Roots As New List(Of String)

    Private Tool As RsGain                              'Where rsgain.exe is
    Private Audio As Ffmpeg                             'Where ffmpeg is, if anywhere
    Private Canceller As Threading.CancellationTokenSource   'Non-nothing while a run is going
    Private Fetching As Boolean                         'True while ffmpeg is downloaded before a run

    Private RunStarted As Date                          'When the current run began
    Private LastLogPath As String                       'The log the last run left
    Private Scanned, Skipped, Problems As Integer       'Tallies for the status bar
    ''' <summary>
    ''' FinishRun clears Canceller; until then drag and drop, Start and the idle status line all see
    ''' a run as under way.
    ''' </summary>
    Private TracksBefore As Integer                     'Tracks safely behind us

    Private ReadOnly Property Running As Boolean
        Get
            Return Canceller IsNot Nothing
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        Try
            ' If the icon can't be taken from the executable, the form keeps whatever icon it
            ' already has.
            Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch
        End Try

        ' Options must be loaded before ShowOptions copies them into the controls; the reverse
        ' order would show the defaults.
        Options.Load(Registry)
        ShowOptions()
        RestoreWindow()
        ShowFolders()
    End Sub

    Private Sub Frame_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' ShowIdleStatus reads Tool and Audio, so the tools must be found first.
        FindTools()
        ShowIdleStatus()
        Dim Args As New CommandLineArgs             'A folder named on the command line?
        ' Folders named on the command line go through the same checks as dropped ones.
        If Args.InputFileCount > 0 Then SetFolders(Args.InputFiles)
        ' CheckForNewerRsGain is an Async Sub, so Load returns while the check goes on; the
        ' rsgain-refetch switch is passed through as its Refetch flag.
        CheckForNewerRsGain(Args.Has("rsgain-refetch"))
    End Sub

    'The tools --------------------------------------------

    Private Sub FindTools()
        ' Tool left Nothing means no usable rsgain: the Locate button is shown and
        ' UpdateStartButton keeps Start disabled.
        Tool = RsGain.Locate(Registry.Value("RsGainPath"))
        Audio = Ffmpeg.Locate(Registry.Value("FfmpegPath"))
        LocateButton.Visible = (Tool Is Nothing)
        UpdateStartButton()
    End Sub

    'Idle status lines: what the tools are, and what we know right now.
    Private Sub ShowIdleStatus(Optional Extra As String = Nothing)
        If Tool Is Nothing Then
            StatusLabel.ForeColor = Color.Firebrick
            StatusLabel.Text = "rsgain was not found. It does the measuring: get it from github.com/complexlogic/rsgain/releases, or use Locate to point to it."
        Else
            StatusLabel.ForeColor = SystemColors.GrayText
            Dim Parts As New List(Of String) From {$"rsgain {Tool.Version} ({Tool.Source})"}
            Parts.Add(If(Audio Is Nothing, "ffmpeg not found (fetched when first needed)", $"ffmpeg {Audio.Version} ({Audio.Source})"))
            If Extra IsNot Nothing Then Parts.Add(Extra)
            StatusLabel.Text = String.Join("   ·   ", Parts)
        End If
    End Sub

    Private Async Sub CheckForNewerRsGain(Optional Refetch As Boolean = False)
        Dim Result As RsGainUpdater.Outcome = Await RsGainUpdater.CheckAsync(Tool, Registry, False, Refetch)
        ' The await can end after the form has closed or a run has begun; the status bar then
        ' belongs to the run, so nothing is written.
        If Not IsDisposed AndAlso Not Running Then
            ' Installed is set when the check put a new rsgain in place, so the tools are located
            ' again to pick it up.
            If Result.Installed IsNot Nothing Then FindTools()
            ShowIdleStatus(Result.Message)
        End If
    End Sub

    Private Async Function EnsureFfmpeg() As Task(Of Boolean)
        ' With ffmpeg already found there is no prompt and no download.
        If Audio IsNot Nothing Then Return True
        If MessageBox.Show(Me, "Stripping silence and folding to mono are done with ffmpeg, which was not found on this machine." & vbCrLf & vbCrLf & "Download it now? It is about 30 MB, from gyan.dev, and goes in your profile folder.", "Music Minder", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return False
        ' Fetching makes both UpdateStartButton and StartButton_Click refuse to start until the
        ' download is over.
        StartButton.Enabled = False
        BrowseButton.Enabled = False
        StatusLabel.ForeColor = SystemColors.GrayText
        Fetching = True
        ' The Progress object is made on the UI thread, so each status text from the download is
        ' shown there. The token passed is None, so nothing on this form stops the download.
        Dim Fetched = Await Ffmpeg.DownloadAsync(New Progress(Of String)(Sub(Text) StatusLabel.Text = Text), Threading.CancellationToken.None)
        ' Fetching is cleared before UpdateStartButton runs below, so Start can be enabled again.
        Fetching = False
        BrowseButton.Enabled = True
        ' A missing tool means failure. Outcome carries the message whether or not the download
        ' worked.
        If Fetched.Ffmpeg Is Nothing Then
            ShowIdleStatus(Fetched.Outcome)
            UpdateStartButton()
            MessageBox.Show(Me, Fetched.Outcome, "Music Minder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Audio = Fetched.Ffmpeg
        ShowIdleStatus(Fetched.Outcome)
        UpdateStartButton()
        Return True
    End Function

    Private Sub LocateButton_Click(sender As Object, e As EventArgs) Handles LocateButton.Click
        Using Dialog As New OpenFileDialog
            Dialog.Title = "Where is rsgain.exe?"
            Dialog.Filter = "rsgain|rsgain.exe|Programs|*.exe"
            Dialog.CheckFileExists = True
            If Dialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ' FindTools reads the path back from the registry, so it has to be written before the
            ' call.
            Registry.Value("RsGainPath") = Dialog.FileName
            FindTools()
            ShowIdleStatus()
            If Tool Is Nothing Then MessageBox.Show(Me, "That program did not answer to --version the way rsgain does.", "Music Minder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Using
    End Sub

    Private Sub AboutButton_Click(sender As Object, e As EventArgs) Handles AboutButton.Click
        Dim Version As String = My.Application.Info.Version.ToString(3)
        Dim Credits As String = $"Loudness by rsgain {If(Tool Is Nothing, "", Tool.Version & " ")}(complexlogic, BSD-2-Clause)," &
            vbCrLf & "with FFmpeg (LGPL), libebur128 (MIT), TagLib (LGPL)." &
            vbCrLf & $"Trimming by ffmpeg{If(Audio Is Nothing, "", " " & Audio.Version)} (GPL); tags read with TagLib# (LGPL)."
        SuperMessages.AboutBox(Me, "Music Minder", Version, $"© {Date.Now.Year} Alex Morgan  ·  a Lantern Works application", Credits, IO.Path.Combine(AppContext.BaseDirectory, "Resources", "Icon.png"))
    End Sub

    'Dropping and browsing for folders --------------------

    Private Sub Any_DragEnter(sender As Object, e As DragEventArgs) Handles FolderBox.DragEnter, AlbumLabel.DragEnter, Tracks.DragEnter, CoverBox.DragEnter, ActionsGroup.DragEnter, OptionsGroup.DragEnter, ResultsList.DragEnter, MyBase.DragEnter
        ' The copy cursor shows only for file drops while no run is going; anything else shows no
        ' drop.
        e.Effect = If(e.Data.GetDataPresent(DataFormats.FileDrop) AndAlso Not Running, DragDropEffects.Copy, DragDropEffects.None)
    End Sub

    Private Sub Any_DragDrop(sender As Object, e As DragEventArgs) Handles FolderBox.DragDrop, AlbumLabel.DragDrop, Tracks.DragDrop, CoverBox.DragDrop, ActionsGroup.DragDrop, OptionsGroup.DragDrop, ResultsList.DragDrop, MyBase.DragDrop
        If Running Then Exit Sub
        ' TryCast gives Nothing when the drop holds no file list, and then nothing changes.
        Dim Dropped = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        If Dropped IsNot Nothing AndAlso Dropped.Length > 0 Then SetFolders(Dropped)
    End Sub

    Private Sub BrowseButton_Click(sender As Object, e As EventArgs) Handles BrowseButton.Click
        Using Dialog As New FolderBrowserDialog
            Dialog.Description = "Choose an album, an artist, or the whole library"
            Dialog.ShowNewFolderButton = False
            Dim LastFolder = Registry.Value("LastFolder")
            ' The dialog opens at the last chosen folder only if it still exists.
            If IO.Directory.Exists(LastFolder) Then Dialog.SelectedPath = LastFolder
            If Dialog.ShowDialog(Me) = DialogResult.OK Then SetFolders({Dialog.SelectedPath})
        End Using
    End Sub

    Private Sub SetFolders(Dropped As IEnumerable(Of String))
        Dim Found As New List(Of String)
        For Each Item In Dropped
            ' Spaces and quotes are trimmed because command-line arguments may come wrapped in
            ' quotes.
            Dim Clean = Item.Trim.Trim(""""c)
            If IO.Directory.Exists(Clean) Then
                Found.Add(IO.Path.GetFullPath(Clean))
            ElseIf IO.File.Exists(Clean) Then
                ' A file stands for its folder, so dropping a single track selects the album
                ' folder that holds it.
                Found.Add(IO.Path.GetDirectoryName(IO.Path.GetFullPath(Clean)))
            End If
        Next
        ' Two tracks from one album give the same folder, which is kept once; the comparison
        ' ignores case.
        Found = Found.Distinct(System.StringComparer.OrdinalIgnoreCase).ToList()
        ' With nothing valid, the folders already chosen stay as they were.
        If Found.Count = 0 Then
            MessageBox.Show(Me, "Nothing that was dropped is a folder that exists.", "Music Minder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Roots.Clear()
        Roots.AddRange(Found)
        ' The first root becomes the starting point for the next Browse.
        Registry.Value("LastFolder") = Roots(0)
        ShowFolders()
        UpdateStartButton()
        ShowDropPreview()
    End Sub

    Private Async Sub ShowDropPreview()
        ' A copy is taken so the check after the await can tell whether the selection changed
        ' meanwhile.
        Dim Folders = Roots.ToList()
        ' One folder previews its contents; several folders preview the list of folders
        ' themselves.
        Tracks.Preview(If(Folders.Count = 1, DropPreview.Contents(Folders(0), 200), Folders))
        ShowCover(DropPreview.FolderIcon(256))
        ' Looking for a cover reads files, so it runs off the UI thread.
        Dim Cover As Image = Await Task.Run(Function() DropPreview.FirstCover(Folders))
        ' The cover is shown only if the same folders are still chosen and no run has begun;
        ' otherwise nothing else owns it, so it is disposed here.
        If Cover IsNot Nothing AndAlso Not Running AndAlso Roots.SequenceEqual(Folders) Then
            ShowCover(Cover)
        ElseIf Cover IsNot Nothing Then
            Cover.Dispose()
        End If
    End Sub

    Private Sub ShowFolders()
        ' An empty list shows the drop hint in gray text.
        If Roots.Count = 0 Then
            FolderBox.Text = FolderHint
            FolderBox.ForeColor = SystemColors.GrayText
        Else
            FolderBox.Text = String.Join("   ;   ", Roots)
            FolderBox.ForeColor = SystemColors.WindowText
            ' While a run is going, the album labels belong to Apply and are not touched.
            If Not Running Then
                AlbumLabel.Text = "Ready."
                AlbumInfo.Text = "Check the options below, then press Start."
            End If
        End If
    End Sub

    Private Sub UpdateStartButton()
        ' Start needs a folder, a located rsgain and no run or ffmpeg download in progress.
        ' StartButton_Click repeats the same guard.
        StartButton.Enabled = (Roots.Count > 0 AndAlso Tool IsNot Nothing AndAlso Not Running AndAlso Not Fetching)
    End Sub

    'The options, shown and read ----------------------------

    Private Sub ShowOptions()
        ' Any action other than the two named falls back to Normalize.
        Select Case Options.Action
            Case TagAction.RemoveTags : RemoveTagsRadio.Checked = True
            Case TagAction.LeaveTags : LeaveTagsRadio.Checked = True
            Case Else : NormalizeRadio.Checked = True
        End Select
        StripSilenceBox.Checked = Options.StripSilence
        ' The slider holds tenths of a second, clamped to its range: a TailPad of 1.5 becomes 15.
        TailPadSlider.Value = Math.Max(TailPadSlider.Minimum, Math.Min(TailPadSlider.Maximum, CInt(Options.TailPad * 10)))
        ShowTailPad()
        FoldMonoBox.Checked = Options.FoldMono
        GradeQualityBox.Checked = Options.GradeQuality
        FormatCreditsBox.Checked = Options.FormatCredits
        PreviewBox.Checked = Options.PreviewOnly
        SkipTaggedBox.Checked = Options.SkipTagged
        MergeDiscsBox.Checked = Options.MergeDiscs
        TruePeakBox.Checked = Options.TruePeak
        ClipProtectionBox.Checked = Options.ClipProtection
        PreserveDatesBox.Checked = Options.PreserveDates
        ' Minimum and Maximum are set before Value because the control throws when given a Value
        ' outside its range.
        TargetLoudness.Minimum = ScanOptions.MinLoudness
        TargetLoudness.Maximum = ScanOptions.MaxLoudness
        TargetLoudness.Value = Options.TargetLoudness
        Select Case Options.Compilations
            Case CompilationHandling.NoneAreCompilations : NoCompilationsRadio.Checked = True
            Case CompilationHandling.AllAreCompilations : AllCompilationsRadio.Checked = True
            Case Else : DetectRadio.Checked = True
        End Select
        ' ReflectAction is called directly because checking a radio that is already checked raises
        ' no event.
        ReflectAction()
    End Sub

    Private Sub ReadOptions()
        ' If neither of the other two radios is checked, the action is Normalize.
        Options.Action = If(RemoveTagsRadio.Checked, TagAction.RemoveTags, If(LeaveTagsRadio.Checked, TagAction.LeaveTags, TagAction.Normalize))
        Options.StripSilence = StripSilenceBox.Checked
        ' Tenths back to seconds: a slider value of 15 becomes 1.5.
        Options.TailPad = TailPadSlider.Value / 10
        Options.FoldMono = FoldMonoBox.Checked
        Options.GradeQuality = GradeQualityBox.Checked
        Options.FormatCredits = FormatCreditsBox.Checked
        Options.PreviewOnly = PreviewBox.Checked
        Options.SkipTagged = SkipTaggedBox.Checked
        Options.MergeDiscs = MergeDiscsBox.Checked
        Options.TruePeak = TruePeakBox.Checked
        Options.ClipProtection = ClipProtectionBox.Checked
        Options.PreserveDates = PreserveDatesBox.Checked
        Options.TargetLoudness = CInt(TargetLoudness.Value)
        Options.Compilations = If(NoCompilationsRadio.Checked, CompilationHandling.NoneAreCompilations, If(AllCompilationsRadio.Checked, CompilationHandling.AllAreCompilations, CompilationHandling.Detect))
        ' ReadOptions is only called from StartButton_Click, so changed options are saved only
        ' when a run is started.
        Options.Save(Registry)
    End Sub

    Private Sub ReflectAction()
        Dim Normalizing As Boolean = NormalizeRadio.Checked
        ' These controls only matter when normalizing, so the other actions grey them out.
        For Each Control As Control In New Control() {SkipTaggedBox, ClipProtectionBox, TruePeakBox, TargetLabel, TargetLoudness, TargetUnits, CompilationsLabel, DetectRadio, NoCompilationsRadio, AllCompilationsRadio}
            Control.Enabled = Normalizing
        Next
    End Sub

    Private Sub Action_CheckedChanged(sender As Object, e As EventArgs) Handles NormalizeRadio.CheckedChanged, RemoveTagsRadio.CheckedChanged, LeaveTagsRadio.CheckedChanged
        ReflectAction()
    End Sub

    Private Sub ShowTailPad()
        TailPadSlider.Enabled = StripSilenceBox.Checked
        TailPadLabel.Enabled = StripSilenceBox.Checked
        Dim Seconds = TailPadSlider.Value / 10
        ' A slider value of 0 reads "Cut the end clean"; 25 reads "Leave up to 2.5s at the end".
        TailPadLabel.Text = If(Seconds = 0, "Cut the end clean", $"Leave up to {Seconds:0.0}s at the end")
    End Sub

    Private Sub StripSilenceBox_CheckedChanged(sender As Object, e As EventArgs) Handles StripSilenceBox.CheckedChanged
        ShowTailPad()
    End Sub

    Private Sub TailPadSlider_ValueChanged(sender As Object, e As EventArgs) Handles TailPadSlider.ValueChanged
        ShowTailPad()
    End Sub

    'Running ----------------------------------------------

    Private Async Sub StartButton_Click(sender As Object, e As EventArgs) Handles StartButton.Click
        ' The same guard as UpdateStartButton, checked again here before anything starts.
        If Running OrElse Fetching OrElse Roots.Count = 0 OrElse Tool Is Nothing Then Exit Sub
        ReadOptions()
        ' ffmpeg is needed only when the audio itself will change and the run is not a preview.
        If Options.ChangesAudio AndAlso Not Options.PreviewOnly Then
            ' The prompt and the download give up the UI thread, so the state is checked again
            ' before going on.
            If Not (Await EnsureFfmpeg()) OrElse Running OrElse Roots.Count = 0 Then Exit Sub
        End If
        ActionsGroup.Enabled = False
        OptionsGroup.Enabled = False
        BrowseButton.Enabled = False
        StartButton.Enabled = False
        CancelButton_.Visible = True
        CancelButton_.Enabled = True
        OpenLogButton.Visible = False
        LastLogPath = Nothing
        Scanned = 0
        Skipped = 0
        Problems = 0
        TracksBefore = 0
        ResultsList.BeginUpdate()
        ResultsList.Items.Clear()
        ResultsList.EndUpdate()
        Tracks.Items.Clear()
        ShowCover(Nothing)
        AlbumLabel.Text = "Looking for albums…"
        AlbumInfo.Text = ""
        AlbumProgress.Value = 0
        ' The album bar counts in thousandths of the album's bytes.
        AlbumProgress.Maximum = 1000
        TrackLabel.Text = ""
        ' The overall bar is a marquee until the Found update gives a track total.
        TotalProgress.Style = ProgressBarStyle.Marquee
        TotalProgress.Value = 0
        StatusLabel.ForeColor = SystemColors.GrayText
        StatusLabel.Text = ""
        Text = "Music Minder — working"
        RunStarted = Date.Now
        ' Setting Canceller makes Running true from here on, which blocks drops, Start and the
        ' idle status.
        Canceller = New Threading.CancellationTokenSource
        Dim Token = Canceller.Token
        Dim Job As New NormalizeJob(Tool, Options, Audio)
        ' The worker gets its own copy, so later changes to Roots can't reach it.
        Dim Folders = Roots.ToList()
        Dim Reporter As New Progress(Of JobUpdate)(AddressOf OnUpdate)
        ' The run's end is handled by the Finished update through FinishRun, not by code after
        ' this await.
        Await Task.Run(Sub() Job.Run(Folders, Reporter, Token))
    End Sub

    'Progress from the worker task ------------------------

    Private Sub OnUpdate(U As JobUpdate)
        ' A failure while showing one update is put on the status bar and in the log, and later
        ' updates still arrive.
        Try
            Apply(U)
        Catch E As Exception
            StatusLabel.ForeColor = Color.Firebrick
            StatusLabel.Text = $"Display problem ({U.Kind}): {E.Message}"
            NormalizeJob.Note("DISPLAY ERROR on " & U.Kind.ToString & ": " & E.ToString)
        End Try
    End Sub

    Private Sub Apply(U As JobUpdate)
        Select Case U.Kind
            Case JobUpdate.Kinds.Searching
                AlbumLabel.Text = $"Looking for albums…  {U.AlbumsFound:N0} found in {U.FoldersSeen:N0} folders"
                AlbumInfo.Text = U.CurrentFolder
            Case JobUpdate.Kinds.Found
                TotalProgress.Style = ProgressBarStyle.Continuous
                ' The maximum is at least 1 so that a run with no tracks still gives a valid bar.
                TotalProgress.Maximum = Math.Max(1, U.TotalTracks)
                TotalProgress.Value = 0
                StatusLabel.Text = Count(U.Total, "album") & "   ·   " & Count(U.TotalTracks, "track")
                AlbumInfo.Text = ""
                If U.Total = 0 Then AlbumLabel.Text = "No audio files found."
            Case JobUpdate.Kinds.AlbumStarted
                AlbumLabel.Text = U.Album.DisplayName
                AlbumInfo.Text = Count(U.Album.TrackCount, "track") & If(U.Album.IsCompilation, "   ·   compilation, track gain only — " & U.Album.CompilationReason, "")
                Tracks.Load(U.Album.Tracks)             'The whole run carries the folder icon; each album can carry its own art.
                Tracks.Begin()
                ' An album without art keeps the picture already shown, unless the box is empty.
                If U.Cover IsNot Nothing OrElse CoverBox.Image Is Nothing Then ShowCover(U.Cover)
                AlbumProgress.Maximum = 1000
                AlbumProgress.Value = 0
                TrackLabel.Text = If(U.Album.TrackCount > 0, "Track 1 of " & U.Album.TrackCount & "   ·   " & U.Album.Tracks(0), "")
            Case JobUpdate.Kinds.AlbumProgress
                ' Total is at least 1 so an empty album can't divide by zero. With 200 MB in all
                ' and 50 MB done, Fraction is 0.25 and the bar shows 250 of 1000.
                Dim Total = Math.Max(1L, U.Album.TotalBytes)
                Dim Fraction = Math.Min(1.0, U.BytesDone / Total)
                AlbumProgress.Value = CInt(Fraction * AlbumProgress.Maximum)
                If U.BytesDone >= Total Then                            'All the energy is measured; what remains is writing the tags.
                    Tracks.MarkAllDone()
                    TrackLabel.Text = $"{U.Album.TrackCount} of {U.Album.TrackCount} measured   ·   writing tags"
                Else
                    ' TrackAt gives a zero-based index, shown to the user as Track + 1.
                    Dim Track = U.Album.TrackAt(U.BytesDone)
                    Tracks.SetCurrent(Track)
                    TrackLabel.Text = $"Track {Track + 1} of {U.Album.TrackCount}   ·   {U.Album.Tracks(Track)}   ·   {Fraction:P0} of the album"
                    ' With 40 tracks in finished albums and index 3 in this one, the overall bar
                    ' shows 43.
                    TotalProgress.Value = Math.Min(TotalProgress.Maximum, TracksBefore + Track)
                End If
            Case JobUpdate.Kinds.AlbumFinished
                Tracks.MarkAllDone()
                AlbumProgress.Maximum = 1000
                AlbumProgress.Value = AlbumProgress.Maximum
                AddResult(U.Result)
                ' TracksBefore grows only after an album is finished, so it counts whole albums'
                ' tracks.
                TracksBefore += U.Result.Album.TrackCount
                TotalProgress.Value = Math.Min(TracksBefore, TotalProgress.Maximum)
                ShowRunningStatus(U.Index, U.Total)
            Case JobUpdate.Kinds.RollingUp
                AlbumLabel.Text = "Setting folder icons…"
                AlbumInfo.Text = U.CurrentFolder
                TrackLabel.Text = $"Folder {U.Index} of {U.Total}"
            Case JobUpdate.Kinds.Finished
                FinishRun(U.Summary)
        End Select
    End Sub

    Private Sub ShowRunningStatus(Index As Integer, Total As Integer)
        Dim Parts As New List(Of String) From {$"Album {Index:N0} of {Total:N0}"}
        If Skipped > 0 Then Parts.Add($"{Skipped:N0} already tagged")
        If Problems > 0 Then Parts.Add($"{Problems:N0} with problems")
        ' The estimate waits for three finished albums and stops at the last. Example: 60 s after
        ' album 3 of 10 gives 20 s each, times 7 left, 140 s, shown as "2m 20s".
        If Index >= 3 AndAlso Index < Total Then
            Dim Elapsed = Date.Now - RunStarted
            Dim Left = TimeSpan.FromSeconds(Elapsed.TotalSeconds / Index * (Total - Index))
            Parts.Add("about " & Describe(Left) & " left")
        End If
        StatusLabel.Text = String.Join("   ·   ", Parts)
    End Sub

    Private Sub AddResult(R As AlbumResult)
        Dim Item As New ListViewItem(R.Album.DisplayName)
        Dim Notes As New List(Of String)
        ' Notes are gathered from each case below and joined with "; " into the last column.
        If R.Fixes.Count > 0 AndAlso R.FixSummary.Length > 0 Then Notes.Add(R.FixSummary)
        If R.Quality <> "" Then Notes.Add(R.Quality)
        If R.CreditsFixed > 0 Then Notes.Add(Count(R.CreditsFixed, "credit") & " reformatted")
        Select Case R.Outcome
            ' Each case adds three sub-items (gain, tracks, time) before the note so the columns
            ' line up.
            Case AlbumOutcome.Scanned, AlbumOutcome.ScannedWithWarnings
                Scanned += 1
                If R.Album.IsCompilation Then
                    ' A compilation shows its range of track gains, for example "-3.2 … +1.5", or
                    ' nothing when there are none.
                    Item.SubItems.Add(If(R.TrackGains.Count > 0, R.TrackGains.Min.ToString("+0.0;-0.0") & " … " & R.TrackGains.Max.ToString("+0.0;-0.0"), ""))
                    Notes.Add("compilation, track gain only — " & R.Album.CompilationReason)
                Else
                    Item.SubItems.Add(If(R.Gain Is Nothing, "", R.Gain.Value.ToString("+0.00;-0.00") & " dB"))
                    If R.ClipAdjusted Then Notes.Add("gain reduced to avoid clipping")
                End If
                Item.SubItems.Add(R.TracksScanned.ToString("N0"))
                Item.SubItems.Add(If(R.Elapsed = TimeSpan.Zero, "", Describe(R.Elapsed)))
                If R.Outcome = AlbumOutcome.ScannedWithWarnings Then
                    Problems += 1
                    Notes.Add(String.Join("; ", R.Warnings))
                    Item.ForeColor = Color.DarkOrange
                End If
            Case AlbumOutcome.TagsRemoved
                Scanned += 1
                Item.SubItems.Add("removed")
                Item.SubItems.Add(R.Album.TrackCount.ToString("N0"))
                Item.SubItems.Add(If(R.Elapsed = TimeSpan.Zero, "", Describe(R.Elapsed)))
                Notes.Add("ReplayGain tags removed")
            Case AlbumOutcome.Fixed
                Scanned += 1
                Item.SubItems.Add("")
                Item.SubItems.Add(R.Album.TrackCount.ToString("N0"))
                Item.SubItems.Add("")
            Case AlbumOutcome.AlreadyTagged
                Skipped += 1
                Item.SubItems.Add("")
                ' The count of tracks skipped is shown, or the whole album's track count when that
                ' is zero.
                Item.SubItems.Add((If(R.TracksSkipped > 0, R.TracksSkipped, R.Album.TrackCount)).ToString("N0"))
                Item.SubItems.Add("")
                Notes.Add(If(R.Fixes.Count > 0, "nothing to change", "already tagged"))
                Item.ForeColor = SystemColors.GrayText
            Case AlbumOutcome.Failed
                Problems += 1
                Item.SubItems.Add("—")
                Item.SubItems.Add(R.TracksScanned.ToString("N0"))
                Item.SubItems.Add("")
                Notes.Add(If(R.Warnings.Count > 0, String.Join("; ", R.Warnings), $"rsgain exited with code {R.ExitCode}"))
                Item.ForeColor = Color.Firebrick
        End Select
        Dim Note = String.Join("; ", Notes)
        Item.SubItems.Add(Note)
        ' The tooltip's first line is the album folder; ResultsList_DoubleClick reads it back from
        ' there.
        Item.ToolTipText = R.Album.Folder & If(Note.Length > 0, vbCrLf & Note, "")
        ResultsList.Items.Add(Item)
        Item.EnsureVisible()
    End Sub

    Private Sub FinishRun(S As JobSummary)
        ' Clearing Canceller ends Running, which UpdateStartButton and the drag handlers depend
        ' on.
        Canceller?.Dispose()
        Canceller = Nothing
        LastLogPath = S.LogPath
        TotalProgress.Style = ProgressBarStyle.Continuous
        ' A stopped run leaves the bar where it was.
        If Not S.Cancelled Then TotalProgress.Value = TotalProgress.Maximum
        AlbumLabel.Text = If(S.Cancelled, "Stopped.", If(S.PreviewOnly, "Preview finished.", "Finished."))
        Dim Tallies As New List(Of String)
        If S.PreviewOnly Then
            Tallies.Add(Count(S.AlbumsFound, "album") & " would be processed")
        Else
            ' Actions other than Normalize report albums as "done" and "unchanged" rather than
            ' "scanned" and "already tagged".
            Tallies.Add(Count(S.Scanned, "album") & If(Options.Action = TagAction.Normalize, " scanned", " done"))
            If S.AlreadyTagged > 0 Then Tallies.Add($"{S.AlreadyTagged:N0} " & If(Options.Action = TagAction.Normalize, "already tagged", "unchanged"))
            If S.TracksScanned > 0 Then Tallies.Add(Count(S.TracksScanned, "track"))
        End If
        If S.Problems > 0 Then Tallies.Add($"{S.Problems:N0} with problems")
        If S.Unreadable.Count > 0 Then Tallies.Add($"{S.Unreadable.Count:N0} folders unreadable")
        Tallies.Add(Describe(S.Elapsed))
        AlbumInfo.Text = String.Join("   ·   ", Tallies)
        TrackLabel.Text = ""
        ' When something went wrong, the status bar points to the list and the log instead of
        ' repeating the tallies.
        StatusLabel.Text = If(S.Problems > 0 OrElse S.Unreadable.Count > 0, "Problem albums are marked in the list; the log has the details.", String.Join("   ·   ", Tallies))
        ActionsGroup.Enabled = True
        OptionsGroup.Enabled = True
        BrowseButton.Enabled = True
        CancelButton_.Visible = False
        ' The log button shows only if the job named a log that exists.
        OpenLogButton.Visible = (LastLogPath IsNot Nothing AndAlso IO.File.Exists(LastLogPath))
        UpdateStartButton()
        Text = "Music Minder"
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As EventArgs) Handles CancelButton_.Click
        If Not Running Then Exit Sub
        ' Cancel only signals the token; the run ends when the job sends its Finished update.
        CancelButton_.Enabled = False
        AlbumInfo.Text = "Stopping…"
        Canceller.Cancel()
    End Sub

    Private Sub OpenLogButton_Click(sender As Object, e As EventArgs) Handles OpenLogButton.Click
        If LastLogPath Is Nothing OrElse Not IO.File.Exists(LastLogPath) Then Exit Sub
        Using Viewer As New LogViewer(LastLogPath, Me)
            Viewer.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ResultsList_DoubleClick(sender As Object, e As EventArgs) Handles ResultsList.DoubleClick
        If ResultsList.SelectedItems.Count = 0 Then Exit Sub
        ' The folder is the text before the first line break of the tooltip set in AddResult.
        Dim Folder = If(ResultsList.SelectedItems(0).ToolTipText, "").Split(vbCrLf)(0)
        If IO.Directory.Exists(Folder) Then
            ' A failure to open the folder in the shell is ignored.
            Try : Process.Start(New ProcessStartInfo(Folder) With {.UseShellExecute = True}) : Catch : End Try
        End If
    End Sub

    Private Sub ShowCover(Picture As Image)
        ' The old picture is disposed only after the box holds the new one.
        Dim Old = CoverBox.Image
        CoverBox.Image = Picture
        Old?.Dispose()
    End Sub

    '--------------------------------------------------------------------------------

    Private Sub Frame_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If Running Then
            ' The default button is No, so pressing Enter keeps the run going.
            If MessageBox.Show(Me, "A run is under way. Stop it and close?" & vbCrLf & vbCrLf & "The album being worked on will be picked up next time.", "Music Minder", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                e.Cancel = True
                Exit Sub
            End If
            ' The run is told to stop; the form then closes without waiting for the worker's
            ' Finished update.
            Canceller.Cancel()
        End If
        SaveWindow()
    End Sub

    Private Sub RestoreWindow()
        Dim Width = Registry.IntValue("WindowWidth", 0)
        Dim Height = Registry.IntValue("WindowHeight", 0)
        ' A missing or too small stored size, including the default of 0, leaves the designer size
        ' as it is.
        If Width >= MinimumSize.Width AndAlso Height >= MinimumSize.Height Then
            StartPosition = FormStartPosition.WindowsDefaultLocation
            Size = New Size(Width, Height)
        End If
        If Registry.BoolValue("WindowMaximized") Then WindowState = FormWindowState.Maximized
    End Sub

    Private Sub SaveWindow()
        Registry.SetValue("WindowMaximized", WindowState = FormWindowState.Maximized)
        ' When the window is maximized or minimized, RestoreBounds gives its normal size, so that
        ' is what is saved.
        Dim Bounds = If(WindowState = FormWindowState.Normal, Me.Bounds, RestoreBounds)
        Registry.SetValue("WindowWidth", Bounds.Width)
        Registry.SetValue("WindowHeight", Bounds.Height)
    End Sub

    '------------------------------------------------------------------

    Private Shared Function Count(N As Integer, Noun As String) As String
        ' Count(1, "album") gives "1 album"; Count(1200, "track") gives "1,200 tracks" with the
        ' current culture's digit grouping.
        Return $"{N:N0} {Noun}{If(N = 1, "", "s")}"
    End Function

    Private Shared Function Describe(Span As TimeSpan) As String
        ' 2.5 hours gives "2h 30m", 95 s gives "1m 35s", 42 s gives "42s", and 3.4 s gives "3.4s".
        If Span.TotalHours >= 1 Then Return $"{CInt(Math.Floor(Span.TotalHours))}h {Span.Minutes}m"
        If Span.TotalMinutes >= 1 Then Return $"{Span.Minutes}m {Span.Seconds}s"
        If Span.TotalSeconds >= 10 Then Return $"{CInt(Span.TotalSeconds)}s"
        Return $"{Span.TotalSeconds:0.0}s"
    End Function

End Class
