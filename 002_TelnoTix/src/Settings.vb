' Keeps an INI-style settings file in memory as an ordered list of sections, each an ordered list
' of name/value keys. The file is loaded on construction and written back by Save. Section and key
' names are matched ignoring case, and the first match wins. Each section and key carries a
' Changed flag: SetValue and DeleteValue raise it, and loading leaves new entries unflagged. Save
' writes only when some flag is set or when forced, then clears every flag. Dispose saves once and
' then makes Save and the value methods throw; the finalizer attempts a save only if Dispose never
' ran.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Threading


Public Class Settings
    Implements IDisposable

    ' --- Fields ---
    Private ReadOnly _file As FileInfo
    ''' <summary>
    ''' Set once Dispose has run; ThrowIfDisposed checks it, and the finalizer reads it to avoid
    ''' saving a second time.
    ''' </summary>
    Private _disposed As Boolean

    ' --- Constructor & File Access ----------------------------------------------------------------
    Public Sub New(ByVal filePath As String)
        ' A null, empty or whitespace path is refused before any file access.
        If String.IsNullOrWhiteSpace(filePath) Then Throw New ArgumentException("filePath is required.", NameOf(filePath))

        _file = New FileInfo(filePath)
        ' Loading creates the folder and an empty file when they are absent, so merely
        ' constructing a Settings can write to disk.
        LoadFromDisk()
    End Sub

    ''' <summary>
    ''' Works like the path constructor; _file keeps the caller's own FileInfo object, so the
    ''' Refresh and attribute changes made during loading apply to it.
    ''' </summary>
    Public Sub New(ByVal aFile As FileInfo)
        If aFile Is Nothing Then Throw New ArgumentNullException(NameOf(aFile))

        _file = aFile
        LoadFromDisk()
    End Sub

    Public ReadOnly Property FilePath As String
        Get
            Return _file.FullName
        End Get
    End Property

    ''' <summary>
    ''' Writes the whole file when forced or when any section or key is flagged; otherwise nothing
    ''' on disk is touched.
    ''' </summary>
    Public Sub Save(Optional ByVal force As Boolean = False)
        ThrowIfDisposed()

        If force OrElse Changed Then
            EnsureDirectoryExists()
            Dim SavePath As String = _file.FullName
            ' Attributes are captured before the write so they can be put back afterwards. A file
            ' not yet present gets the new-file defaults: Hidden and System, plus ReadOnly for
            ' desktop.ini.
            Dim originalAttributes As FileAttributes = GetCurrentOrDefaultAttributes()

            Try
                ' Attributes are cleared first so that opening with FileMode.Create is not refused
                ' for a ReadOnly or Hidden file.
                If File.Exists(SavePath) Then File.SetAttributes(SavePath, FileAttributes.Normal)

                Dim lastError As Exception = Nothing
                ' Up to 20 attempts, with a 25 ms pause after each failure (about half a second of
                ' waiting at most), get past a file briefly held elsewhere. Only I/O and access
                ' errors are retried; any other exception leaves at once.
                For Attempt As Integer = 1 To 20
                    Try
                        ' FileMode.Create truncates the old content, and FileShare.Read lets
                        ' others read the file while it is being written.
                        Using Stream As New FileStream(SavePath, FileMode.Create, FileAccess.Write, FileShare.Read)
                            ' The file is written as UTF-8 without a byte-order mark; LoadFromDisk
                            ' detects the encoding, so the file reads back either way.
                            Using writer As New StreamWriter(Stream, New UTF8Encoding(False))
                                WriteIni(writer)
                            End Using
                        End Using
                        ' Reset so that an error from an earlier attempt is not rethrown after a
                        ' later attempt succeeds.
                        lastError = Nothing
                        Exit For
                    Catch ex As IOException
                        lastError = ex
                        Thread.Sleep(25)
                    Catch ex As UnauthorizedAccessException
                        lastError = ex
                        Thread.Sleep(25)
                    End Try
                Next

                ' After the twentieth failure the last error propagates, and the Finally block
                ' below still restores the attributes.
                If lastError IsNot Nothing Then Throw lastError
            Finally
                ' Runs on failure too. Restores the original attributes, except that desktop.ini
                ' always gets ReadOnly, Hidden and System. A file that was never made has none,
                ' and the real error stands.
                If File.Exists(SavePath) Then File.SetAttributes(SavePath, GetPostSaveAttributes(originalAttributes))
            End Try

            ' Flags are cleared only after a successful write, so a failed save leaves the changes
            ' pending for the next Save.
            ClearChangedFlags()
        End If
    End Sub

    ' --- Display ----------------------------------------------------------------------------------
    Public Overrides Function ToString() As String
        Dim builder As New StringBuilder()
        builder.AppendLine("Settings File: " & FilePath)
        builder.AppendLine(Sections.ToString())
        Return builder.ToString()
    End Function

    Public Function ToHtml() As String
        Dim builder As New StringBuilder()
        builder.AppendLine("<h4>File: " & FilePath & "</h4>")
        builder.AppendLine(Sections.ToHtml())
        Return builder.ToString()
    End Function

    ' --- Values -----------------------------------------------------------------------------------
    Public Function GetValue(ByVal sectionName As String, ByVal keyName As String, Optional ByVal defaultValue As String = "") As String
        ThrowIfDisposed()

        ' Reading never creates a section or key, unlike SetValue. Every section with a matching
        ' name is searched, and defaultValue comes back when none holds the key. For example,
        ' GetValue("Main", "Width", "800") gives "800" when the file lacks that key.
        For Each Group As SectionList.Section In Sections
            If String.Equals(Group.Name, sectionName, StringComparison.OrdinalIgnoreCase) Then
                Dim KeyItem As SectionList.Section.Key = Group.FindExisting(keyName)
                If KeyItem IsNot Nothing Then Return KeyItem.Value
            End If
        Next

        Return defaultValue
    End Function

    Public Sub SetValue(ByVal sectionName As String, ByVal keyName As String, ByVal value As String)
        ThrowIfDisposed()
        ' FindOrAdd with markChanged True creates a missing section already flagged, and the
        ' section's SetValue flags a new or altered key. Setting the same value again flags
        ' nothing, so Save skips the write.
        Sections.FindOrAdd(sectionName, True).SetValue(keyName, value)
    End Sub

    Public Function DeleteValue(ByVal sectionName As String, ByVal keyName As String) As Boolean
        ThrowIfDisposed()

        For Each Group As SectionList.Section In Sections
            If String.Equals(Group.Name, sectionName, StringComparison.OrdinalIgnoreCase) Then
                Dim KeyItem As SectionList.Section.Key = Group.FindExisting(keyName)
                If KeyItem IsNot Nothing Then
                    Group.Remove(KeyItem)
                    ' Once a key is removed there is no key left to carry a flag, so the section's
                    ' flag is raised instead; the next Save then rewrites the file without it.
                    Group.Changed = True
                    Return True
                End If
            End If
        Next

        ' False when the section or the key was not present; nothing is flagged in that case.
        Return False
    End Function

    ' --- Parse the ini file -----------------------------------------------------------------------
    Private Sub LoadFromDisk()
        ' If the file doesn't exist, create it empty and leave the list empty.
        EnsureDirectoryExists()

        ' A missing file is created empty and given the new-file attributes at once, which leaves
        ' Sections empty.
        If Not _file.Exists Then
            Using _file.Create()
            End Using
            ' Refresh drops the FileInfo's cached state, which still describes the file as absent.
            _file.Refresh()
            ' Passing the defaults through GetPostSaveAttributes gives the same result here:
            ' Hidden and System, or ReadOnly, Hidden and System for desktop.ini.
            _file.Attributes = GetPostSaveAttributes(GetDefaultAttributesForNewFile())
            Return
        End If

        ' True asks StreamReader to detect a byte-order mark; without one it reads as UTF-8.
        Using reader As New StreamReader(_file.FullName, True)
            Dim currentSection As SectionList.Section = Nothing
            While Not reader.EndOfStream
                Dim KeyLine As String = reader.ReadLine()
                If KeyLine Is Nothing Then Continue While
                KeyLine = KeyLine.Trim()
                ' Lines are trimmed before these tests, so indented comment lines starting with ;
                ' or # are skipped too. A comment placed after a value on the same line stays part
                ' of that value.
                If KeyLine.Length = 0 OrElse KeyLine.StartsWith(";", StringComparison.Ordinal) OrElse KeyLine.StartsWith("#", StringComparison.Ordinal) Then Continue While

                If IsSectionHeader(KeyLine) Then
                    Dim ItemName As String = ParseSectionName(KeyLine)
                    ' A repeated header reuses the earlier section, matched ignoring case, so the
                    ' keys of both merge into one section. markChanged False keeps loading from
                    ' flagging anything.
                    currentSection = Sections.FindOrAdd(ItemName, False)
                    Continue While
                End If

                Dim keyName As String = Nothing
                Dim keyValue As String = Nothing
                ' Key lines before the first header have no section and are dropped, so they are
                ' absent after the next Save. For a duplicate key the later line wins; if its
                ' value differs, the Value setter flags the key, and the next Save rewrites the
                ' file.
                If TryParseKeyValue(KeyLine, keyName, keyValue) AndAlso currentSection IsNot Nothing Then
                    currentSection.SetValue(keyName, keyValue, False)
                End If
            End While
        End Using
    End Sub

    Private Shared Function IsSectionHeader(ByVal line As String) As Boolean
        ' IndexOf(']') > 1 needs at least one character between the brackets. "[]" is therefore
        ' not a header and goes on to key parsing, where it is dropped because it has no '='.
        Return line.StartsWith("[", StringComparison.Ordinal) AndAlso line.IndexOf("]"c) > 1
    End Function

    Private Shared Function ParseSectionName(ByVal line As String) As String
        Dim End_Bracket As Integer = line.IndexOf("]"c)
        If End_Bracket <= 1 Then Return ""
        ' Inner text is trimmed and anything after the closing bracket is ignored, so "[ Main ]
        ' ;x" gives "Main".
        Return line.Substring(1, End_Bracket - 1).Trim()
    End Function

    Private Shared Function TryParseKeyValue(ByVal line As String, ByRef keyName As String, ByRef keyValue As String) As Boolean
        Dim splitAt As Integer = line.IndexOf("="c)
        ' splitAt of 0 means the line starts with '=' and has no name; -1 means there is no '=' at
        ' all.
        If splitAt <= 0 Then Return False

        ' Only the first '=' splits the line, so "Path=a=b" gives the name "Path" and the value
        ' "a=b". The name is trimmed, while the value keeps any spaces after the '='.
        keyName = line.Substring(0, splitAt).Trim()
        keyValue = ""
        ' A line ending in '=' yields an empty value.
        If splitAt < line.Length - 1 Then keyValue = line.Substring(splitAt + 1)

        Return keyName.Length > 0
    End Function

    ''' <summary>
    ''' Sections and keys are written in list order, with a blank line after each section and one
    ''' more at the end. Comments and blank lines read from the file are not kept, and a section
    ''' with no keys is still written as a header.
    ''' </summary>
    Private Sub WriteIni(ByVal writer As StreamWriter)
        For Each Section As SectionList.Section In Sections
            writer.WriteLine("[" & Section.Name & "]")
            For Each Item As SectionList.Section.Key In Section
                writer.WriteLine(Item.Name & "=" & Item.Value)
            Next
            writer.WriteLine()
        Next
        writer.WriteLine()
        writer.Flush()
    End Sub

    ' --- Sections and change tracking -------------------------------------------------------------
    Public Sections As New SectionList()

    ''' <summary>
    ''' True as soon as any flag is set. Section flags cover added sections and removed keys; key
    ''' flags cover new or altered values.
    ''' </summary>
    Private ReadOnly Property Changed() As Boolean
        Get
            For Each Group As SectionList.Section In Sections
                If Group.Changed Then Return True
                For Each KeyItem As SectionList.Section.Key In Group
                    If KeyItem.Changed Then Return True
                Next
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Called only after a successful write, so the flags agree with the file again.
    ''' </summary>
    Private Sub ClearChangedFlags()
        For Each Group As SectionList.Section In Sections
            Group.Changed = False
            For Each KeyItem As SectionList.Section.Key In Group
                KeyItem.Changed = False
            Next
        Next
    End Sub

    ' --- fetch attributes and use them when saving ------------------------------------------------
    Private Sub EnsureDirectoryExists()
        Dim folder As DirectoryInfo = _file.Directory
        ' Creates any missing parent folders, so both loading and saving work on a path whose
        ' folders do not exist yet.
        If folder IsNot Nothing AndAlso Not folder.Exists Then folder.Create()
    End Sub

    Private Function GetCurrentOrDefaultAttributes() As FileAttributes
        Dim savePath As String = _file.FullName
        If File.Exists(savePath) Then Return File.GetAttributes(savePath)
        Return GetDefaultAttributesForNewFile()
    End Function

    Private Shared Function IsDesktopIniPath(ByVal candidatePath As String) As Boolean
        ' Only the file name is compared, ignoring case, so a desktop.ini in any folder matches.
        Return String.Equals(Path.GetFileName(candidatePath), "desktop.ini", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function GetDefaultAttributesForNewFile() As FileAttributes
        If IsDesktopIniPath(_file.FullName) Then Return FileAttributes.ReadOnly Or FileAttributes.Hidden Or FileAttributes.System
        Return FileAttributes.Hidden Or FileAttributes.System
    End Function

    ''' <summary>
    ''' Any file other than desktop.ini gets back the attributes read before the save; a file that
    ''' was only Archive stays Archive.
    ''' </summary>
    Private Function GetPostSaveAttributes(ByVal originalAttributes As FileAttributes) As FileAttributes
        If IsDesktopIniPath(_file.FullName) Then Return FileAttributes.ReadOnly Or FileAttributes.Hidden Or FileAttributes.System
        Return originalAttributes
    End Function

    Private Sub ThrowIfDisposed()
        If _disposed Then Throw New ObjectDisposedException(NameOf(Settings))
    End Sub

    ' --- Clean-up --- -----------------------------------------------------------------------------
    Protected Overrides Sub Finalize()
        ' Runs only when Dispose never ran, because Dispose suppresses finalization. The final
        ' save's errors are swallowed, since an exception escaping a finalizer ends the process.
        If Not _disposed Then
            Try
                Save()
            Catch
            End Try
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' disposing is True from Dispose, and only then is a save attempted. The instance is marked
    ''' disposed either way.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                Try
                    ' Any exception from Save is swallowed, so Dispose itself never throws for a
                    ' failed write.
                    Save()
                Catch
                End Try
            End If

            ' Set after the save attempt, because Save refuses to run once the instance is
            ' disposed.
            _disposed = True
        End If
    End Sub

    ' --- Sub classes ------------------------------------------------------------------------------
    Public Class SectionList
        Inherits List(Of Section)

        ''' <summary>
        ''' Appends without checking for an existing name, so it can create a second section with
        ''' the same name; FindOrAdd is the method that reuses one.
        ''' </summary>
        Friend Function AddNew(ByVal sectionName As String) As Section
            Dim ItemGroup As New Section(sectionName) With {.Changed = True}
            Add(ItemGroup)
            Return ItemGroup
        End Function

        Public Function Find(ByVal sectionName As String) As Section
            ' Never returns Nothing. A missing section is created and flagged, so merely looking
            ' one up makes the next Save write it.
            Return FindOrAdd(sectionName, True)
        End Function

        Friend Function FindOrAdd(ByVal sectionName As String, ByVal markChanged As Boolean) As Section
            For Each Group As Section In Me
                If String.Equals(Group.Name, sectionName, StringComparison.OrdinalIgnoreCase) Then Return Group
            Next

            Dim NewSection As New Section(sectionName) With {.Changed = markChanged}
            Add(NewSection)
            Return NewSection
        End Function

        Public Overrides Function ToString() As String
            Dim builder As New StringBuilder()
            For Each Group As Section In Me
                builder.AppendLine("Section: " & Group.Name)
                For Each KeyItem As Section.Key In Group
                    builder.AppendLine(KeyItem.ToString())
                Next
            Next

            Return builder.ToString()
        End Function

        Public Function ToHtml() As String
            Dim builder As New StringBuilder()
            For Each Group As Section In Me
                builder.AppendLine("<p>Section: " & Group.Name & "</p>")
                builder.AppendLine("<table>")
                For Each KeyItem As Section.Key In Group
                    builder.AppendLine("<tr><th>" & KeyItem.Name & "</th><td>" & KeyItem.Value & "</td></tr>")
                Next
                builder.AppendLine("</table>")
            Next

            Return builder.ToString()
        End Function

        Public Class Section
            Inherits List(Of Key)

            ' --- The section's name -------------------------------------------------------------------
            Private ReadOnly _sectionName As String
            ''' <summary>
            ''' Raised for a newly added section and for a removed key; a change to a key's value is
            ''' tracked on the key itself.
            ''' </summary>
            Friend Changed As Boolean = False

            Public Sub New(ByVal sectionName As String)
                _sectionName = sectionName
            End Sub

            Public ReadOnly Property Name() As String
                Get
                    Return _sectionName
                End Get
            End Property

            ' --- Add a key --------------------------------------------------------------------
            Friend Function AddNew(ByVal keyName As String, Optional ByVal value As String = "") As Key
                Dim NewKey As New Key(keyName, value) With {.Changed = True}
                Add(NewKey)
                Return NewKey
            End Function

            Public Function Find(ByVal keyName As String) As Key
                ' A missing key is added with an empty value and flagged, so a lookup alone makes
                ' the next Save write it.
                Dim ExistingKey As Key = FindExisting(keyName)
                If ExistingKey IsNot Nothing Then Return ExistingKey
                Return AddNew(keyName)
            End Function

            Public Function FindExisting(ByVal keyName As String) As Key
                For Each KeyItem As Key In Me
                    If String.Equals(KeyItem.Name, keyName, StringComparison.OrdinalIgnoreCase) Then Return KeyItem
                Next
                Return Nothing
            End Function

            ''' <summary>
            ''' Reading this indexer can change the section: section("Color") adds an empty Color
            ''' key when none exists.
            ''' </summary>
            Default Public ReadOnly Property Item(ByVal keyName As String) As Key
                Get
                    Return Find(keyName)
                End Get
            End Property

            Public Function [Set](ByVal keyName As String, Optional ByVal value As String = "") As Key
                Return SetValue(keyName, value)
            End Function

            ''' <summary>
            ''' markChanged governs only a newly added key. An existing key with a different value
            ''' is flagged through the Value setter regardless. An identical value, compared
            ''' case-sensitively ("On" and "on" differ), leaves the key untouched.
            ''' </summary>
            Friend Function SetValue(ByVal keyName As String, ByVal value As String, Optional ByVal markChanged As Boolean = True) As Key
                Dim ExistingKey As Key = FindExisting(keyName)
                If ExistingKey Is Nothing Then
                    Dim NewKey As New Key(keyName, value) With {.Changed = markChanged}
                    Add(NewKey)
                    Return NewKey
                End If

                If String.Equals(ExistingKey.Value, value, StringComparison.Ordinal) Then Return ExistingKey
                ExistingKey.Value = value
                Return ExistingKey
            End Function

            Public Overrides Function ToString() As String
                Dim builder As New StringBuilder()
                builder.AppendLine("Section: " & Name)
                For Each KeyItem As Key In Me
                    builder.AppendLine(KeyItem.ToString())
                Next
                Return builder.ToString()
            End Function

            ' --- Sub class for the key --------------------------------------------------------------
            Public Class Key

                ' --- Name and value ------------------------------------------------------------
                Private ReadOnly _name As String
                Private _value As String = ""

                Public Sub New(ByVal keyName As String, ByVal value As String)
                    _name = keyName
                    _value = value
                End Sub

                Public ReadOnly Property Name() As String
                    Get
                        Return _name
                    End Get
                End Property

                Public Property Value() As String
                    Get
                        Return _value
                    End Get
                    Set(ByVal value As String)
                        _value = value
                        ' Every assignment flags the key, even one that stores the same text;
                        ' Section.SetValue avoids this by comparing first.
                        Changed = True
                    End Set
                End Property

                ' --- If value was changed then record it --------------------------------------
                Public Changed As Boolean

                ' --- Display the key name and associated value --------------------------------------
                Public Overrides Function ToString() As String
                    ' Uses the same Name=Value form that WriteIni writes to the file.
                    Return Name & "=" & Value
                End Function

            End Class

        End Class
    End Class

End Class
