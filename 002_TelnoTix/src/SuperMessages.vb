' Wraps standard dialogs behind short calls with defaults: a yes/no question, a plain message, a
' text prompt and a modal about window owned by a given form.
Imports System.Windows.Forms

Public Module SuperMessages

    Public Function AskBox(Text As String, Optional Title As String = "", Optional IconChoice As MessageBoxIcon = MessageBoxIcon.Question) As Boolean

        ' Button2 makes No the default, so pressing Enter answers No, and only Yes returns True.
        AskBox = MessageBox.Show(Text, Title, MessageBoxButtons.YesNo, IconChoice, MessageBoxDefaultButton.Button2) = DialogResult.Yes

    End Function

    Public Sub MsgBox(Text As String, Optional Title As String = "", Optional Buttons As MessageBoxButtons = MessageBoxButtons.OK, Optional IconChoice As MessageBoxIcon = MessageBoxIcon.Information)

        MessageBox.Show(Text, Title, Buttons, IconChoice)

    End Sub

    Public Function InputBox(Text As String, Optional Title As String = "", Optional Buttons As MessageBoxButtons = MessageBoxButtons.OKCancel, Optional DefaultResponse As String = "") As String

        ' Returns an empty string when the user cancels.
        InputBox = Microsoft.VisualBasic.Interaction.InputBox(Text, Title, DefaultResponse)

    End Function

    Public Function AboutBox(Owner As Form, AppName As String, AppVersion As String, Optional Copyright As String = "A TelnoTix-using application", Optional PoweredBy As String = "", Optional LogoPath As String = "", Optional BackgroundColor As System.Drawing.Color = Nothing) As System.Windows.Forms.DialogResult

        ' A Color compared with Nothing matches its default value, so an omitted colour becomes
        ' white.
        If BackgroundColor = Nothing Then BackgroundColor = Color.White

        Using _AboutBox As New AboutBox With {.AppName = AppName, .AppVersion = AppVersion, .Copyright = Copyright, .PoweredBy = PoweredBy, .LogoPath = LogoPath, .BackgroundColor = BackgroundColor}
            ' Any failure while reading the owner's icon is swallowed, so the dialog still opens.
            Try
                _AboutBox.Icon = Owner.Icon
            Catch
                'Do nothing
            End Try
            AboutBox = _AboutBox.ShowDialog(Owner)
        End Using

    End Function

End Module
