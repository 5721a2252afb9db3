<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Runs the built programs as a user does, and makes scratch folders.</summary>
Public Module Helpers

    ''' <summary>A new empty folder under the temp folder.</summary>
    Public Function ScratchFolder() As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "zenratro-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    ''' <summary>The stubs folder of the repository.</summary>
    Public Function StubsFolder() As String
        Dim Dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not Directory.Exists(Path.Combine(Dir.FullName, "stubs"))
            Dir = Dir.Parent
        End While
        Return Path.Combine(Dir.FullName, "stubs")
    End Function

    ''' <summary>Runs a program (a managed .exe through Mono where it is not Windows) and returns its exit code and output.</summary>
    Public Function RunProgram(Exe As String, Arguments As String, WorkingDirectory As String) As (Code As Integer, Output As String)
        Dim OnWindows As Boolean = Environment.OSVersion.Platform = PlatformID.Win32NT
        Dim Start As New ProcessStartInfo(If(OnWindows, Exe, "mono"), If(OnWindows, "", """" & Exe & """ ") & Arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .WorkingDirectory = WorkingDirectory}
        Start.EnvironmentVariables("MAGICK_CONFIGURE_PATH") = StubsFolder()
        Start.EnvironmentVariables("FONTCONFIG_FILE") = "/etc/fonts/fonts.conf"
        Using P As Process = Process.Start(Start)
            Dim ErrorText = P.StandardError.ReadToEndAsync()
            Dim Output As String = P.StandardOutput.ReadToEnd()
            P.WaitForExit()
            Return (P.ExitCode, Output & ErrorText.Result)
        End Using
    End Function

    ''' <summary>A free port on 127.0.0.1.</summary>
    Public Function FreePort() As Integer
        Dim Probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Probe.Start()
        FreePort = CType(Probe.LocalEndpoint, Net.IPEndPoint).Port
        Probe.Stop()
    End Function

    ''' <summary>Waits, up to ten seconds, until a server listens on the port on 127.0.0.1.</summary>
    Public Sub WaitForPort(Port As Integer)
        For Attempt = 1 To 100
            Try
                Using Client As New Net.Sockets.TcpClient("127.0.0.1", Port)
                End Using
                Return
            Catch
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>The built rsgain stand-in.</summary>
    Public Function RsGainStandIn() As String
        Return Path.Combine(StubsFolder(), "rsgain", "bin", "Debug", "net48", "rsgain.exe")
    End Function

    ''' <summary>Runs Debian's ffmpeg, quietly, and fails the test when it fails.</summary>
    Public Sub MakeWithFfmpeg(Arguments As String)
        Using P As Process = Process.Start(New ProcessStartInfo("ffmpeg", "-y -hide_banner -loglevel error " & Arguments) With {.UseShellExecute = False, .RedirectStandardError = True})
            Dim Errors As String = P.StandardError.ReadToEnd()
            P.WaitForExit()
            Assert.True(P.ExitCode = 0, Errors)
        End Using
    End Sub

    ''' <summary>Clicks the named button of the first dialogs that open (one, or Times), and keeps what they said.</summary>
    Public Function Answer(Button As String, Said As List(Of String), Optional Times As Integer = 1) As Timer
        Dim Clicker As New Timer With {.Interval = 200}
        Dim Answered As New List(Of Form)
        AddHandler Clicker.Tick, Sub()
                                     For Each Open As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                         Dim All = Everything(Open).ToList()
                                         Dim Hit = All.OfType(Of Button)().FirstOrDefault(Function(B) B.Text.Replace("&", "") = Button)
                                         If Hit Is Nothing OrElse Answered.Contains(Open) Then Continue For
                                         Said.AddRange(All.Select(Function(C) C.Text))
                                         Answered.Add(Open)
                                         If Answered.Count = Times Then Clicker.Stop()
                                         Hit.PerformClick()
                                         Return
                                     Next
                                 End Sub
        Clicker.Start()
        Return Clicker
    End Function

    Public Iterator Function Everything(Parent As Control) As IEnumerable(Of Control)
        For Each Child As Control In Parent.Controls
            Yield Child
            For Each Inner In Everything(Child)
                Yield Inner
            Next
        Next
    End Function

End Module

''' <summary>Keeps every update a job reports, in order, as it reports them.</summary>
Public Class Recorder(Of T)
    Implements IProgress(Of T)

    Public ReadOnly Updates As New List(Of T)

    Public Sub Report(Value As T) Implements IProgress(Of T).Report
        SyncLock Updates
            Updates.Add(Value)
        End SyncLock
    End Sub
End Class
