Imports System.Text.RegularExpressions

''' <summary>
''' A stand-in for the Windows ffmpeg.exe and ffprobe.exe, which this machine can't run. It runs
''' Debian's program of its own name (ffmpeg.exe runs ffmpeg, a copy named ffprobe.exe runs ffprobe)
''' with the same arguments, and passes back its output and exit code. Being a managed .exe, Mono
''' runs it even where a zip dropped its exec bit.
''' </summary>
Module Program

    Function Main(Args As String()) As Integer
        Dim Name As String = IO.Path.GetFileNameWithoutExtension(Reflection.Assembly.GetEntryAssembly().Location)
        ' Each argument is quoted again the way the command line splits it.
        Dim Line As String = String.Join(" ", Args.Select(Function(Arg) """" & Regex.Replace(Regex.Replace(Arg, "(\\*)""", "$1$1\"""), "(\\+)$", "$1$1") & """"))
        Using Child As Process = Process.Start(New ProcessStartInfo(Name, Line) With {.UseShellExecute = False})
            Child.WaitForExit()
            Return Child.ExitCode
        End Using
    End Function

End Module
