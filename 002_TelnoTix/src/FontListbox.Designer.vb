<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FontListbox
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        lst_Fonts = New ListBox()
        SuspendLayout()
        ' 
        ' lst_Fonts
        ' 
        lst_Fonts.BorderStyle = BorderStyle.None
        lst_Fonts.Dock = DockStyle.Fill
        lst_Fonts.DrawMode = DrawMode.OwnerDrawVariable
        lst_Fonts.FormattingEnabled = True
        lst_Fonts.IntegralHeight = False
        lst_Fonts.ItemHeight = 32
        lst_Fonts.Location = New Point(0, 0)
        lst_Fonts.Name = "lst_Fonts"
        lst_Fonts.Size = New Size(150, 150)
        lst_Fonts.TabIndex = 0
        ' 
        ' FontListbox
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        Controls.Add(lst_Fonts)
        Name = "FontListbox"
        ResumeLayout(False)
    End Sub

    Friend WithEvents lst_Fonts As ListBox
End Class
