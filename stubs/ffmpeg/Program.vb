Imports System.Runtime.InteropServices

''' <summary>
''' A stand-in for the Windows ffmpeg.exe and ffprobe.exe, which this machine can't run. It becomes
''' Debian's program of its own name in place (ffmpeg.exe runs ffmpeg, a copy named ffprobe.exe runs
''' ffprobe) with the same arguments, so its output, its exit code and a kill all pass straight through.
''' Being a managed .exe, Mono runs it even where a zip dropped its exec bit.
''' </summary>
Module Program

    <DllImport("libc", SetLastError:=True)>
    Private Function execvp(File As String, Arguments As String()) As Integer
    End Function

    Function Main(Args As String()) As Integer
        Dim Name As String = IO.Path.GetFileNameWithoutExtension(Reflection.Assembly.GetEntryAssembly().Location)
        ' The argument list ends with a null, as execvp wants; it returns only when it failed.
        execvp(Name, {Name}.Concat(Args).Concat({CType(Nothing, String)}).ToArray())
        Console.Error.WriteLine($"{Name} could not be started (error {Marshal.GetLastWin32Error()})")
        Return 127
    End Function

End Module
