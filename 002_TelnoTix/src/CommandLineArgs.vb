Imports System.Text

''' <summary>
''' Parses command-line arguments of the form -Key=Value. A double dash (--Key) is treated
''' the same as a single dash, and Windows-style slashes (/Key) are parsed in the same way
''' where "/" is not the directory separator.
''' Takes an array of strings, typically Environment.GetCommandLineArgs(). Keys may be
''' duplicated, and the last one found wins. Key names are matched without regard to case,
''' and quoted values are dequoted. Arguments that start with neither a dash nor a slash are
''' taken as input file names or paths.
''' </summary>
Public Class CommandLineArgs
    Private ReadOnly _Args As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _InputFiles As New List(Of String)()

    ''' <summary>Version that takes an array of argument strings, typically passed through from Main</summary>
    Public Sub New(Args As String())

        ' Process each argument and load into our list
        For Each Arg As String In Args
            ' A leading slash marks a switch only where "/" is not the directory separator; on
            ' Unix it starts an absolute path.
            If Arg.StartsWith("-") OrElse (Arg.StartsWith("/") AndAlso IO.Path.DirectorySeparatorChar <> "/"c) Then
                ' We have a dashed command, check for equals sign for variable
                Dim Key As String = Arg.Substring(1)
                ' Only one extra dash is removed: --Out=x becomes Out=x, but ---Out=x keeps -Out
                ' as the name.
                If Key.StartsWith("-") Then Key = Key.Substring(1)
                ' The split is at the first equals sign, so -Filter=a=b gives the name Filter and
                ' the value a=b. Only the name is trimmed here.
                Dim EqPos As Integer = Key.IndexOf("="c)
                ' EqPos must be above zero: -=x has no name, so it is kept as a flag named =x.
                If EqPos > 0 Then
                    ' Handle KeyName=Value
                    Dim Name As String = Key.Substring(0, EqPos).Trim()
                    Dim Value As String = SuperStrings.Dequote(Key.Substring(EqPos + 1), """")
                    ' A repeated key overwrites the earlier value, so the last occurrence wins.
                    _Args(Name) = Value
                Else
                    ' Handle KeyName as Boolean Tag
                    Dim Name As String = Key.Trim()
                    ' -? and /? map to Help so HelpRequested sees them. This applies only to the
                    ' form without an equals sign.
                    If Name = "?" Then Name = "Help"
                    ' Flags store the text True, which BoolValue reads as true.
                    _Args(Name) = "True"
                End If
            Else
                ' We dont have a KeyName=Value, or a switch, so handle as InputFile name or path
                _InputFiles.Add(SuperStrings.Dequote(Arg, """"))
            End If
        Next

        ' Consider input files, if any, and make a quick access InputFile command line entry
        If _InputFiles.Count > 0 Then _Args("InputFile") = _InputFiles.Item(0)

    End Sub


    ''' <summary>Version that defaults to using the Main(Args) strings from the command line</summary>
    Public Sub New()
        ' Index 0 of GetCommandLineArgs is the program path, not an argument.
        Me.New((Environment.GetCommandLineArgs()).Skip(1).ToArray)
    End Sub

    ''' <summary>Returns the string value of the given key, or Nothing if absent</summary>
    Default Public ReadOnly Property Item(Key As String) As String
        Get
            Item = Nothing
            ' The lookup ignores case. A Nothing key makes the dictionary throw
            ' ArgumentNullException.
            _Args.TryGetValue(Key, Item)
        End Get
    End Property

    ''' <summary>Returns the string value of the given key, or DefaultValue (Nothing unless specified) if absent</summary>
    Public Function Value(Key As String, Optional DefaultValue As String = Nothing) As String
        Dim ResultString As String = Nothing
        ' A key given with an empty value returns an empty string, not DefaultValue.
        If _Args.TryGetValue(Key, ResultString) Then
            Value = ResultString
        Else
            Value = DefaultValue
        End If
    End Function

    ''' <summary>Returns the integer value of the given key, or DefaultValue (0 unless specified) if absent or non-numeric</summary>
    Public Function IntValue(Key As String, Optional DefaultValue As Integer = 0) As Integer
        Dim S As String = Me(Key)
        If S Is Nothing Then
            IntValue = DefaultValue
        Else
            Dim N As Integer
            ' A value that overflows Integer, such as 3000000000, falls back to DefaultValue, as
            ' does a bare flag's True.
            If Integer.TryParse(S, N) Then
                IntValue = N
            Else
                IntValue = DefaultValue
            End If
        End If
    End Function

    ''' <summary>Returns the boolean value of the given key, or DefaultValue (False unless specified) if absent or indeterminate</summary>
    Public Function BoolValue(Key As String, Optional DefaultValue As Boolean = False) As Boolean
        Dim S As String = Me(Key)
        If S Is Nothing Then
            BoolValue = DefaultValue
        Else
            ' Only these six spellings count. Anything else, such as on or off, gives
            ' DefaultValue.
            Select Case S.ToLower
                Case "true", "yes", "1" : BoolValue = True
                Case "false", "no", "0" : BoolValue = False
                Case Else : BoolValue = DefaultValue
            End Select
        End If
    End Function

    ''' <summary>Returns True if the given key is present, or False otherwise</summary>
    Public Function Has(Key As String) As Boolean
        Has = _Args.ContainsKey(Key)
    End Function

    ''' <summary>Returns True if no usable arguments found, or False otherwise</summary>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            IsEmpty = _Args.Count = 0 AndAlso _InputFiles.Count = 0
        End Get
    End Property

    ''' <summary>Returns the number of distinct keys, including the InputFile entry when input files were given</summary>
    Public ReadOnly Property Count As Integer
        Get
            Count = _Args.Count
        End Get
    End Property

    ''' <summary>Return first input file, or Nothing if it doesn't exist</summary>
    Public ReadOnly Property InputFile As String
        Get
            ' This reads the list, not the InputFile key. An explicit -InputFile=x switch is
            ' visible only through the indexer, and then only when no bare file names were given.
            If _InputFiles.Count > 0 Then
                Return _InputFiles.Item(0)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>Returns a list of all input files or paths (empty if none were given)</summary>
    Public ReadOnly Property InputFiles As List(Of String)
        Get
            ' Callers get the class's own list, not a copy. Changes to it show in InputFile and
            ' ToString but not in the InputFile key.
            Return _InputFiles
        End Get
    End Property

    ''' <summary>Returns the number of input files that were supplied on the command line</summary>
    Public ReadOnly Property InputFileCount As Integer
        Get
            Return _InputFiles.Count
        End Get
    End Property

    ''' <summary>Returns the name of the output file supplied on the command line, or Nothing if it doesn't exist</summary>
    Public ReadOnly Property OutputFile As String
        Get
            ' This matches -Output, -output or /OUTPUT, but not abbreviations such as -Out.
            Return Me("Output")
        End Get
    End Property

    ''' <summary>Returns True if the Help tag was supplied on the command line</summary>
    Public ReadOnly Property HelpRequested As Boolean
        Get
            ' Presence alone counts, so -Help=false still reports True.
            Return Has("Help")
        End Get
    End Property

    ''' <summary>Returns a case-insensitive copy of all detected key/value pairs, including the InputFile entry</summary>
    Public ReadOnly Property All As Dictionary(Of String, String)
        Get
            ' Return a copy of everything so someone can't unintentionally change our data
            Return New Dictionary(Of String, String)(_Args, StringComparer.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>Returns all arguments as a list of comma-separated key=value (and bracketed input file) strings</summary>
    Public Overrides Function ToString() As String
        Dim Sb As New StringBuilder
        For Each Name In _InputFiles
            If Sb.Length > 0 Then Sb.Append(", ")
            Sb.Append("[" & Name & "]")
        Next
        For Each Pair In _Args
            ' When files were given, the InputFile entry repeats the first bracketed file, so it is
            ' left out. For example, a.txt -v gives [a.txt], v=True, and -InputFile=a.txt alone
            ' gives InputFile=a.txt.
            If _InputFiles.Count = 0 OrElse Not Pair.Key.Equals("InputFile", StringComparison.OrdinalIgnoreCase) Then
                If Sb.Length > 0 Then Sb.Append(", ")
                Sb.Append(Pair.Key & "=" & Pair.Value)
            End If
        Next
        If Sb.Length = 0 Then
            Return "(no arguments)"
        Else
            Return Sb.ToString
        End If
    End Function
End Class
