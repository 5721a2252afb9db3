Imports System.IO.Compression
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions

Public Class Ffmpeg
    '    Locating and downloading ffmpeg on demand.

    Public ReadOnly Property ExePath As String
    Public ReadOnly Property Version As String
    Public ReadOnly Property Source As String   ' "chosen", "downloaded", "installed", "on PATH"

    ' The environment variable MUSICMINDER_FFMPEG_URL points the download elsewhere.
    Private Const EssentialsUrl As String =
        "https://www.gyan.dev/ffmpeg/builds/ffmpeg-release-essentials.zip"

    Private Sub New(ExePath As String, Version As String, Source As String)
        Me.ExePath = ExePath
        Me.Version = Version
        Me.Source = Source
    End Sub

    Public Shared ReadOnly Property DownloadFolder() As String
        Get
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                   "Zenratro", "Music Minder", "ffmpeg")
        End Get
    End Property

    '=== Locate ======================================================================================================================================

    ' Find a usable ffmpeg.exe or nothing.  Gives the user's chosen path first, then the copy we downloaded earlier, then whatever the system offers.  I prefer
    ' the system's on PATH, else the usual install folder.
    '
    ' The first usable one wins.  Lets Music Minder resolve ffmpeg at startup with no prompting about it.
    '
    ' Returns: the first usable ffmpeg, or Nothing if none is found.

    Public Shared Function Locate(RememberedPath As String) As Ffmpeg
        For Each Candidate In Candidates(RememberedPath)
            Dim Runner As Ffmpeg = At(Candidate.Path, Candidate.Source)
            If Runner IsNot Nothing Then
                Return Runner
            End If
        Next
        Return Nothing
    End Function

    ' Package up a specific executable, or nothing if it cannot be run.
    '
    ' Returns: a Ffmpeg for that executable, or Nothing if it can't be run.

    Public Shared Function At(ExePath As String, Optional Source As String = "chosen") As Ffmpeg
        If String.IsNullOrWhiteSpace(ExePath) OrElse Not IO.File.Exists(ExePath) Then
            Return Nothing
        End If
        Dim VersionText As String = VersionOf(ExePath)
        If VersionText Is Nothing Then
            Return Nothing
        End If
        Return New Ffmpeg(IO.Path.GetFullPath(ExePath), VersionText, Source)
    End Function

    Private Shared Function VersionOf(ExePath As String) As String
        Try
            Dim Output As String = RunRaw(ExePath, {"-version"}, Nothing, Threading.CancellationToken.None, 5000)
            Dim Match As Match = Regex.Match(If(Output, ""), "ffmpeg version\s+[nN]?(\d+(?:\.\d+)*)")
            If Match.Success Then
                Return Match.Groups(1).Value
            End If
            Match = Regex.Match(If(Output, ""), "ffmpeg version\s+(\S+)")
            Return If(Match.Success, Match.Groups(1).Value, Nothing)
        Catch
            Return Nothing
        End Try
    End Function

    '=== Running =====================================================================================================================================

    ' Run a command line through ffmpeg and report the outcome.  The program's own noise is held back, and what it has to say becomes the message if the job fails.
    '
    ' Returns: a tuple of exit code and output.

    Public Function Run(Args As IEnumerable(Of String), WorkingDirectory As String, Token As Threading.CancellationToken) As (ExitCode As Integer, Output As String)
        Dim Full As New List(Of String) From {"-nostdin", "-hide_banner", "-y"}
        Full.AddRange(Args)
        Dim [Exit] As Integer = 0
        Dim Output As String = RunRaw(ExePath, Full, WorkingDirectory, Token, -1, [Exit])
        Return ([Exit], Output)
    End Function

    ' Run an executable to completion, capturing what comes out of each end of it.  Takes the arguments as a list.  Returns what the program wrote 
    ' (error output first).
    Friend Shared Function RunRaw(ExePath As String, Args As IEnumerable(Of String), WorkingDirectory As String, Token As Threading.CancellationToken,
                                   TimeoutMs As Integer, Optional ByRef ExitCode As Integer = 0) As String

        Dim Start As New ProcessStartInfo(ExePath) With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .CreateNoWindow = True,
            .StandardOutputEncoding = Encoding.UTF8,
            .StandardErrorEncoding = Encoding.UTF8}
        If WorkingDirectory IsNot Nothing Then
            Start.WorkingDirectory = WorkingDirectory
        End If
        ' Each argument is quoted the way the Windows command line splits it again.
        Start.Arguments = String.Join(" ", Args.Select(Function(Arg) """" & Regex.Replace(Regex.Replace(Arg, "(\\*)""", "$1$1\"""), "(\\+)$", "$1$1") & """"))

        Dim Log As New StringBuilder
        Using Process As Process = Process.Start(Start)
            AddHandler Process.OutputDataReceived, Sub(s, e)
                                                       If e.Data IsNot Nothing Then
                                                           SyncLock Log
                                                               Log.AppendLine(e.Data)
                                                           End SyncLock
                                                       End If
                                                   End Sub
            AddHandler Process.ErrorDataReceived, Sub(s, e)
                                                      If e.Data IsNot Nothing Then
                                                          SyncLock Log
                                                              Log.AppendLine(e.Data)
                                                          End SyncLock
                                                      End If
                                                  End Sub
            Process.BeginOutputReadLine()
            Process.BeginErrorReadLine()

            Using Token.Register(Sub()
                                     Try
                                         Process.Kill()
                                     Catch
                                     End Try
                                 End Sub)
                If Not Process.WaitForExit(TimeoutMs) Then
                    Try
                        Process.Kill()
                    Catch
                    End Try
                    Process.WaitForExit()
                End If
            End Using
            Process.WaitForExit()
            ExitCode = Process.ExitCode
        End Using

        Token.ThrowIfCancellationRequested()

        SyncLock Log
            Return Log.ToString()
        End SyncLock
    End Function

    '    The candidate ffmpeg paths, in order of preference: remembered, downloaded, on PATH, installed location.  

    Private Shared Iterator Function Candidates(RememberedPath As String) As IEnumerable(Of (Path As String, Source As String))
        Yield (RememberedPath, "chosen")
        Yield (IO.Path.Combine(DownloadFolder, "ffmpeg.exe"), "downloaded")
        Dim PathVariable As String = If(Environment.GetEnvironmentVariable("PATH"), "")
        For Each Dir As String In PathVariable.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            Yield (IO.Path.Combine(Dir.Trim(), "ffmpeg.exe"), "on PATH")
        Next
        Dim ProgramFiles As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        Yield (IO.Path.Combine(ProgramFiles, "ffmpeg", "bin", "ffmpeg.exe"), "installed")
        Yield (IO.Path.Combine(ProgramFiles, "ffmpeg", "ffmpeg.exe"), "installed")
        Yield (IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Programs", "ffmpeg", "bin", "ffmpeg.exe"), "installed")
    End Function

    '=== Downloading =================================================================================================================================

    ' Download ffmpeg the first time its needed.  Fetches gyan.dev's essentials build, unpacks ffmpeg.exe into our app folder, and hand that back as if it 
    ' had been found.
    '
    ' Returns: a tuple holding the ffmpeg to use (Nothing if the download failed) and a statement of outcome.

    Public Shared Async Function DownloadAsync(Progress As IProgress(Of String), Token As Threading.CancellationToken) As Task(Of (Ffmpeg As Ffmpeg, Outcome As String))

        Dim ZipPath As String = DownloadFolder & ".zip"
        Dim Staging As String = DownloadFolder & ".partial"
        Try
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(DownloadFolder))
            If IO.Directory.Exists(Staging) Then
                IO.Directory.Delete(Staging, True)
            End If

            ' Download the essentials zip.

            Using Client As New HttpClient With {.Timeout = TimeSpan.FromMinutes(10)}
                Client.DefaultRequestHeaders.UserAgent.ParseAdd("MusicMinder/1.0")
                Using Response As HttpResponseMessage = Await Client.GetAsync(If(Environment.GetEnvironmentVariable("MUSICMINDER_FFMPEG_URL"), EssentialsUrl), HttpCompletionOption.ResponseHeadersRead, Token)
                    Response.EnsureSuccessStatusCode()
                    Dim Total As Long = If(Response.Content.Headers.ContentLength, 0)
                    Using Feed As IO.Stream = Await Response.Content.ReadAsStreamAsync()
                        Using File As New IO.FileStream(ZipPath, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
                            Dim Buffer(262143) As Byte
                            Dim Read As Long = 0
                            Dim LastReport As Date = Date.MinValue
                            Do
                                Dim n As Integer = Await Feed.ReadAsync(Buffer, 0, Buffer.Length, Token)
                                If n = 0 Then
                                    Exit Do
                                End If
                                Await File.WriteAsync(Buffer, 0, n, Token)
                                Read += n
                                If (Date.UtcNow - LastReport).TotalMilliseconds > 250 Then
                                    LastReport = Date.UtcNow
                                    If Progress IsNot Nothing Then
                                        Progress.Report(If(Total > 0,
                                            $"Downloading ffmpeg…  {Read / 1024 ^ 2:0.0} of {Total / 1024 ^ 2:0.0} MB",
                                            $"Downloading ffmpeg…  {Read / 1024 ^ 2:0.0} MB"))
                                    End If
                                End If
                            Loop
                        End Using
                    End Using
                End Using
            End Using

        ' Unpack the zip.  The essentials build sorts everything inside a nested folder of convoluted name, but it may as well just take ffmpeg.exe out of there.

            If Progress IsNot Nothing Then Progress.Report("Unpacking ffmpeg…")
            Await Task.Run(Sub() ZipFile.ExtractToDirectory(ZipPath, Staging), Token)
            Dim Runner As String = IO.Directory.GetFiles(Staging, "ffmpeg.exe", IO.SearchOption.AllDirectories).FirstOrDefault()
            If Runner Is Nothing Then
                Return (Nothing, "The download did not contain ffmpeg.exe.")
            End If
            If IO.Directory.Exists(DownloadFolder) Then
                IO.Directory.Delete(DownloadFolder, True)
            End If
            IO.Directory.CreateDirectory(DownloadFolder)
            Dim RunnerFolder As String = IO.Path.GetDirectoryName(Runner)
            For Each Wanted As String In {"ffmpeg.exe", "ffprobe.exe"}
                Dim Source As String = IO.Path.Combine(RunnerFolder, Wanted)
                If IO.File.Exists(Source) Then
                    IO.File.Delete(IO.Path.Combine(DownloadFolder, Wanted))
                    IO.File.Move(Source, IO.Path.Combine(DownloadFolder, Wanted))
                End If
            Next
            ' … and the license to keep the legal up to date.
            For Each License As String In IO.Directory.GetFiles(Staging, "LICENSE*", IO.SearchOption.AllDirectories).Take(1)
                IO.File.Delete(IO.Path.Combine(DownloadFolder, IO.Path.GetFileName(License)))
                IO.File.Move(License, IO.Path.Combine(DownloadFolder, IO.Path.GetFileName(License)))
            Next

        ' Let's check it and hand it back.

            Dim Result As Ffmpeg = At(IO.Path.Combine(DownloadFolder, "ffmpeg.exe"), "downloaded")
            If Result Is Nothing Then
                Return (Nothing, "The downloaded ffmpeg would not run.")
            End If
            Return (Result, $"ffmpeg {Result.Version} downloaded.")
        Catch ex As OperationCanceledException
            Return (Nothing, "Download cancelled.")
        Catch ex As Exception
            Return (Nothing, "Could not download ffmpeg: " & ex.Message)
        Finally
            Try
                If IO.File.Exists(ZipPath) Then
                    IO.File.Delete(ZipPath)
                End If
                If IO.Directory.Exists(Staging) Then
                    IO.Directory.Delete(Staging, True)
                End If
            Catch ex As Exception
            End Try
        End Try
    End Function

End Class
