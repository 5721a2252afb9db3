Imports System.IO
Imports System.Text
Imports TelnoTix
Imports TelnoTix.SuperAudio

''' <summary>
''' Orchestrates one scan: find the albums, then run RsGain on each of them.
'''
''' Runs on a background thread. It doesn't touch the UI: it reports progress
''' through the IProgress given to Run, and it honours the cancellation token.
''' Every step and outcome is also written to a log file: see OpenLog.
''' </summary>
Public Class NormalizeJob

    Private ReadOnly Tool As RsGain
    Private ReadOnly Options As ScanOptions

    ''' <summary>
    ''' Fixes the audio before the scan -- Nothing when the run does not change audio.
    ''' </summary>
    Private ReadOnly Fixer As AudioFixer

    ''' <summary>The open log file; Nothing when no run is in progress.</summary>
    Private Log As StreamWriter

    ''' <summary>
    ''' The tallies stamped, folder by folder, during this run -- the roll-up
    ''' starts from these.
    ''' </summary>
    Private ReadOnly Stamped As New Dictionary(Of String, QualityTally)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The run now in progress -- so the log can be reached when this class isn't.</summary>
    Private Shared Current As NormalizeJob

    ''' <summary>The folder the run's log files are written to.</summary>
    Public Shared ReadOnly Property LogFolder As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                "Zenratro", "Music Minder", "Logs")
        End Get
    End Property

    Public Sub New(Tool As RsGain, Options As ScanOptions, Ffmpeg As Ffmpeg)
        Me.Tool = Tool
        Me.Options = Options

        ' Without ffmpeg, or with no audio-changing option, Fixer stays Nothing and every audio
        ' step is skipped.
        If Options.ChangesAudio AndAlso Ffmpeg IsNot Nothing Then
            Me.Fixer = New AudioFixer(Ffmpeg, Options)
        End If
    End Sub

    Public Sub Run(Roots As IList(Of String), Report As IProgress(Of JobUpdate), Token As Threading.CancellationToken)

        Dim Started = Date.Now
        Dim Summary As New JobSummary With {.PreviewOnly = Options.PreviewOnly}

        ' Cleared so the roll-up of a reused job never starts from the previous run's tallies.
        Stamped.Clear()
        OpenLog(Started, Summary)

        ' Set only after OpenLog, so a Note made before this point is dropped. A second job
        ' started meanwhile takes over Current.
        Current = Me

        WriteLog("Music Minder -- rsgain " & Tool.Version & " at " & Tool.ExePath)
        WriteLog("Options: " & Options.ToString())
        For Each R In Roots
            WriteLog("Folder: " & R)
        Next

        Try
            Dim Found = AlbumFinder.Find(Roots, Options.MergeDiscs,
                                         Sub(Seen, Albums, Folder) Report.Report(
                                            New JobUpdate With {.Kind = JobUpdate.Kinds.Searching,
                                                                .FoldersSeen = Seen, .AlbumsFound = Albums,
                                                                .CurrentFolder = Folder}), Token)

            Summary.AlbumsFound = Found.Albums.Count
            Summary.Unreadable.AddRange(Found.Unreadable)
            WriteLog($"Found {Found.Albums.Count:N0} albums in {Found.FoldersSeen:N0} folders.")
            For Each U In Found.Unreadable
                WriteLog("UNREADABLE: " & U)
            Next
            Report.Report(New JobUpdate With {.Kind = JobUpdate.Kinds.Found, .Total = Found.Albums.Count,
                                              .TotalTracks = Found.Albums.Sum(Function(A) A.TrackCount)})

            ' Summary.Scanned is not counted in preview. Each album is reported as Scanned with
            ' all its tracks, though none were read.
            If Options.PreviewOnly Then
                ' Nothing is read or written: the albums just show, one by one, as
                ' they'd be handled.
                Dim Index = 0
                For Each Album In Found.Albums
                    Token.ThrowIfCancellationRequested()
                    Index += 1

                    WriteLog($"PREVIEW: {Album.Folder}  ({Album.TrackCount} tracks)")
                    Report.Report(New JobUpdate With {.Kind = JobUpdate.Kinds.AlbumFinished,
                                                      .Index = Index, .Total = Found.Albums.Count,
                                                      .Result = New AlbumResult With {.Album = Album,
                                                                                      .Outcome = AlbumOutcome.Scanned,
                                                                                      .TracksScanned = Album.TrackCount}})
                Next
            Else
                ScanAll(Found.Albums, Summary, Report, Token)

                ' Then read out the quality of what was just worked on -- it never
                ' stops anything, so it comes after the work, never instead of it.
                If Options.GradeQuality Then RollUpQuality(Found.Albums, Roots, Report, Token)
            End If
        Catch Ex As OperationCanceledException
            Summary.Cancelled = True
            WriteLog("CANCELLED by user.")
        Catch Ex As Exception
            ' An unexpected error counts as one problem. Its message goes in the Unreadable list
            ' so the summary shows it beside the unreadable folders.
            Summary.Problems += 1
            Summary.Unreadable.Add("The run stopped: " & Ex.Message)
            WriteLog("STOPPED: " & Ex.ToString())
        End Try

        ' Reached after cancellation or an error too, so the totals, the log footer and the
        ' Finished update are always produced.
        Summary.Elapsed = Date.Now - Started
        WriteLog("---")
        WriteLog($"Albums scanned {Summary.Scanned:N0}, already tagged {Summary.AlreadyTagged:N0}, problems {Summary.Problems:N0}, tracks {Summary.TracksScanned:N0}, elapsed {Summary.Elapsed}")
        ' Cleared only if no other run has taken Current since, so that run's notes still reach
        ' its own log.
        If Current Is Me Then Current = Nothing
        CloseLog()

        ' Sent after the log is closed, so a Note made in response goes nowhere.
        Report.Report(New JobUpdate With {.Kind = JobUpdate.Kinds.Finished, .Summary = Summary})
    End Sub

    Private Sub ScanAll(Albums As IList(Of Album), Summary As JobSummary,
                        Report As IProgress(Of JobUpdate), Token As Threading.CancellationToken)

        Dim Index = 0

        For Each Album In Albums
            Token.ThrowIfCancellationRequested()

            Index += 1

            Dim Fixes As List(Of TrackFix) = Nothing
            If Me.Fixer IsNot Nothing Then
                Report.Report(New JobUpdate With {.Kind = JobUpdate.Kinds.AlbumStarted, .Index = Index,
                                                  .Total = Albums.Count, .Album = Album, .Cover = CoverArt.Find(Album)})
                Fixes = FixAudio(Album, Report, Token)
            End If

            ' Reformat the credits next.
            Dim CreditsFixed = 0

            If Options.FormatCredits Then
                CreditsFixed = FormatCredits(Album, Report, Token)
            End If

            ' Read the tracks once -- for the quality grade and to see whether the
            ' album is already tagged. Nothing is changed by it.
            Dim Looks As List(Of TrackLook) = Nothing
            ' Tracks are read only when the grade or the skip check needs them. Otherwise Looks
            ' stays Nothing.
            If Options.GradeQuality OrElse (Options.Action = TagAction.Normalize AndAlso Options.SkipTagged) Then
                Looks = LookAt(Album)
            End If

            ' Grading runs before rsgain and stamps the folders straight away. Skipped, failed and
            ' tag-removing albums are graded too.
            Dim QualityNote = If(Options.GradeQuality, GradeAlbum(Album, Looks), Nothing)

            If Options.Action <> TagAction.Normalize Then
                ' Not adding tags: either rsgain removes them, or the audio and
                ' credit fixes alone decide the album's outcome.
                Dim Result As New AlbumResult With {.Album = Album, .Elapsed = TimeSpan.Zero,
                                                    .Quality = QualityNote, .CreditsFixed = CreditsFixed}
                If Fixes IsNot Nothing Then Result.Fixes.AddRange(Fixes)

                ' Any action other than Normalize or RemoveTags lands in the Else, where no rsgain
                ' call is made.
                If Options.Action = TagAction.RemoveTags Then
                    WriteLog("REMOVE TAGS: " & Album.Folder)

                    Dim Started = Date.Now
                    ' Every track of the album is handed to rsgain, not only the changed ones.
                    Result.ExitCode = Tool.RemoveTags(Album.Folder, Album.Tracks, Options.PreserveDates, Token)
                    Result.Elapsed = Date.Now - Started
                    Result.Outcome = If(Result.ExitCode = 0, AlbumOutcome.TagsRemoved, AlbumOutcome.Failed)
                    If Result.ExitCode <> 0 Then Result.Warnings.Add($"rsgain exited with code {Result.ExitCode}")
                Else
                    ' Fixes?.Any gives Nothing when no fixer ran, and If treats that as false, so
                    ' the credit count alone decides. An album where nothing changed is reported
                    ' as AlreadyTagged, and it counts toward Summary.AlreadyTagged.
                    Result.Outcome = If(Fixes?.Any(Function(F) F.Changed), AlbumOutcome.Fixed,
                                        If(CreditsFixed > 0, AlbumOutcome.Fixed, AlbumOutcome.AlreadyTagged))
                End If

                If Result.Outcome = AlbumOutcome.Failed Then
                    Summary.Problems += 1
                    Summary.Failures.Add(Result)
                ElseIf Result.Outcome = AlbumOutcome.AlreadyTagged Then
                    Summary.AlreadyTagged += 1
                Else
                    Summary.Scanned += 1
                End If

                ' The album was started with its cover just above -- only an
                ' album where no audio was touched still needs to be started.
                If Fixes Is Nothing Then
                    Report.Report(New JobUpdate With {.Kind = JobUpdate.Kinds.AlbumStarted, .Index = Index,
                                                      .Total = Albums.Count, .Album = Album})
                End If

                Report.Report(New JobUpdate With {.Kind = JobUpdate.Kinds.AlbumFinished, .Index = Index,
                                                  .Total = Albums.Count, .Result = Result})
            ElseIf Options.SkipTagged AndAlso AlreadyTagged(Looks) Then
                Summary.AlreadyTagged += 1

                ' An album already properly tagged gets nothing from this run
                ' -- so it is skipped, and it is never handed to rsgain. One whose
                ' audio was looked at was started above, and keeps its fix notes.
                WriteLog($"SKIP: {Album.Folder}  (already tagged, {Album.TrackCount} tracks)")
                If Fixes Is Nothing Then
                    Report.Report(New JobUpdate With {.Kind = JobUpdate.Kinds.AlbumStarted, .Index = Index,
                                                      .Total = Albums.Count, .Album = Album})
                End If
                Dim Skipped As New AlbumResult With {.Album = Album,
                                                     .Outcome = AlbumOutcome.AlreadyTagged,
                                                     .TracksSkipped = Album.TrackCount,
                                                     .Quality = QualityNote,
                                                     .CreditsFixed = CreditsFixed}
                If Fixes IsNot Nothing Then Skipped.Fixes.AddRange(Fixes)
                Report.Report(New JobUpdate With {.Kind = JobUpdate.Kinds.AlbumFinished, .Index = Index,
                                                  .Total = Albums.Count, .Result = Skipped})
            Else
                ' The outcome is written onto the album, and the SCAN line below reads it.
                DecideCompilation(Album)

                ' An album whose audio was fixed was started with its cover just
                ' above -- only its progress is reset here. Any other album is
                ' started now.
                If Fixes Is Nothing Then
                    Report.Report(New JobUpdate With {.Kind = JobUpdate.Kinds.AlbumStarted, .Index = Index,
                                                      .Total = Albums.Count, .Album = Album, .Cover = CoverArt.Find(Album)})
                Else
                    ' An album whose audio was fixed already ended its fix pass at full progress,
                    ' so the bar is set back to zero for the scan.
                    Report.Report(New JobUpdate With {.Kind = JobUpdate.Kinds.AlbumProgress, .Album = Album,
                                                      .BytesDone = 0})
                End If

                WriteLog("SCAN: " & Album.Folder & If(Album.IsCompilation, "  [compilation: " & Album.CompilationReason & "]", ""))
                ' Progress is reported as rsgain reports bytes, for the album being scanned.
                Dim Result = Tool.ScanAlbum(Album, Options,
                                            Sub(Bytes) Report.Report(New JobUpdate With {.Kind = JobUpdate.Kinds.AlbumProgress,
                                                                                         .Album = Album, .BytesDone = Bytes}), Token)

                If Fixes IsNot Nothing Then Result.Fixes.AddRange(Fixes)
                Result.Quality = QualityNote
                Result.CreditsFixed = CreditsFixed

                ' Added whatever the outcome, including a failed album.
                Summary.TracksScanned += Result.TracksScanned

                Select Case Result.Outcome
                    Case AlbumOutcome.Scanned, AlbumOutcome.TagsRemoved, AlbumOutcome.Fixed
                        Summary.Scanned += 1

                        If Album.IsCompilation Then
                            ' A compilation has no album gain, so the spread of the track gains is
                            ' logged instead.
                            WriteLog($"OK: {Album.Folder}  track gains {Result.TrackGains.Min:0.00} to {Result.TrackGains.Max:0.00} dB  tracks={Result.TracksScanned}  (compilation, no album gain)")
                        Else
                            WriteLog($"OK: {Album.Folder}  gain={Result.Gain:0.00} dB  loudness={Result.Loudness:0.00} LUFS  tracks={Result.TracksScanned}{If(Result.ClipAdjusted, "  (clip-adjusted)", "")}")
                        End If
                    Case AlbumOutcome.ScannedWithWarnings
                        Summary.Scanned += 1
                        Summary.Problems += 1
                        Summary.Failures.Add(Result)
                        WriteLog($"OK with warnings: {Album.Folder}  gain={Result.Gain:0.00} dB  tracks={Result.TracksScanned}")
                        For Each W In Result.Warnings
                            WriteLog("    " & W)
                        Next
                    Case AlbumOutcome.AlreadyTagged
                        Summary.AlreadyTagged += 1
                        WriteLog($"SKIP: {Album.Folder}  (already tagged, {Result.TracksSkipped} tracks)")
                    Case AlbumOutcome.Failed
                        Summary.Problems += 1
                        Summary.Failures.Add(Result)
                        WriteLog($"FAILED: {Album.Folder}  exit={Result.ExitCode}")
                        For Each W In Result.Warnings
                            WriteLog("    " & W)
                        Next
                End Select

                Report.Report(New JobUpdate With {.Kind = JobUpdate.Kinds.AlbumFinished, .Index = Index,
                                                  .Total = Albums.Count, .Result = Result})
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fixes all tracks of one album ready for the scan. Any track whose audio
    ''' changes gets its gain tags removed -- RsGain writes them again as the scan runs.
    ''' </summary>
    Private Function FixAudio(Album As Album, Report As IProgress(Of JobUpdate),
                              Token As Threading.CancellationToken) As List(Of TrackFix)
        Dim Fixes As New List(Of TrackFix)

        Dim BytesDone = 0L

        ' Whether the silence is kept is examined once, before any track is
        ' touched, so every track is handled the same way.
        Dim SilenceStrip As String = Nothing

        ' With StripSilence off, SilenceStrip stays Nothing, so every track gets True here as
        ' well.
        If Options.StripSilence Then SilenceStrip = CompilationDetector.ExamineForClassical(Album)

        WriteLog("FIX: " & Album.Folder & If(SilenceStrip Is Nothing, "", "  [silence kept: " & SilenceStrip & "]"))

        For Trk = 0 To Album.Tracks.Count - 1
            Token.ThrowIfCancellationRequested()

            ' BytesDone counts only finished tracks. With tracks of 10 MB and 12 MB, 0 is
            ' reported, then 10 MB. TrackSizes is read by the same index as Tracks.
            Report.Report(New JobUpdate With {.Kind = JobUpdate.Kinds.AlbumProgress,
                                              .Album = Album, .BytesDone = BytesDone})

            ' ExamineForClassical returns a reason when the silence must be kept. Only when it
            ' returns Nothing is the strip flag passed as True.
            Dim Result = Fixer.Fix(Album.Folder, Album.Tracks(Trk), SilenceStrip Is Nothing, Token)
            Fixes.Add(Result)

            If Result.Changed OrElse Not String.IsNullOrEmpty(Result.Note) Then
                WriteLog($"    {Album.Tracks(Trk)}: {Result.Note}")
            End If

            BytesDone += Album.TrackSizes(Trk)
        Next

        ' Only tracks whose audio actually changed lose their tags. The exit code of this removal
        ' is not checked.
        Dim Restamped = Fixes.Where(Function(F) F.Changed).Select(Function(F) F.Track).ToList()
        If Restamped.Count > 0 Then
            ' The audio changed before the scan reads it, so any existing
            ' ReplayGain tags are stale -- remove them now (at no extra cost
            ' in the rate, before the progress bar starts) so they neither
            ' survive on a file the scan then skips nor sit beside fresh ones.
            Tool.RemoveTags(Album.Folder, Restamped, Options.PreserveDates, Token)
            WriteLog($"    ReplayGain tags removed from {Restamped.Count} changed track(s)")
        End If

        Return Fixes
    End Function

    ''' <summary>
    ''' Reformats the credits of every track in one album; returns how many
    ''' tracks were changed.
    ''' </summary>
    Private Function FormatCredits(Album As Album, Report As IProgress(Of JobUpdate),
                                   Token As Threading.CancellationToken) As Integer
        Dim Fixed = 0
        Dim BytesDone = 0L

        For Trk = 0 To Album.Tracks.Count - 1
            Token.ThrowIfCancellationRequested()

            Report.Report(New JobUpdate With {.Kind = JobUpdate.Kinds.AlbumProgress,
                                              .Album = Album, .BytesDone = BytesDone})

            ' PreserveDates is passed straight through to CreditFixer.
            Dim Result = CreditFixer.Fix(Album.Folder, Album.Tracks(Trk), Options.PreserveDates, Token)

            If Result.Changed Then
                Fixed += 1
                WriteLog($"    CREDITS {Album.Tracks(Trk)}: {Result.Note}")
            ElseIf Not String.IsNullOrEmpty(Result.Note) Then
                WriteLog($"    {Album.Tracks(Trk)}: {Result.Note}")
            End If

            BytesDone += Album.TrackSizes(Trk)
        Next

        ' Written only when at least one track's credits changed.
        If Fixed > 0 Then WriteLog($"CREDITS: {Album.Folder}  {Fixed} track(s) reformatted")
        Return Fixed
    End Function

    ''' <summary>One track's gain tag and bitrate, read without rsgain.</summary>
    Private Class TrackLook
        Public Property Track As String
        Public Property Readable As Boolean
        Public Property HasGain As Boolean
        Public Property Bitrate As Integer
    End Class

    ''' <summary>Reads the bitrates and gain tags of everything in an album -- once, in place of a call for each.</summary>
    Private Shared Function LookAt(Album As Album) As List(Of TrackLook)
        Dim Looks As New List(Of TrackLook)

        For Each Track In Album.Tracks
            Dim L As New TrackLook With {.Track = Track}
            Try
                Dim Info = New FileInfo(Path.Combine(Album.Folder, Track))
                Using File = TagLib.File.Create(Info.FullName)
                    ' TagLib reports a missing track gain as NaN. Only the track gain is checked,
                    ' not the album gain.
                    L.HasGain = Not Double.IsNaN(File.Tag.ReplayGainTrackGain)
                    L.Bitrate = BitrateOf(Info, File.Properties)
                    L.Readable = True
                End Using
            Catch Ex As Exception
                ' Any read error marks the track unreadable. That keeps the album from being
                ' skipped, and it leaves the track out of the grade.
                L.Readable = False
            End Try
            Looks.Add(L)
        Next

        Return Looks
    End Function

    ''' <summary>
    ''' True when everything in the album is already gain-tagged and readable.
    ''' </summary>
    Private Shared Function AlreadyTagged(Looks As List(Of TrackLook)) As Boolean
        Return Looks IsNot Nothing AndAlso Looks.Count > 0 AndAlso Looks.All(Function(L) L.Readable AndAlso L.HasGain)
    End Function

    ''' <summary>
    ''' Weighs one album and stamps each weight on the folder it was weighed in --
    ''' so the records are kept folder by folder. Returns the album's line for the
    ''' log, or Nothing when there's nothing in it to weigh.
    ''' </summary>
    Private Function GradeAlbum(Album As Album, Looks As List(Of TrackLook)) As String
        If Looks Is Nothing Then Return Nothing

        Dim Folders As New Dictionary(Of String, QualityTally)(StringComparer.OrdinalIgnoreCase)
        Dim AlbumTally As New QualityTally

        For Each T In Looks
            ' Tracks with no readable bitrate are left out, so a folder where none can be read
            ' gets no stamp.
            If T.Readable AndAlso T.Bitrate > 0 Then
                ' When Track holds a subfolder path, that subfolder gets its own tally and stamp,
                ' separate from the album folder.
                Dim Folder = Path.GetDirectoryName(Path.Combine(Album.Folder, T.Track))

                If Not Folders.ContainsKey(Folder) Then Folders(Folder) = New QualityTally
                Folders(Folder).AddBitrate(T.Bitrate)
                AlbumTally.AddBitrate(T.Bitrate)
            End If
        Next

        For Each F In Folders
            Try
                F.Value.Stamp(New DirectoryInfo(F.Key))
                ' Only folders whose stamp succeeded are recorded, so the roll-up starts only from
                ' those.
                Stamped(F.Key) = F.Value
                WriteLog($"GRADE: {F.Key}  {F.Value}")
            Catch Ex As Exception
                WriteLog($"GRADE FAILED: {F.Key}  {Ex.Message}")
            End Try
        Next

        ' Nothing when no track had a usable bitrate, so no quality note is shown for the album.
        Return If(AlbumTally.Total > 0, AlbumTally.ToString(), Nothing)
    End Function

    ''' <summary>
    ''' Carries the quality forward into the folders ABOVE the albums, so that a
    ''' whole collection shows what's in each branch of it -- deepest walked first,
    ''' so each folder reads what the folders under it stamped. A folder that adds
    ''' nothing, or cannot be read, is left alone.
    ''' </summary>
    Private Sub RollUpQuality(Albums As IList(Of Album), Roots As IList(Of String),
                              Report As IProgress(Of JobUpdate), Token As Threading.CancellationToken)

        ' First every folder from one of the stamped folders up to the library
        ' roots -- but stop at a root, so the walk never wanders out of the
        ' library we were given.
        Dim Through As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each Folder In Stamped.Keys
            Dim F = Folder

            Do While F IsNot Nothing
                Through.Add(F)
                ' Trailing separators are trimmed on both sides, so a root given as "D:\Music\"
                ' still matches "D:\Music". A folder under no root climbs until
                ' Path.GetDirectoryName returns Nothing at the drive root.
                If Roots.Any(Function(R) String.Equals(R.TrimEnd(Path.DirectorySeparatorChar), F.TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase)) Then Exit Do

                F = Path.GetDirectoryName(F)
            Loop
        Next

        ' Deepest first, so every folder's walk reads what the folders under it
        ' stamped not long before.
        Dim Order = Through.OrderByDescending(Function(F) F.Count(Function(C) C = Path.DirectorySeparatorChar)).ThenBy(Function(F) F, StringComparer.OrdinalIgnoreCase).ToList()

        Dim Done = 0

        For Each Folder In Order
            Token.ThrowIfCancellationRequested()
            Done += 1

            Report.Report(New JobUpdate With {.Kind = JobUpdate.Kinds.RollingUp, .CurrentFolder = Folder,
                                              .Index = Done, .Total = Order.Count})

            Try
                Dim Tally As QualityTally = Nothing
                Dim Before = 0.0F

                ' A folder graded in this run starts from its own tally, so Before holds that
                ' total and the stamp is rewritten only if subfolders added to it. Any other
                ' folder starts at 0, so it is stamped whenever something below it was found.
                If Stamped.ContainsKey(Folder) Then
                    Tally = Stamped(Folder)
                    Before = Tally.Total
                Else
                    Tally = New QualityTally()
                End If

                ' Read what is already stamped below this folder and add it in.
                Tally.AddSubfolderTallies(New DirectoryInfo(Folder))

                ' Rewrite the tag only when the roll-up actually added something.
                If Tally.Total = 0 OrElse Tally.Total = Before Then Continue For

                Tally.Stamp(New DirectoryInfo(Folder))
                WriteLog($"ROLL-UP: {Folder}  {Tally}")
            Catch Ex As Exception
                WriteLog($"ROLL-UP FAILED: {Folder}  {Ex.Message}")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Works out whether the album will be treated as a compilation, and records
    ''' the reason on the album itself so the log can show it afterwards.
    ''' </summary>
    Private Sub DecideCompilation(Album As Album)
        Select Case Options.Compilations
            Case CompilationHandling.Detect
                ' A reason of Nothing means not a compilation.
                Album.CompilationReason = CompilationDetector.Examine(Album)
                Album.IsCompilation = Album.CompilationReason IsNot Nothing
            Case CompilationHandling.AllAreCompilations
                Album.IsCompilation = True
                Album.CompilationReason = "everything treated as a compilation"
            Case Else
                Album.IsCompilation = False
                Album.CompilationReason = Nothing
        End Select
    End Sub

    ''' <summary>
    ''' Creates the run's log file. If the folder cannot be made or the file
    ''' cannot be opened, the log just isn't written -- logging must never be
    ''' the thing that stops a scan.
    ''' </summary>
    Private Sub OpenLog(Started As Date, Summary As JobSummary)
        Try
            Directory.CreateDirectory(LogFolder)

            Dim LogPath = Path.Combine(LogFolder, "Music Minder " & Started.ToString("yyyy-MM-dd HHmmss") & ".log")

            ' UTF-8 without a byte order mark, so it opens cleanly in any viewer.
            Log = New StreamWriter(LogPath, False, New UTF8Encoding(False)) With {.AutoFlush = True}
            Summary.LogPath = LogPath
        Catch Ex As Exception
            ' Log stays Nothing, so every WriteLog returns at once for this run.
            Log = Nothing
        End Try
    End Sub

    Private Sub WriteLog(Text As String)
        ' Every write is skipped when no log could be opened or the run has ended.
        If Log Is Nothing Then Return

        Try
            ' The log may be written from more than one thread, so the lines are locked.
            SyncLock Log
                Log.WriteLine(Date.Now.ToString("HH:mm:ss") & "  " & Text)
            End SyncLock
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes a note into the log of the run now in progress, so what happens
    ''' outside the job itself is noted there too. Nothing happens when no run is
    ''' in hand, so it is always safe to call.
    ''' </summary>
    Public Shared Sub Note(Text As String)
        ' With no run in progress, Current is Nothing and the note is dropped.
        Current?.WriteLog(Text)
    End Sub

    Private Sub CloseLog()
        If Log Is Nothing Then Return

        Try
            Log.Dispose()
        Catch
        End Try

        ' Set to Nothing so later writes, including a Note, return at once.
        Log = Nothing
    End Sub
End Class
