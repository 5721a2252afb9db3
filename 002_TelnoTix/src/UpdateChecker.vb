Imports System.IO
Imports System.Net.Http
Imports System.Text.Json

''' <summary>
''' Checks, without blocking the window, whether a newer release of a program is listed, and offers to install it.
''' The listing's address is the environment variable TELNOTIX_UPDATE_URL: a "latest release" JSON with
''' tag_name and assets (name, browser_download_url). With no address set there is nothing to check.
''' </summary>
Public Class UpdateChecker

    ''' <summary>The setting that names the release listing.</summary>
    Public Const ListingSetting As String = "TELNOTIX_UPDATE_URL"

    ''' <summary>
    ''' Checks the listing for a release newer than Version; if there is one, asks the user and on Yes downloads
    ''' its installer and starts it. Any failure passes silently.
    ''' </summary>
    ''' <returns>True when a newer release was offered</returns>
    Public Shared Async Function CheckAndInstall(AppName As String, Version As String, Owner As Form) As Task(Of Boolean)
        Dim Listing As String = Environment.GetEnvironmentVariable(ListingSetting)
        If String.IsNullOrWhiteSpace(Listing) Then Return False
        Try
            Using Http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(20)}
                Http.DefaultRequestHeaders.UserAgent.ParseAdd(AppName.Replace(" ", "") & "/" & Version)
                Dim Json As String = Await Http.GetStringAsync(Listing)
                Dim Latest As Version = Nothing, Installer As String = Nothing
                Using Document As JsonDocument = JsonDocument.Parse(Json)
                    Dim Release As JsonElement = Document.RootElement
                    If Not System.Version.TryParse(Release.GetProperty("tag_name").GetString().Trim().TrimStart("v"c, "V"c), Latest) Then Return False
                    Dim Assets As JsonElement
                    If Release.TryGetProperty("assets", Assets) Then
                        For Each Asset As JsonElement In Assets.EnumerateArray()
                            Dim Name As String = Asset.GetProperty("name").GetString()
                            If Name.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) OrElse Name.EndsWith(".msi", StringComparison.OrdinalIgnoreCase) Then
                                Installer = Asset.GetProperty("browser_download_url").GetString()
                                Exit For
                            End If
                        Next
                    End If
                End Using
                Dim Current As Version = Nothing
                If Installer Is Nothing OrElse Not System.Version.TryParse(Version, Current) OrElse Latest <= Current Then Return False

                If MessageBox.Show(Owner, $"{AppName} {Latest} is available; you have {Version}. Install it now?", AppName,
                                   MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                    Dim Target As String = Path.Combine(Path.GetTempPath(), Path.GetFileName(New Uri(Installer).LocalPath))
                    Using Response As HttpResponseMessage = Await Http.GetAsync(Installer)
                        Response.EnsureSuccessStatusCode()
                        Using Download As New FileStream(Target, FileMode.Create, FileAccess.Write)
                            Await Response.Content.CopyToAsync(Download)
                        End Using
                    End Using
                    Process.Start(New ProcessStartInfo(Target) With {.UseShellExecute = True})
                End If
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function

End Class
