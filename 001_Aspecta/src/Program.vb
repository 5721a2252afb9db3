' Entry point for an image converter that reads the command line and either opens the window,
' resets saved settings, prints help, or converts files without a window using Magick.NET. Main
' first fixes the native library load order under Mono and attaches the parent console on Windows.
' It then expands wildcards into a fresh argument set before choosing a mode. Headless runs build
' one ConversionSettings through PrepareSettings and hand each file to RunSingleFile.
' RunSingleFile asks ResolveOutputPath and UnusedName for a target, then loads, transforms and
' writes the image. Each file's result of 0, 1 or 2 is folded into the process exit code, and an
' error outranks a bit depth cap.
Imports TelnoTix
Imports ImageMagick

''' <summary>
''' Module members are shared, so between files nothing is carried but the ConversionSettings object
''' passed along.
''' </summary>
Friend Module Program

    ''' <summary>
    ''' Passing -1 to AttachConsole asks Windows for the console of the process that started this
    ''' one.
    ''' </summary>
    Private Const ATTACH_PARENT_PROCESS As Integer = -1
    ''' <summary>
    ''' The Win32 identifier for standard output, as GetStdHandle expects it.
    ''' </summary>
    Private Const STD_OUTPUT_HANDLE As Integer = -11

    <Runtime.InteropServices.DllImport("kernel32.dll")>
    Private Function AttachConsole(ProcessId As Integer) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("kernel32.dll")>
    Private Function GetStdHandle(Which As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' P/Invoke binds an entry point only on its first call, so dlopen is never looked up on
    ''' Windows and the kernel32 functions are never looked up on Unix, as long as the platform
    ''' guards around each call hold.
    ''' </summary>
    <Runtime.InteropServices.DllImport("libdl.so.2")>
    Private Function dlopen(FileName As String, Flags As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Under Mono every native library loads RTLD_GLOBAL, and Magick.NET's Linux library carries
    ''' its own glib, cairo and fontconfig. libgdiplus is loaded first through a throwaway Bitmap,
    ''' then Magick's library with RTLD_NOW|RTLD_DEEPBIND, so that each keeps its own.
    ''' </summary>
    Friend Sub KeepNativeLibrariesApart()
        ' Only Mono on Unix takes this path; under .NET or on Windows the method does nothing.
        ' Main calls it before any image or form exists, so the load order it sets is the one that
        ' stays.
        If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso Environment.OSVersion.Platform = PlatformID.Unix Then
            ' Creating and disposing a one-pixel Bitmap is only a way to make the runtime load
            ' libgdiplus now.
            Call New Bitmap(1, 1).Dispose()
            ' The file name follows the OS architecture: Arm64 picks the arm64 build, and every
            ' other architecture picks the x64 one. The handle is not kept, because a later dlopen
            ' of the same file gets the library already in the process.
            dlopen(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, If(Runtime.InteropServices.RuntimeInformation.OSArchitecture = Runtime.InteropServices.Architecture.Arm64,
                   "libMagick.Native-Q8-arm64.dll.so", "libMagick.Native-Q8-x64.dll.so")), 2 Or 8)
        End If
    End Sub

    ' WinExe programs don't have a console; re-attach to the parent's
    ' (cmd, PowerShell, Windows Terminal) so headless mode can print output
    ' and set an exit code. Launched from Explorer there is no parent
    ' console and AttachConsole fails harmlessly.
    <STAThread()>
    Sub Main()
        KeepNativeLibrariesApart()

        ' The handle is checked so that output already redirected to a file or pipe is kept rather
        ' than replaced by the parent's console. kernel32 exists only on Windows.
        If Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.GetCommandLineArgs.Length > 1 AndAlso GetStdHandle(STD_OUTPUT_HANDLE) = IntPtr.Zero Then
            ' Index 0 of GetCommandLineArgs is the program itself, so only launches with at least
            ' one argument and no redirected output attach.
            AttachConsole(ATTACH_PARENT_PROCESS)
        End If

        Dim Args = New CommandLineArgs
        ' Wildcards always convert headless: "Aspecta *.png" converts a folder
        ' without a window, however many files match, exactly as with
        ' -Display=None and a list of files.
        Dim WildcardPresent = Args.InputFiles.Any(Function(F) F.Contains("*"c) OrElse F.Contains("?"c))
        Dim Expanded = ExpandWildcards(Args)
        ' Only a pattern can shrink the list to zero, since plain paths are kept as given: '*.xyz'
        ' with no match exits with code 1, while 'a.png *.xyz' keeps a.png and goes on.
        If Args.InputFileCount > 0 AndAlso Expanded.InputFileCount = 0 Then
            Console.WriteLine($"No files match: {String.Join(" ", Args.InputFiles)}")
            Environment.ExitCode = 1
            Return
        End If
        Args = Expanded

        ' Reset and help are checked before any mode is chosen, so '-Reset photo.png' clears the
        ' saved settings and exits without converting.
        If Args.BoolValue("Reset", False) Then
            Dim Reg = New SystemRegistry("Aspecta", "Bralatia")
            Reg.DeleteApp()
            Console.WriteLine("Aspecta settings have been reset.")
            Return
        End If

        If Args.BoolValue("Help", False) OrElse Args.Has("?") Then
            ShowHelp()
            Return
        End If

        ' With no files and no options, the window opens empty.
        If Args.IsEmpty Then
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)
            Application.Run(New Frame(Nothing))
            Return
        End If

        ' Headless when any wildcard was given, or when -Display is None in any letter case with
        ' surrounding spaces ignored.
        Dim Headless = WildcardPresent OrElse
        Args.Value("Display", "").Trim.Equals("None", StringComparison.OrdinalIgnoreCase)

        ' A single file opens in the window so its preview can be inspected.
        If Args.InputFileCount = 1 AndAlso Not Headless Then
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)
            Application.Run(New Frame(Args))
            Return
        End If

        ' Several files. If settings exist, convert without showing the UI ("set and forget").
        ' If none exist yet, show the window once; those settings
        ' are then saved for future quick drops.
        If Args.InputFileCount > 1 Then
            Dim Reg = New SystemRegistry("Aspecta", "Bralatia")
            ' A stored output format stands for configured settings; headless runs convert even
            ' without one, using whatever FromRegistry yields.
            If Reg.Value("OutputFormat") <> "" OrElse Headless Then
                Dim Settings = PrepareSettings(Args, Reg)
                ' A bad option stops the whole batch before any file is touched, since one
                ' Settings object serves every file.
                If Settings Is Nothing Then
                    Environment.ExitCode = 1
                    Return
                End If
                Dim HadError As Boolean
                Dim HadCap As Boolean
                ' Files go one by one; a failure is recorded and the loop carries on with the next
                ' file.
                For Each FilePath In Args.InputFiles
                    If IO.File.Exists(FilePath) Then
                        Select Case RunSingleFile(FilePath, Args, Settings)
                            Case 1 : HadError = True
                            Case 2 : HadCap = True
                        End Select
                    Else
                        Console.WriteLine($"File not found: {FilePath}")
                        HadError = True
                    End If
                Next
                ' Three files where one is capped and one is missing give 1; a cap alone gives 2.
                Environment.ExitCode = If(HadError, 1, If(HadCap, 2, 0))
            Else
                Application.EnableVisualStyles()
                Application.SetCompatibleTextRenderingDefault(False)
                Dim Msg = $"You dropped {Args.InputFileCount} files, but conversion settings haven't been configured yet." &
                    vbCrLf & vbCrLf & "Click OK to set them up now, or Cancel to abort."
                ' Cancel ends the program with exit code 0 and converts nothing.
                If MessageBox.Show(Msg, "Aspecta", MessageBoxButtons.OKCancel, MessageBoxIcon.Information) = DialogResult.OK Then
                    Application.Run(New Frame(Args))
                End If
            End If
            Return
        End If

        ' Headless conversion always runs with the settings saved by Convert.
        If Args.InputFile IsNot Nothing Then
            Dim Settings = PrepareSettings(Args, New SystemRegistry("Aspecta", "Bralatia"))
            ' A settings failure gives 1; otherwise RunSingleFile's 0, 1 or 2 becomes the exit
            ' code unchanged.
            Environment.ExitCode = If(Settings Is Nothing, 1, RunSingleFile(Args.InputFile, Args, Settings))
            Return
        End If

        ' Reached when options were given without any file, such as only '-Format=jpg'.
        Console.WriteLine("No input file given.")
        Console.WriteLine()
        ShowHelp()
        Environment.ExitCode = 1
    End Sub

    ' Loads the saved settings, overlays the given arguments,
    ' validates. Nothing if an argument is invalid (already reported).
    Private Function PrepareSettings(ByVal Args As CommandLineArgs,
                                     ByVal Reg As SystemRegistry) As ConversionSettings
        ' Saved settings come first and the arguments are laid over them, so a given option wins
        ' and an absent one keeps the saved value.
        Dim Settings = ConversionSettings.FromRegistry(Reg)
        Try
            Settings.ApplyArgs(Args)
            Return Settings
        Catch Ex As ArgumentException
            Console.WriteLine(Ex.Message)
            Return Nothing
        End Try
    End Function

    ' 0 done, 1 failed, 2 done with a bit depth cap
    Private Function RunSingleFile(ByVal InputPath As String, ByVal Args As CommandLineArgs,
                                   ByVal Settings As ConversionSettings) As Integer
        ' Checked again because the single-file path in Main calls this without checking first.
        If Not IO.File.Exists(InputPath) Then
            Console.WriteLine($"File not found: {InputPath}")
            Return 1
        End If
        ' Everything from path resolution to writing sits inside the Try, creating an output
        ' folder included. Any exception there becomes code 1 with its message printed, rather
        ' than stopping a batch.
        Try
            Dim OutputPath = ResolveOutputPath(InputPath, Args, Settings)
            ' ResolveOutputPath has already printed why.
            If OutputPath Is Nothing Then Return 1

            Using Img = New MagickImage(InputPath)
                Console.WriteLine($"Loaded: {IO.Path.GetFileName(InputPath)} ({Img.Width}x{Img.Height})")
                Dim OutputExt = IO.Path.GetExtension(OutputPath)
                ' A known extension on the output path overrides the configured format; an unknown
                ' or absent one keeps it. Settings is shared across a batch, so this assignment
                ' persists into later files, but there the path was itself built from
                ' Settings.OutputExtension.
                Settings.OutputExtension = If(ConversionSettings.NormalizeExtension(OutputExt),
                Settings.OutputExtension)
                ' ApplyAll changes Img itself, reports its steps through Console.WriteLine, and
                ' returns True when the bit depth had to be capped.
                Dim Capped = Settings.ApplyAll(Img, AddressOf Console.WriteLine)
                ' The format comes from the settings rather than being guessed from the file name.
                Img.Write(OutputPath, Frame.GetMagickFormat(Settings.OutputExtension))
                ' The size is read after ApplyAll, so it shows the cropped or resized dimensions.
                Console.WriteLine($"Saved: {IO.Path.GetFileName(OutputPath)} ({Img.Width}x{Img.Height})")
                Return If(Capped, 2, 0)
            End Using
        Catch Ex As Exception
            Console.WriteLine($"Error processing {IO.Path.GetFileName(InputPath)}: {Ex.Message}")
            Return 1
        End Try
    End Function

    ' The path for this file. -Output names the file (with a known
    ' extension), a folder (exists, trailing slash, or no extension).
    ' Nothing if it is neither, e.g a name with an unknown extension like
    ' "photo.thumb" or a path the user means as a folder but passed without a slash.
    Private Function ResolveOutputPath(ByVal InputPath As String, ByVal Args As CommandLineArgs,
                                       ByVal Settings As ConversionSettings) As String
        Dim BaseName = IO.Path.GetFileNameWithoutExtension(InputPath)
        Dim Specified = Args.OutputFile
        If Specified Is Nothing Then
            ' Without -Output, the result goes beside the input under a name that does not
            ' overwrite another file.
            Return UnusedName(IO.Path.GetDirectoryName(InputPath), BaseName, Settings.OutputExtension, InputPath)
        Else
            Dim SpecifiedExt = IO.Path.GetExtension(Specified)
            ' An existing directory, a trailing slash of either kind, or a missing extension all
            ' mean a folder, so 'C:\out' is a folder even before it exists.
            Dim IsFolder = IO.Directory.Exists(Specified) OrElse Specified.EndsWith("\") OrElse Specified.EndsWith("/") OrElse
            SpecifiedExt = ""
            Dim IsFile = Not IsFolder AndAlso ConversionSettings.NormalizeExtension(SpecifiedExt) IsNot Nothing
            ' With several inputs, anything not naming a file is forced to a folder. 'C:\my.dir'
            ' with an unknown extension becomes a folder here, but is an error for a single input.
            If Args.InputFileCount > 1 Then
                If IsFile Then
                    Console.WriteLine($"-Output names the file '{IO.Path.GetFileName(Specified)}' but {Args.InputFileCount} files were given; " &
                                      "give a folder instead, or end the path with a backslash.")
                    Return Nothing
                End If
                IsFolder = True
            End If
            If IsFolder Then
                ' CreateDirectory does nothing when the folder exists and creates any missing
                ' parents.
                IO.Directory.CreateDirectory(Specified)
                Return UnusedName(Specified, BaseName, Settings.OutputExtension, InputPath)
            ElseIf Not IsFile Then
                Console.WriteLine($"Cannot write '{IO.Path.GetFileName(Specified)}': '{SpecifiedExt}' is not a format Aspecta writes " &
                                  $"({String.Join(", ", ConversionSettings.SupportedExtensions)}). " &
                                  "For a folder whose name contains a dot, end the path with a backslash.")
                Return Nothing
            End If
            ' A named file is used as given, so Img.Write replaces whatever is already there.
            Return Specified
        End If
    End Function

    ' "BaseName.Ext" in Dir, kept if it is the input file itself;
    ' otherwise the first of it, or with (2), (3)... appended, not already taken
    Private Function UnusedName(ByVal Dir As String, ByVal BaseName As String,
                                ByVal Ext As String, ByVal InputPath As String) As String
        ' Ext is appended directly after BaseName.
        Dim Path = IO.Path.Combine(Dir, BaseName & Ext)
        ' The comparison ignores case, so converting photo.png to .png in its own folder writes
        ' back over the input instead of making 'photo (2).png'.
        If String.Equals(Path, InputPath, StringComparison.OrdinalIgnoreCase) Then Return Path
        Dim Counter = 2
        ' Counting starts at 2: with photo.jpg and photo (2).jpg present, the result is photo
        ' (3).jpg.
        While IO.File.Exists(Path)
            Path = IO.Path.Combine(Dir, $"{BaseName} ({Counter}){Ext}")
            Counter += 1
        End While
        Return Path
    End Function

    Private Function ExpandWildcards(ByVal Args As CommandLineArgs) As CommandLineArgs
        ' If no wildcards, return original
        If Not Args.InputFiles.Any(Function(F) F.Contains("*"c) OrElse F.Contains("?"c)) Then
            Return Args
        End If

        Dim ExpandedFiles = New List(Of String)

        For Each InputPath In Args.InputFiles
            ' Only the file-name part acts as a pattern; the directory part is taken literally.
            If InputPath.Contains("*"c) OrElse InputPath.Contains("?"c) Then
                Dim Dir = IO.Path.GetDirectoryName(InputPath)
                ' A bare pattern like '*.png' searches the current directory.
                If String.IsNullOrEmpty(Dir) Then Dir = Environment.CurrentDirectory
                ' A missing directory adds nothing instead of throwing; Main reports no match if
                ' nothing else remains.
                If IO.Directory.Exists(Dir) Then
                    ExpandedFiles.AddRange(IO.Directory.GetFiles(Dir, IO.Path.GetFileName(InputPath)))
                End If
            Else
                ' Plain paths are kept even if the file does not exist, so the batch loop can
                ' report it.
                ExpandedFiles.Add(InputPath)
            End If
        Next

        ' The expanded files go first as positional arguments, ahead of the rebuilt options.
        Dim NewArgs = New List(Of String)(ExpandedFiles)

        For Each KvP In Args.All
            ' InputFile is left out because the expanded files take its place.
            If KvP.Key = "InputFile" Then Continue For
            ' An option stored as True is written back as a bare switch and everything else as
            ' -Key=Value, so the new CommandLineArgs parses the same options again.
            If KvP.Value = "True" Then
                NewArgs.Add("-" & KvP.Key)
            Else
                NewArgs.Add($"-{KvP.Key}={KvP.Value}")
            End If
        Next

        Return New CommandLineArgs(NewArgs.ToArray)
    End Function

    ''' <summary>
    ''' Output reaches the user only when Main attached a console or output is redirected.
    ''' </summary>
    Private Sub ShowHelp()
        ' ToString(3) gives major.minor.build and drops the revision.
        Dim Version = Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString(3)
        Console.WriteLine($"Aspecta v{Version} - Image conversion and cropping tool")
        Console.WriteLine("by Dana Whitfield")
        Console.WriteLine()
        Console.WriteLine("Usage: Aspecta [file1] [file2] ... [options]")
        Console.WriteLine()
        Console.WriteLine("Modes:")
        Console.WriteLine("  No arguments          Launch the graphical interface")
        Console.WriteLine("  Single file           Launch GUI with file loaded and saved settings applied")
        Console.WriteLine("  Multiple files        Batch convert using saved settings (if configured)")
        Console.WriteLine("                        If no settings saved, prompts to configure first")
        Console.WriteLine("  Wildcards (*.png)     Always convert without a window, however many match")
        Console.WriteLine()
        Console.WriteLine("Options (each overrides the saved setting only when given):")
        Console.WriteLine("  -Output=path          Output file, or a folder when several files are given,")
        Console.WriteLine("                        the folder exists, or the path ends in a backslash")
        Console.WriteLine("                        (headless only; the window asks where to save)")
        Console.WriteLine("  -Format=ext           Output format: jpg, png, bmp, gif, webp, avif,")
        Console.WriteLine("                        tif, tga, ico, jp2, pdf")
        Console.WriteLine("  -Aspect=W:H           Aspect ratio (e.g., 16:9, 1:1, 3:2), a pixel size")
        Console.WriteLine("                        (""1920 x 1080 px"" or 1920x1080), a platform preset")
        Console.WriteLine("                        by name (""YouTube: Banner""), or ""Free ratio"".")
        Console.WriteLine("                        Pixel sizes larger than the image are skipped.")
        Console.WriteLine("  -Width=N -Height=N    Fixed size in pixels (either alone scales to that side;")
        Console.WriteLine("                        headless only, the window needs both)")
        Console.WriteLine("  -Mode=Fit|Fill        Fit: resize within bounds, no pixels lost")
        Console.WriteLine("                        Fill: resize to cover bounds, crop excess")
        Console.WriteLine("  -Orientation=Name     Which part Fill keeps: TopLeft, TopCenter, TopRight,")
        Console.WriteLine("                        MiddleLeft, Center, MiddleRight, BottomLeft, ...")
        Console.WriteLine("  -Quality=N            Compression quality 10-100 (lossy formats)")
        Console.WriteLine("  -Grayscale[=False]    Convert to grayscale (=False switches a saved one off)")
        Console.WriteLine("  -Hue=N                Hue shift, -180 to 180 (0 = unchanged)")
        Console.WriteLine("  -Saturation=N         Saturation, -180 (gray) to 180 (0 = unchanged)")
        Console.WriteLine("  -BitDepth=8|16        Bits per channel. 16 needs a deeper source and PNG, TIFF or JP2")
        Console.WriteLine("  -Watermark=""text""     Visible semi-transparent watermark (lower-right; headless only)")
        Console.WriteLine("  -InvisibleWatermark=""text""  Embed in EXIF/IPTC metadata (headless only)")
        Console.WriteLine("  -Display=None         Headless mode (no UI, process and exit)")
        Console.WriteLine("  -Reset                Clear all saved settings from Registry")
        Console.WriteLine("  -Help or -?           Show this help")
        Console.WriteLine()
        Console.WriteLine("Settings Persistence:")
        Console.WriteLine("  Convert in the window saves its settings (format, quality, aspect ratio,")
        Console.WriteLine("  fixed size, mode, orientation, hue, saturation, grayscale, watermarks,")
        Console.WriteLine("  output folder) to the Registry. Files dropped on the shortcut or")
        Console.WriteLine("  processed from the command line use those same settings, so what you")
        Console.WriteLine("  saw in the preview is what you get. Use -Reset to clear them.")
        Console.WriteLine()
        Console.WriteLine("Supported input:  JPG, PNG, BMP, GIF, WebP, AVIF, HEIF, HEIC, TIFF,")
        Console.WriteLine("                  TGA, PSD, RAW (CR2/NEF/ARW/DNG), SVG, ICO, JP2, PCX, PPM")
        Console.WriteLine("Supported output: JPG, PNG, BMP, GIF, WebP, AVIF, TIFF, TGA, ICO, JP2, PDF")
        Console.WriteLine()
        ' These match the codes Main sets from PrepareSettings and RunSingleFile.
        Console.WriteLine("Return codes:")
        Console.WriteLine("  0  Success")
        Console.WriteLine("  1  Error (file not found, bad argument, conversion failed)")
        Console.WriteLine("  2  Partial success (bit depth capped: the source or format holds less)")
        Console.WriteLine()
        Console.WriteLine("Examples:")
        Console.WriteLine("  Aspecta photo.png                            Open in GUI with file loaded")
        Console.WriteLine("  Aspecta photo.png -Format=jpg -Display=None  Convert headless")
        Console.WriteLine("  Aspecta a.png b.jpg c.gif                    Batch convert all three")
        Console.WriteLine("  Aspecta *.png -Output=C:\Converted -Format=jpg   Convert a folder's PNGs")
        Console.WriteLine("  Aspecta photo.jpg -Output=out.jpg -Aspect=1:1 -Mode=Fill -Orientation=TopCenter -Display=None")
        Console.WriteLine("  Aspecta scan.tif -BitDepth=8 -Display=None   16-bit color down to 8 bits per channel")
        Console.WriteLine("  Aspecta photo.jpg -Grayscale=False -Display=None  Color, whatever was saved")
        Console.WriteLine("  Aspecta -Reset                               Clear saved settings")
    End Sub

End Module
