<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WatermarkDialog
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.chk_Visible = New System.Windows.Forms.CheckBox()
        Me.txt_Visible = New System.Windows.Forms.TextBox()
        Me.chk_EXIF = New System.Windows.Forms.CheckBox()
        Me.txt_Exif = New System.Windows.Forms.TextBox()
        Me.cmd_OK = New System.Windows.Forms.Button()
        Me.cmd_Cancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'chk_Visible
        '
        Me.chk_Visible.AutoSize = True
        Me.chk_Visible.Enabled = False
        Me.chk_Visible.Location = New System.Drawing.Point(12, 20)
        Me.chk_Visible.Name = "chk_Visible"
        Me.chk_Visible.Size = New System.Drawing.Size(63, 19)
        Me.chk_Visible.TabIndex = 0
        Me.chk_Visible.Text = "Visible:"
        '
        'txt_Visible
        '
        Me.txt_Visible.Location = New System.Drawing.Point(140, 18)
        Me.txt_Visible.Name = "txt_Visible"
        Me.txt_Visible.Size = New System.Drawing.Size(260, 23)
        Me.txt_Visible.TabIndex = 1
        '
        'chk_EXIF
        '
        Me.chk_EXIF.AutoSize = True
        Me.chk_EXIF.Enabled = False
        Me.chk_EXIF.Location = New System.Drawing.Point(12, 60)
        Me.chk_EXIF.Name = "chk_EXIF"
        Me.chk_EXIF.Size = New System.Drawing.Size(81, 19)
        Me.chk_EXIF.TabIndex = 2
        Me.chk_EXIF.Text = "EXIF (Tag):"
        '
        'txt_Exif
        '
        Me.txt_Exif.Location = New System.Drawing.Point(140, 58)
        Me.txt_Exif.Name = "txt_Exif"
        Me.txt_Exif.Size = New System.Drawing.Size(260, 23)
        Me.txt_Exif.TabIndex = 3
        '
        'cmd_OK
        '
        Me.cmd_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmd_OK.Location = New System.Drawing.Point(240, 110)
        Me.cmd_OK.Name = "cmd_OK"
        Me.cmd_OK.Size = New System.Drawing.Size(80, 30)
        Me.cmd_OK.TabIndex = 4
        Me.cmd_OK.Text = "OK"
        '
        'cmd_Cancel
        '
        Me.cmd_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmd_Cancel.Location = New System.Drawing.Point(330, 110)
        Me.cmd_Cancel.Name = "cmd_Cancel"
        Me.cmd_Cancel.Size = New System.Drawing.Size(80, 30)
        Me.cmd_Cancel.TabIndex = 5
        Me.cmd_Cancel.Text = "Cancel"
        '
        'WatermarkDialog
        '
        Me.AcceptButton = Me.cmd_OK
        Me.CancelButton = Me.cmd_Cancel
        Me.ClientSize = New System.Drawing.Size(420, 160)
        Me.Controls.Add(Me.chk_Visible)
        Me.Controls.Add(Me.txt_Visible)
        Me.Controls.Add(Me.chk_EXIF)
        Me.Controls.Add(Me.txt_Exif)
        Me.Controls.Add(Me.cmd_OK)
        Me.Controls.Add(Me.cmd_Cancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "WatermarkDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Watermark Settings"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents chk_Visible As CheckBox
    Friend WithEvents txt_Visible As TextBox
    Friend WithEvents chk_EXIF As CheckBox
    Friend WithEvents txt_Exif As TextBox
    Friend WithEvents cmd_OK As Button
    Friend WithEvents cmd_Cancel As Button
End Class
