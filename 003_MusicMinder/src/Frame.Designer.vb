<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Frame
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        FolderBox = New TextBox()
        BrowseButton = New Button()
        AlbumLabel = New Label()
        AlbumInfo = New Label()
        Tracks = New TrackList()
        CoverBox = New PictureBox()
        AlbumProgress = New ProgressBar()
        TrackLabel = New Label()
        ActionsGroup = New GroupBox()
        NormalizeRadio = New RadioButton()
        RemoveTagsRadio = New RadioButton()
        LeaveTagsRadio = New RadioButton()
        StripSilenceBox = New CheckBox()
        TailPadSlider = New TrackBar()
        TailPadLabel = New Label()
        FoldMonoBox = New CheckBox()
        GradeQualityBox = New CheckBox()
        FormatCreditsBox = New CheckBox()
        PreviewBox = New CheckBox()
        OptionsGroup = New GroupBox()
        SkipTaggedBox = New CheckBox()
        MergeDiscsBox = New CheckBox()
        PreserveDatesBox = New CheckBox()
        ClipProtectionBox = New CheckBox()
        TruePeakBox = New CheckBox()
        TargetLabel = New Label()
        TargetLoudness = New NumericUpDown()
        TargetUnits = New Label()
        CompilationsLabel = New Label()
        DetectRadio = New RadioButton()
        NoCompilationsRadio = New RadioButton()
        AllCompilationsRadio = New RadioButton()
        ResultsList = New ListView()
        AlbumColumn = New ColumnHeader()
        GainColumn = New ColumnHeader()
        TracksColumn = New ColumnHeader()
        TimeColumn = New ColumnHeader()
        NoteColumn = New ColumnHeader()
        StartButton = New Button()
        CancelButton_ = New Button()
        OpenLogButton = New Button()
        TotalProgress = New ProgressBar()
        StatusLabel = New Label()
        LocateButton = New Button()
        AboutButton = New Button()
        CType(CoverBox, ComponentModel.ISupportInitialize).BeginInit()
        CType(TailPadSlider, ComponentModel.ISupportInitialize).BeginInit()
        ActionsGroup.SuspendLayout()
        OptionsGroup.SuspendLayout()
        CType(TargetLoudness, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' FolderBox
        ' 
        FolderBox.AllowDrop = True
        FolderBox.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        FolderBox.BackColor = SystemColors.Window
        FolderBox.ForeColor = SystemColors.GrayText
        FolderBox.Location = New Point(16, 14)
        FolderBox.Name = "FolderBox"
        FolderBox.ReadOnly = True
        FolderBox.Size = New Size(760, 23)
        FolderBox.TabIndex = 0
        FolderBox.TabStop = False
        ' 
        ' BrowseButton
        ' 
        BrowseButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        BrowseButton.Location = New Point(784, 12)
        BrowseButton.Name = "BrowseButton"
        BrowseButton.Size = New Size(100, 27)
        BrowseButton.TabIndex = 1
        BrowseButton.Text = "Browse…"
        BrowseButton.UseVisualStyleBackColor = True
        ' 
        ' AlbumLabel
        ' 
        AlbumLabel.AllowDrop = True
        AlbumLabel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        AlbumLabel.AutoEllipsis = True
        AlbumLabel.Font = New Font("Segoe UI", 13F, FontStyle.Bold)
        AlbumLabel.Location = New Point(16, 50)
        AlbumLabel.Name = "AlbumLabel"
        AlbumLabel.Size = New Size(868, 30)
        AlbumLabel.TabIndex = 2
        ' 
        ' AlbumInfo
        ' 
        AlbumInfo.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        AlbumInfo.AutoEllipsis = True
        AlbumInfo.ForeColor = SystemColors.GrayText
        AlbumInfo.Location = New Point(16, 82)
        AlbumInfo.Name = "AlbumInfo"
        AlbumInfo.Size = New Size(868, 18)
        AlbumInfo.TabIndex = 3
        ' 
        ' Tracks
        ' 
        Tracks.AllowDrop = True
        Tracks.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Tracks.IntegralHeight = False
        Tracks.Location = New Point(16, 108)
        Tracks.Name = "Tracks"
        Tracks.Size = New Size(616, 240)
        Tracks.TabIndex = 4
        Tracks.TabStop = False
        ' 
        ' CoverBox
        ' 
        CoverBox.AllowDrop = True
        CoverBox.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        CoverBox.BackColor = Color.FromArgb(CByte(236), CByte(239), CByte(242))
        CoverBox.BorderStyle = BorderStyle.FixedSingle
        CoverBox.Location = New Point(644, 108)
        CoverBox.Name = "CoverBox"
        CoverBox.Size = New Size(240, 240)
        CoverBox.SizeMode = PictureBoxSizeMode.Zoom
        CoverBox.TabIndex = 5
        CoverBox.TabStop = False
        ' 
        ' AlbumProgress
        ' 
        AlbumProgress.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        AlbumProgress.Location = New Point(16, 358)
        AlbumProgress.Name = "AlbumProgress"
        AlbumProgress.Size = New Size(868, 12)
        AlbumProgress.TabIndex = 6
        ' 
        ' TrackLabel
        ' 
        TrackLabel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        TrackLabel.AutoEllipsis = True
        TrackLabel.ForeColor = SystemColors.GrayText
        TrackLabel.Location = New Point(16, 374)
        TrackLabel.Name = "TrackLabel"
        TrackLabel.Size = New Size(868, 18)
        TrackLabel.TabIndex = 7
        ' 
        ' ActionsGroup
        ' 
        ActionsGroup.AllowDrop = True
        ActionsGroup.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        ActionsGroup.Controls.Add(NormalizeRadio)
        ActionsGroup.Controls.Add(RemoveTagsRadio)
        ActionsGroup.Controls.Add(LeaveTagsRadio)
        ActionsGroup.Controls.Add(StripSilenceBox)
        ActionsGroup.Controls.Add(TailPadSlider)
        ActionsGroup.Controls.Add(TailPadLabel)
        ActionsGroup.Controls.Add(FoldMonoBox)
        ActionsGroup.Controls.Add(GradeQualityBox)
        ActionsGroup.Controls.Add(FormatCreditsBox)
        ActionsGroup.Location = New Point(16, 402)
        ActionsGroup.Name = "ActionsGroup"
        ActionsGroup.Size = New Size(300, 220)
        ActionsGroup.TabIndex = 8
        ActionsGroup.TabStop = False
        ActionsGroup.Text = "Do"
        ' 
        ' NormalizeRadio
        ' 
        NormalizeRadio.AutoSize = True
        NormalizeRadio.Checked = True
        NormalizeRadio.Location = New Point(16, 22)
        NormalizeRadio.Name = "NormalizeRadio"
        NormalizeRadio.Size = New Size(200, 19)
        NormalizeRadio.TabIndex = 0
        NormalizeRadio.TabStop = True
        NormalizeRadio.Text = "Normalize loudness (ReplayGain)"
        NormalizeRadio.UseVisualStyleBackColor = True
        ' 
        ' RemoveTagsRadio
        ' 
        RemoveTagsRadio.AutoSize = True
        RemoveTagsRadio.Location = New Point(16, 44)
        RemoveTagsRadio.Name = "RemoveTagsRadio"
        RemoveTagsRadio.Size = New Size(180, 19)
        RemoveTagsRadio.TabIndex = 1
        RemoveTagsRadio.Text = "Remove all ReplayGain tags"
        RemoveTagsRadio.UseVisualStyleBackColor = True
        ' 
        ' LeaveTagsRadio
        ' 
        LeaveTagsRadio.AutoSize = True
        LeaveTagsRadio.Location = New Point(16, 66)
        LeaveTagsRadio.Name = "LeaveTagsRadio"
        LeaveTagsRadio.Size = New Size(140, 19)
        LeaveTagsRadio.TabIndex = 2
        LeaveTagsRadio.Text = "Do not normalize"
        LeaveTagsRadio.UseVisualStyleBackColor = True
        ' 
        ' StripSilenceBox
        ' 
        StripSilenceBox.AutoSize = True
        StripSilenceBox.Location = New Point(16, 96)
        StripSilenceBox.Name = "StripSilenceBox"
        StripSilenceBox.Size = New Size(220, 19)
        StripSilenceBox.TabIndex = 3
        StripSilenceBox.Text = "Strip silence from the ends of tracks"
        StripSilenceBox.UseVisualStyleBackColor = True
        ' 
        ' TailPadSlider
        ' 
        TailPadSlider.AutoSize = False
        TailPadSlider.Enabled = False
        TailPadSlider.Location = New Point(30, 116)
        TailPadSlider.Maximum = 30
        TailPadSlider.Name = "TailPadSlider"
        TailPadSlider.Size = New Size(100, 24)
        TailPadSlider.TabIndex = 4
        TailPadSlider.TickStyle = TickStyle.None
        TailPadSlider.Value = 5
        ' 
        ' TailPadLabel
        ' 
        TailPadLabel.AutoSize = True
        TailPadLabel.Enabled = False
        TailPadLabel.ForeColor = SystemColors.GrayText
        TailPadLabel.Location = New Point(132, 120)
        TailPadLabel.Name = "TailPadLabel"
        TailPadLabel.Size = New Size(150, 15)
        TailPadLabel.TabIndex = 5
        TailPadLabel.Text = "Leave up to 0.5s at the end"
        ' 
        ' FoldMonoBox
        ' 
        FoldMonoBox.AutoSize = True
        FoldMonoBox.Location = New Point(16, 144)
        FoldMonoBox.Name = "FoldMonoBox"
        FoldMonoBox.Size = New Size(260, 19)
        FoldMonoBox.TabIndex = 6
        FoldMonoBox.Text = "Fold stereo that is really mono to one channel"
        FoldMonoBox.UseVisualStyleBackColor = True
        ' 
        ' GradeQualityBox
        ' 
        GradeQualityBox.AutoSize = True
        GradeQualityBox.Location = New Point(16, 170)
        GradeQualityBox.Name = "GradeQualityBox"
        GradeQualityBox.Size = New Size(270, 19)
        GradeQualityBox.TabIndex = 7
        GradeQualityBox.Text = "Grade quality and set folder icons"
        GradeQualityBox.UseVisualStyleBackColor = True
        ' 
        ' FormatCreditsBox
        ' 
        FormatCreditsBox.AutoSize = True
        FormatCreditsBox.Location = New Point(16, 194)
        FormatCreditsBox.Name = "FormatCreditsBox"
        FormatCreditsBox.Size = New Size(270, 19)
        FormatCreditsBox.TabIndex = 8
        FormatCreditsBox.Text = "Format artist credits as Artist; Guest; Guest"
        FormatCreditsBox.UseVisualStyleBackColor = True
        ' 
        ' PreviewBox
        ' 
        PreviewBox.AutoSize = True
        PreviewBox.Location = New Point(16, 146)
        PreviewBox.Name = "PreviewBox"
        PreviewBox.Size = New Size(270, 19)
        PreviewBox.TabIndex = 12
        PreviewBox.Text = "Preview only — list the albums, change nothing"
        PreviewBox.UseVisualStyleBackColor = True
        ' 
        ' OptionsGroup
        ' 
        OptionsGroup.AllowDrop = True
        OptionsGroup.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        OptionsGroup.Controls.Add(SkipTaggedBox)
        OptionsGroup.Controls.Add(MergeDiscsBox)
        OptionsGroup.Controls.Add(PreserveDatesBox)
        OptionsGroup.Controls.Add(ClipProtectionBox)
        OptionsGroup.Controls.Add(TruePeakBox)
        OptionsGroup.Controls.Add(PreviewBox)
        OptionsGroup.Controls.Add(TargetLabel)
        OptionsGroup.Controls.Add(TargetLoudness)
        OptionsGroup.Controls.Add(TargetUnits)
        OptionsGroup.Controls.Add(CompilationsLabel)
        OptionsGroup.Controls.Add(DetectRadio)
        OptionsGroup.Controls.Add(NoCompilationsRadio)
        OptionsGroup.Controls.Add(AllCompilationsRadio)
        OptionsGroup.Location = New Point(328, 402)
        OptionsGroup.Name = "OptionsGroup"
        OptionsGroup.Size = New Size(556, 220)
        OptionsGroup.TabIndex = 9
        OptionsGroup.TabStop = False
        OptionsGroup.Text = "How"
        ' 
        ' SkipTaggedBox
        ' 
        SkipTaggedBox.AutoSize = True
        SkipTaggedBox.Checked = True
        SkipTaggedBox.CheckState = CheckState.Checked
        SkipTaggedBox.Location = New Point(16, 26)
        SkipTaggedBox.Name = "SkipTaggedBox"
        SkipTaggedBox.Size = New Size(270, 19)
        SkipTaggedBox.TabIndex = 0
        SkipTaggedBox.Text = "Skip albums that already have ReplayGain tags"
        SkipTaggedBox.UseVisualStyleBackColor = True
        ' 
        ' MergeDiscsBox
        ' 
        MergeDiscsBox.AutoSize = True
        MergeDiscsBox.Checked = True
        MergeDiscsBox.CheckState = CheckState.Checked
        MergeDiscsBox.Location = New Point(16, 50)
        MergeDiscsBox.Name = "MergeDiscsBox"
        MergeDiscsBox.Size = New Size(270, 19)
        MergeDiscsBox.TabIndex = 1
        MergeDiscsBox.Text = "Treat Disc 1, Disc 2… folders as one album"
        MergeDiscsBox.UseVisualStyleBackColor = True
        ' 
        ' PreserveDatesBox
        ' 
        PreserveDatesBox.AutoSize = True
        PreserveDatesBox.Location = New Point(16, 74)
        PreserveDatesBox.Name = "PreserveDatesBox"
        PreserveDatesBox.Size = New Size(270, 19)
        PreserveDatesBox.TabIndex = 2
        PreserveDatesBox.Text = "Keep each file's modification date"
        PreserveDatesBox.UseVisualStyleBackColor = True
        ' 
        ' ClipProtectionBox
        ' 
        ClipProtectionBox.AutoSize = True
        ClipProtectionBox.Checked = True
        ClipProtectionBox.CheckState = CheckState.Checked
        ClipProtectionBox.Location = New Point(16, 98)
        ClipProtectionBox.Name = "ClipProtectionBox"
        ClipProtectionBox.Size = New Size(270, 19)
        ClipProtectionBox.TabIndex = 3
        ClipProtectionBox.Text = "Reduce gain where it would clip"
        ClipProtectionBox.UseVisualStyleBackColor = True
        ' 
        ' TruePeakBox
        ' 
        TruePeakBox.AutoSize = True
        TruePeakBox.Location = New Point(16, 122)
        TruePeakBox.Name = "TruePeakBox"
        TruePeakBox.Size = New Size(270, 19)
        TruePeakBox.TabIndex = 4
        TruePeakBox.Text = "Measure true peak (slower; better for lossy)"
        TruePeakBox.UseVisualStyleBackColor = True
        ' 
        ' TargetLabel
        ' 
        TargetLabel.AutoSize = True
        TargetLabel.Location = New Point(300, 28)
        TargetLabel.Name = "TargetLabel"
        TargetLabel.Size = New Size(90, 15)
        TargetLabel.TabIndex = 5
        TargetLabel.Text = "Target loudness, LUFS  (−18 is usual)"
        ' 
        ' TargetLoudness
        ' 
        TargetLoudness.Location = New Point(486, 24)
        TargetLoudness.Maximum = New Decimal(New Integer() {5, 0, 0, Integer.MinValue})
        TargetLoudness.Minimum = New Decimal(New Integer() {30, 0, 0, Integer.MinValue})
        TargetLoudness.Name = "TargetLoudness"
        TargetLoudness.Size = New Size(60, 23)
        TargetLoudness.TabIndex = 6
        TargetLoudness.TextAlign = HorizontalAlignment.Right
        TargetLoudness.Value = New Decimal(New Integer() {18, 0, 0, Integer.MinValue})
        ' 
        ' TargetUnits
        ' 
        TargetUnits.AutoSize = True
        TargetUnits.ForeColor = SystemColors.GrayText
        TargetUnits.Location = New Point(500, 28)
        TargetUnits.Name = "TargetUnits"
        TargetUnits.Size = New Size(80, 15)
        TargetUnits.TabIndex = 7
        TargetUnits.Text = "LUFS"
        TargetUnits.Visible = False
        ' 
        ' CompilationsLabel
        ' 
        CompilationsLabel.AutoSize = True
        CompilationsLabel.Location = New Point(300, 68)
        CompilationsLabel.Name = "CompilationsLabel"
        CompilationsLabel.Size = New Size(190, 15)
        CompilationsLabel.TabIndex = 8
        CompilationsLabel.Text = "Compilations (track gain only):"
        ' 
        ' DetectRadio
        ' 
        DetectRadio.AutoSize = True
        DetectRadio.Checked = True
        DetectRadio.Location = New Point(316, 86)
        DetectRadio.Name = "DetectRadio"
        DetectRadio.Size = New Size(140, 19)
        DetectRadio.TabIndex = 9
        DetectRadio.TabStop = True
        DetectRadio.Text = "Detect automatically"
        DetectRadio.UseVisualStyleBackColor = True
        ' 
        ' NoCompilationsRadio
        ' 
        NoCompilationsRadio.AutoSize = True
        NoCompilationsRadio.Location = New Point(316, 110)
        NoCompilationsRadio.Name = "NoCompilationsRadio"
        NoCompilationsRadio.Size = New Size(120, 19)
        NoCompilationsRadio.TabIndex = 10
        NoCompilationsRadio.Text = "There are none"
        NoCompilationsRadio.UseVisualStyleBackColor = True
        ' 
        ' AllCompilationsRadio
        ' 
        AllCompilationsRadio.AutoSize = True
        AllCompilationsRadio.Location = New Point(316, 134)
        AllCompilationsRadio.Name = "AllCompilationsRadio"
        AllCompilationsRadio.Size = New Size(140, 19)
        AllCompilationsRadio.TabIndex = 11
        AllCompilationsRadio.Text = "Everything is one"
        AllCompilationsRadio.UseVisualStyleBackColor = True
        ' 
        ' ResultsList
        ' 
        ResultsList.AllowDrop = True
        ResultsList.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ResultsList.Columns.AddRange(New ColumnHeader() {AlbumColumn, GainColumn, TracksColumn, TimeColumn, NoteColumn})
        ResultsList.FullRowSelect = True
        ResultsList.HeaderStyle = ColumnHeaderStyle.Nonclickable
        ResultsList.Location = New Point(16, 632)
        ResultsList.MultiSelect = False
        ResultsList.Name = "ResultsList"
        ResultsList.ShowItemToolTips = True
        ResultsList.Size = New Size(868, 112)
        ResultsList.TabIndex = 10
        ResultsList.UseCompatibleStateImageBehavior = False
        ResultsList.View = View.Details
        ' 
        ' AlbumColumn
        ' 
        AlbumColumn.Text = "Album"
        AlbumColumn.Width = 320
        ' 
        ' GainColumn
        ' 
        GainColumn.Text = "Album gain"
        GainColumn.TextAlign = HorizontalAlignment.Right
        GainColumn.Width = 95
        ' 
        ' TracksColumn
        ' 
        TracksColumn.Text = "Tracks"
        TracksColumn.TextAlign = HorizontalAlignment.Right
        TracksColumn.Width = 55
        ' 
        ' TimeColumn
        ' 
        TimeColumn.Text = "Time"
        TimeColumn.TextAlign = HorizontalAlignment.Right
        TimeColumn.Width = 60
        ' 
        ' NoteColumn
        ' 
        NoteColumn.Text = "Note"
        NoteColumn.Width = 310
        ' 
        ' StartButton
        ' 
        StartButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        StartButton.Enabled = False
        StartButton.Location = New Point(16, 754)
        StartButton.Name = "StartButton"
        StartButton.Size = New Size(100, 28)
        StartButton.TabIndex = 11
        StartButton.Text = "Start"
        StartButton.UseVisualStyleBackColor = True
        ' 
        ' CancelButton_
        ' 
        CancelButton_.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        CancelButton_.Location = New Point(124, 754)
        CancelButton_.Name = "CancelButton_"
        CancelButton_.Size = New Size(100, 28)
        CancelButton_.TabIndex = 12
        CancelButton_.Text = "Cancel"
        CancelButton_.UseVisualStyleBackColor = True
        CancelButton_.Visible = False
        ' 
        ' OpenLogButton
        ' 
        OpenLogButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        OpenLogButton.Location = New Point(124, 754)
        OpenLogButton.Name = "OpenLogButton"
        OpenLogButton.Size = New Size(100, 28)
        OpenLogButton.TabIndex = 13
        OpenLogButton.Text = "Open log"
        OpenLogButton.UseVisualStyleBackColor = True
        OpenLogButton.Visible = False
        ' 
        ' TotalProgress
        ' 
        TotalProgress.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        TotalProgress.Location = New Point(240, 756)
        TotalProgress.MarqueeAnimationSpeed = 40
        TotalProgress.Name = "TotalProgress"
        TotalProgress.Size = New Size(536, 12)
        TotalProgress.TabIndex = 14
        ' 
        ' StatusLabel
        ' 
        StatusLabel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        StatusLabel.AutoEllipsis = True
        StatusLabel.ForeColor = SystemColors.GrayText
        StatusLabel.Location = New Point(240, 770)
        StatusLabel.Name = "StatusLabel"
        StatusLabel.Size = New Size(536, 18)
        StatusLabel.TabIndex = 15
        ' 
        ' LocateButton
        ' 
        LocateButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        LocateButton.Location = New Point(676, 754)
        LocateButton.Name = "LocateButton"
        LocateButton.Size = New Size(100, 28)
        LocateButton.TabIndex = 16
        LocateButton.Text = "Locate rsgain…"
        LocateButton.UseVisualStyleBackColor = True
        LocateButton.Visible = False
        ' 
        ' AboutButton
        ' 
        AboutButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        AboutButton.Location = New Point(784, 754)
        AboutButton.Name = "AboutButton"
        AboutButton.Size = New Size(100, 28)
        AboutButton.TabIndex = 17
        AboutButton.Text = "About…"
        AboutButton.UseVisualStyleBackColor = True
        ' 
        ' Frame
        ' 
        AllowDrop = True
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(900, 796)
        Controls.Add(FolderBox)
        Controls.Add(BrowseButton)
        Controls.Add(AlbumLabel)
        Controls.Add(AlbumInfo)
        Controls.Add(Tracks)
        Controls.Add(CoverBox)
        Controls.Add(AlbumProgress)
        Controls.Add(TrackLabel)
        Controls.Add(ActionsGroup)
        Controls.Add(OptionsGroup)
        Controls.Add(ResultsList)
        Controls.Add(StartButton)
        Controls.Add(CancelButton_)
        Controls.Add(OpenLogButton)
        Controls.Add(LocateButton)
        Controls.Add(TotalProgress)
        Controls.Add(StatusLabel)
        Controls.Add(AboutButton)
        MinimumSize = New Size(820, 720)
        Name = "Frame"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Music Minder"
        CType(CoverBox, ComponentModel.ISupportInitialize).EndInit()
        CType(TailPadSlider, ComponentModel.ISupportInitialize).EndInit()
        ActionsGroup.ResumeLayout(False)
        ActionsGroup.PerformLayout()
        OptionsGroup.ResumeLayout(False)
        OptionsGroup.PerformLayout()
        CType(TargetLoudness, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents FolderBox As TextBox
    Friend WithEvents BrowseButton As Button
    Friend WithEvents AlbumLabel As Label
    Friend WithEvents AlbumInfo As Label
    Friend WithEvents Tracks As TrackList
    Friend WithEvents CoverBox As PictureBox
    Friend WithEvents AlbumProgress As ProgressBar
    Friend WithEvents TrackLabel As Label
    Friend WithEvents ActionsGroup As GroupBox
    Friend WithEvents NormalizeRadio As RadioButton
    Friend WithEvents RemoveTagsRadio As RadioButton
    Friend WithEvents LeaveTagsRadio As RadioButton
    Friend WithEvents StripSilenceBox As CheckBox
    Friend WithEvents TailPadSlider As TrackBar
    Friend WithEvents TailPadLabel As Label
    Friend WithEvents FoldMonoBox As CheckBox
    Friend WithEvents GradeQualityBox As CheckBox
    Friend WithEvents FormatCreditsBox As CheckBox
    Friend WithEvents PreviewBox As CheckBox
    Friend WithEvents OptionsGroup As GroupBox
    Friend WithEvents SkipTaggedBox As CheckBox
    Friend WithEvents MergeDiscsBox As CheckBox
    Friend WithEvents PreserveDatesBox As CheckBox
    Friend WithEvents ClipProtectionBox As CheckBox
    Friend WithEvents TruePeakBox As CheckBox
    Friend WithEvents TargetLabel As Label
    Friend WithEvents TargetLoudness As NumericUpDown
    Friend WithEvents TargetUnits As Label
    Friend WithEvents CompilationsLabel As Label
    Friend WithEvents DetectRadio As RadioButton
    Friend WithEvents NoCompilationsRadio As RadioButton
    Friend WithEvents AllCompilationsRadio As RadioButton
    Friend WithEvents ResultsList As ListView
    Friend WithEvents AlbumColumn As ColumnHeader
    Friend WithEvents GainColumn As ColumnHeader
    Friend WithEvents TracksColumn As ColumnHeader
    Friend WithEvents TimeColumn As ColumnHeader
    Friend WithEvents NoteColumn As ColumnHeader
    Friend WithEvents StartButton As Button
    Friend WithEvents CancelButton_ As Button
    Friend WithEvents OpenLogButton As Button
    Friend WithEvents TotalProgress As ProgressBar
    Friend WithEvents StatusLabel As Label
    Friend WithEvents LocateButton As Button
    Friend WithEvents AboutButton As Button

End Class
