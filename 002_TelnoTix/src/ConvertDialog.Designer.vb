Imports System.Drawing
Imports System.Windows.Forms

#Disable Warning CA1416
Partial Public Class ConvertDialog
    Inherits Form

    Private ReadOnly Kinds As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
    Private ReadOnly Quality As New NumericUpDown With {.Minimum = 10, .Maximum = 100, .Value = 90, .Width = 70}
    Private ReadOnly QualityNote As New Label With {.AutoSize = True, .ForeColor = SystemColors.GrayText}
    Private ReadOnly Stripped As New CheckBox With {.Text = "Drop the metadata (camera, date, location)", .AutoSize = True}
    Private ReadOnly Where As New TextBox With {.Width = 360}
    Private ReadOnly Browse As New Button With {.Text = "Browse...", .AutoSize = True}
    Private ReadOnly Go As New Button With {.Text = "Convert", .DialogResult = DialogResult.OK, .AutoSize = True}
    Private ReadOnly Leave As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .AutoSize = True}

End Class
#Enable Warning CA1416
