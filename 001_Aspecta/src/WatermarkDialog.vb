' Edits a visible and an invisible (txt_Exif) watermark text, each with an enable checkbox. The
' constructor loads four values through SystemRegistry, fills defaults for empty ones and mirrors
' them into the public properties. Text changes re-run UpdateCheckboxStates, and cmd_OK_Click
' copies the controls into the properties and writes the same four keys back.
Imports TelnoTix

Public Class WatermarkDialog

    ' Properties to store settings
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property VisibleEnabled As Boolean = False

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property VisibleText As String = ""

    ''' <summary>
    ''' Hidden keeps the designer from writing these values into generated code; the Invisible pair
    ''' is backed by txt_Exif and chk_EXIF.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property InvisibleEnabled As Boolean = False

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property InvisibleText As String = ""

    Public Sub New()
        InitializeComponent()

        Using registryContext As New SystemRegistry("Aspecta", "Bralatia")

            ' If(..., "") turns a missing value into an empty string, which the checks below treat
            ' as unset.
            Dim Visible As String = If(registryContext.Value("WatermarkVisible"), "")
            Dim Invisible As String = If(registryContext.Value("WatermarkInvisible"), "")
            Dim VisibleEnabled As String = If(registryContext.Value("WatermarkVisibleEnabled"), "")
            Dim InvisibleEnabled As String = If(registryContext.Value("WatermarkInvisibleEnabled"), "")

            ' With nothing stored, the visible text becomes the current year, a space and the
            ' current user name; the invisible text then copies it.
            txt_Visible.Text = If(Visible <> "", Visible, $"{DateTime.Now.Year} {Environment.UserName}")
            txt_Exif.Text = If(Invisible <> "", Invisible, txt_Visible.Text)
            ' Only the exact string "True" checks a box; "False", empty or any other stored value
            ' leaves it unchecked.
            chk_Visible.Checked = (VisibleEnabled = "True")
            chk_EXIF.Checked = (InvisibleEnabled = "True")

            Me.VisibleEnabled = (VisibleEnabled = "True")
            Me.VisibleText = txt_Visible.Text
            Me.InvisibleEnabled = (InvisibleEnabled = "True")
            Me.InvisibleText = txt_Exif.Text

        End Using

        ' Initialer Status der Checkboxen
        UpdateCheckboxStates()
    End Sub

    ''' <summary>
    ''' A checkbox is usable only while its text box has text, and emptying the text also clears the
    ''' tick, so a checked watermark keeps non-empty text.
    ''' </summary>
    Private Sub UpdateCheckboxStates()
        Me.chk_Visible.Enabled = txt_Visible.Text.Length > 0
        Me.chk_EXIF.Enabled = txt_Exif.Text.Length > 0

        If txt_Visible.Text.Length = 0 Then
            chk_Visible.Checked = False
        End If
        If txt_Exif.Text.Length = 0 Then
            chk_EXIF.Checked = False
        End If
    End Sub

    Private Sub chk_Visible_CheckedChanged(sender As Object, e As EventArgs) Handles chk_Visible.CheckedChanged
        ' An unchecked box with text locks its text box; an empty text box stays editable so the
        ' user can type and make the checkbox usable again.
        txt_Visible.Enabled = chk_Visible.Checked OrElse txt_Visible.Text.Length = 0
    End Sub

    Private Sub chk_Invisible_CheckedChanged(sender As Object, e As EventArgs) Handles chk_EXIF.CheckedChanged
        txt_Exif.Enabled = chk_EXIF.Checked OrElse txt_Exif.Text.Length = 0
    End Sub

    Private Sub txt_Visible_TextChanged(sender As Object, e As EventArgs) Handles txt_Visible.TextChanged
        UpdateCheckboxStates()
    End Sub

    Private Sub txt_Invisible_TextChanged(sender As Object, e As EventArgs) Handles txt_Exif.TextChanged
        UpdateCheckboxStates()
    End Sub

    Private Sub cmd_OK_Click(sender As Object, e As EventArgs) Handles cmd_OK.Click
        ' Save settings to properties
        VisibleEnabled = chk_Visible.Checked
        VisibleText = txt_Visible.Text
        InvisibleEnabled = chk_EXIF.Checked
        InvisibleText = txt_Exif.Text

        Using registryContext As New SystemRegistry("Aspecta", "Bralatia")

            registryContext.Value("WatermarkVisible") = txt_Visible.Text
            registryContext.Value("WatermarkInvisible") = txt_Exif.Text
            ' Boolean.ToString writes "True" or "False", the form the constructor compares
            ' against.
            registryContext.Value("WatermarkVisibleEnabled") = chk_Visible.Checked.ToString()
            registryContext.Value("WatermarkInvisibleEnabled") = chk_EXIF.Checked.ToString()

        End Using
    End Sub

End Class
