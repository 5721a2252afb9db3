Imports System.ComponentModel

''' <summary>A plain About dialog: the logo, the program's name and version, the copyright, what powers it, and an OK button.</summary>
<DesignerCategory("Code")>
Public Class AboutBox
    Inherits Form

    Public Property AppName As String = ""
    Public Property AppVersion As String = ""
    Public Property Copyright As String = ""
    Public Property PoweredBy As String = ""
    ''' <summary>The logo's file; one that doesn't exist is left out.</summary>
    Public Property LogoPath As String = ""
    Public Property BackgroundColor As Color = Color.White

    Private ReadOnly Logo As New PictureBox With {.SizeMode = PictureBoxSizeMode.Zoom, .Dock = DockStyle.Top, .Height = 128, .Visible = False}
    Private ReadOnly Lines As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
    Private ReadOnly OK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom, .Height = 30}

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(360, 300)
        Controls.Add(Lines)
        Controls.Add(Logo)
        Controls.Add(OK)
        AcceptButton = OK
        CancelButton = OK
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        Text = "About " & AppName
        BackColor = BackgroundColor
        Lines.Text = String.Join(vbCrLf & vbCrLf, {AppName, AppVersion, Copyright, PoweredBy}.Where(Function(Line) Not String.IsNullOrEmpty(Line)))
        If Not String.IsNullOrEmpty(LogoPath) AndAlso IO.File.Exists(LogoPath) Then
            Try
                Logo.Image = Image.FromFile(LogoPath)
                Logo.Visible = True
            Catch
                ' A logo that can't be read is left out too.
            End Try
        End If
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso Logo.Image IsNot Nothing Then Logo.Image.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
