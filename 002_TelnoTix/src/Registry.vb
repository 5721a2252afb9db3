Imports System.Globalization
Imports System.ComponentModel
Imports System.Drawing
Imports Microsoft.Win32
''' <summary>SystemRegistry is a class to simplify access to values stored in the Windows Registry.
''' Each instance of this class can store data for only a single "company" and a single "application",
''' corresponding with a single tree in the registry. </summary>
Public Class SystemRegistry
    Implements IDisposable
    ' --- Fields ---
    Private ReadOnly BaseKey As RegistryKey         ' the HKEY to use (current user's Software key)

    ''' <summary>
    ''' Stays Nothing when no company name is given. The app key then sits directly under
    ''' Software, and DeleteApp relies on that.
    ''' </summary>
    Private CompanyKey As RegistryKey              ' the key into our "company" sub tree
    Private AppKey As RegistryKey                   ' the key into our "application" sub tree

    Private ReadOnly _appName As String
    Private ReadOnly _companyName As String

    ' Constructor:
    Public Sub New(Optional ByVal MyApplication As String = "", Optional ByVal MyCompany As String = "Zenratro")
        ' Opened writable because creating and deleting subkeys below needs write access.
        BaseKey = Registry.CurrentUser.OpenSubKey("Software", True)

        ' With no name given, the key is named after the entry assembly, or the process name
        ' if that is missing.
        If String.IsNullOrEmpty(MyApplication) Then MyApplication = DetectAppName()

        _appName = MyApplication
        _companyName = MyCompany

        Dim openKey As RegistryKey = BaseKey
        If Not String.IsNullOrEmpty(MyCompany) Then
            CompanyKey = openKey.CreateSubKey(MyCompany, True)
            openKey = CompanyKey
        End If
        ' CreateSubKey opens an existing key, so constructing never loses stored values.
        AppKey = openKey.CreateSubKey(MyApplication, True)
    End Sub

    ''' <summary>Gets or sets a value in the app key of the registry.</summary>
    ''' <param name="KeyName">the name of the key</param>
    Default Public Property Value(ByVal KeyName As String) As String
        Get
            ' A missing value reads as an empty string, never Nothing. A non-string value is
            ' returned in its ToString form.
            Return AppKey.GetValue(KeyName)?.ToString() & ""
        End Get
        Set
            If String.IsNullOrEmpty(KeyName) Then Throw New ArgumentException("Key name cannot be empty.")

            AppKey.SetValue(KeyName, Value)
            ' Note: for REG_EXPAND_SZ values, use AppKey.SetValue(KeyName,sValue,RegistryValueKind.ExpandString)
        End Set
    End Property

    Public Function IntValue(ByVal KeyName As String, Optional ByVal DefaultValue As Integer = 0) As Integer
        Dim StringValue As String = Value(KeyName)
        Dim IntegerValue As Integer

        ' Invariant culture makes stored numbers read the same in any locale. Missing or
        ' unparsable text gives DefaultValue.
        If Integer.TryParse(StringValue, NumberStyles.Integer, CultureInfo.InvariantCulture, IntegerValue) Then
            Return IntegerValue
        Else
            Return DefaultValue
        End If
    End Function

    Public Function BoolValue(ByVal KeyName As String, Optional ByVal DefaultValue As Boolean = False) As Boolean
        Dim StringValue As String = Value(KeyName)
        ' Case-insensitive, so the "True" and "False" written by SetValue read back correctly.
        ' Any other text gives DefaultValue.
        Select Case StringValue.ToLowerInvariant()
            Case "true", "yes", "1" : Return True
            Case "false", "no", "0" : Return False
            Case Else : Return DefaultValue
        End Select
    End Function

    Public Function ColorValue(ByVal KeyName As String, ByVal DefaultValue As Color) As Color
        Dim StringValue As String = Value(KeyName)
        If String.IsNullOrEmpty(StringValue) Then Return DefaultValue
        Try
            ' Reads the forms ToHtml writes, a color name or #RRGGBB, so alpha is not kept.
            Return ColorTranslator.FromHtml(StringValue)
        Catch ex As Exception
            Return DefaultValue
        End Try
    End Function

    Public Function FontValue(ByVal KeyName As String, ByVal DefaultValue As Font) As Font
        Dim StringValue As String = Value(KeyName)
        If String.IsNullOrEmpty(StringValue) Then Return DefaultValue
        Try
            ' The invariant form keeps the size's decimal separator independent of the user's
            ' locale.
            Return CType(New FontConverter().ConvertFromInvariantString(StringValue), Font)
        Catch ex As Exception
            Return DefaultValue
        End Try
    End Function

    ' --- Variant functions ---
    Public Sub SetValue(ByVal KeyName As String, ByVal Setting As Integer)
        Value(KeyName) = Setting.ToString(CultureInfo.InvariantCulture)
    End Sub

    Public Sub SetValue(ByVal KeyName As String, ByVal Setting As Boolean)
        Value(KeyName) = If(Setting, "True", "False")
    End Sub

    Public Sub SetValue(ByVal KeyName As String, ByVal Setting As Color)
        Value(KeyName) = ColorTranslator.ToHtml(Setting)
    End Sub

    Public Sub SetValue(ByVal KeyName As String, ByVal Setting As Font)
        Value(KeyName) = New FontConverter().ConvertToInvariantString(Setting)
    End Sub

    Public Sub DeleteValue(ByVal KeyName As String)
        ' Checked first because RegistryKey.DeleteValue throws when the value is absent.
        If AppKey.GetValue(KeyName) IsNot Nothing Then AppKey.DeleteValue(KeyName)
    End Sub

    Public Sub DeleteApp()
        Dim ParentKey As RegistryKey = If(CompanyKey, BaseKey)
        ' False means no error if the key is already gone. This is not the tree delete, so it
        ' fails if the app key has subkeys.
        ParentKey.DeleteSubKey(_appName, False)
    End Sub

    Public Sub DeleteCompany()
        ' Removes the whole company tree, every application under it included. Does nothing
        ' when the instance was built without a company.
        If Not String.IsNullOrEmpty(_companyName) Then BaseKey.DeleteSubKeyTree(_companyName, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' On Windows the keys are closed after this, and further reads or writes through this
        ' instance throw. Under Mono closing a key closes it for every other open handle on it,
        ' so there the keys are only flushed to disk, and other instances on the key keep working.
        For Each Key In {AppKey, CompanyKey, BaseKey}
            If Type.GetType("Mono.Runtime") Is Nothing Then Key?.Close() Else Key?.Flush()
        Next
    End Sub

    Private Shared Function DetectAppName() As String
        Dim AppName As String = System.Reflection.Assembly.GetEntryAssembly()?.GetName().Name
        ' GetEntryAssembly can return Nothing, for example when called from unmanaged code.
        If String.IsNullOrEmpty(AppName) Then AppName = Process.GetCurrentProcess().ProcessName

        Return AppName
    End Function
End Class
