<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ListBuilder
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        lbl_Available = New Label()
        lbl_Chosen = New Label()
        lst_Available = New ListBox()
        lst_Chosen = New ListBox()
        cmd_MoveRight = New Button()
        cmd_MoveLeft = New Button()
        cmd_MoveUp = New Button()
        cmd_MoveDown = New Button()
        txt_Custom = New TextBox()
        cmd_Add = New Button()

        SuspendLayout()

        ' --- Layout constants ---
        Const LstW As Integer = 270
        Const LstH As Integer = 95
        Const BtnW As Integer = 30
        Const BtnH As Integer = 24
        Const BtnSpace As Integer = 2

        Const MidX As Integer = LstW + 6
        Const LstRightX As Integer = MidX + BtnW * 2 + BtnSpace + 6
        Const LabelY As Integer = 0
        Const ListY As Integer = 16
        Const MidBtnY As Integer = ListY + 14
        Const UpDownY As Integer = MidBtnY + BtnH + BtnSpace
        Const AddY As Integer = ListY + LstH + 4
        Const ClientW As Integer = LstRightX + LstW

        ' --- Labels ---
        lbl_Available.AutoSize = True
        lbl_Available.Location = New Point(0, LabelY)
        lbl_Available.Text = "Available:"

        lbl_Chosen.AutoSize = True
        lbl_Chosen.Location = New Point(LstRightX, LabelY)
        lbl_Chosen.Text = "Chosen:"

        ' --- Available ---
        lst_Available.Location = New Point(0, ListY)
        lst_Available.Size = New Size(LstW, LstH)
        lst_Available.Sorted = True
        lst_Available.IntegralHeight = False
        lst_Available.AllowDrop = True

        ' --- Chosen ---
        lst_Chosen.Location = New Point(LstRightX, ListY)
        lst_Chosen.Size = New Size(LstW, LstH)
        lst_Chosen.IntegralHeight = False
        lst_Chosen.AllowDrop = True

        ' --- Middle column buttons (> | <, ▲ | ▼) ---
        cmd_MoveRight.Location = New Point(MidX, MidBtnY)
        cmd_MoveRight.Size = New Size(BtnW, BtnH)
        cmd_MoveRight.Text = ">"
        cmd_MoveRight.Font = New Font("Segoe UI", 9F, FontStyle.Bold)

        cmd_MoveLeft.Location = New Point(MidX + BtnW + BtnSpace, MidBtnY)
        cmd_MoveLeft.Size = New Size(BtnW, BtnH)
        cmd_MoveLeft.Text = "<"
        cmd_MoveLeft.Font = New Font("Segoe UI", 9F, FontStyle.Bold)

        cmd_MoveUp.Location = New Point(MidX, UpDownY)
        cmd_MoveUp.Size = New Size(BtnW, BtnH)
        cmd_MoveUp.Font = New Font("Segoe UI", 9F, FontStyle.Bold)
        cmd_MoveUp.Text = "▲"


        cmd_MoveDown.Location = New Point(MidX + BtnW + BtnSpace, UpDownY)
        cmd_MoveDown.Size = New Size(BtnW, BtnH)
        cmd_MoveDown.Font = New Font("Segoe UI", 9F, FontStyle.Bold)
        cmd_MoveDown.Text = "▼"

        ' --- Custom input + Add ---
        txt_Custom.Location = New Point(0, AddY)
        txt_Custom.Size = New Size(ClientW - 60, 23)

        cmd_Add.Location = New Point(ClientW - 55, AddY - 1)
        cmd_Add.Size = New Size(55, 25)
        cmd_Add.Text = "Add"

        ' --- UserControl ---
        Controls.Add(lbl_Available)
        Controls.Add(lbl_Chosen)
        Controls.Add(lst_Available)
        Controls.Add(lst_Chosen)
        Controls.Add(cmd_MoveRight)
        Controls.Add(cmd_MoveLeft)
        Controls.Add(cmd_MoveUp)
        Controls.Add(cmd_MoveDown)
        Controls.Add(txt_Custom)
        Controls.Add(cmd_Add)
        Size = New Size(ClientW, AddY + 26)

        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lbl_Available As Label
    Friend WithEvents lbl_Chosen As Label
    Friend WithEvents lst_Available As ListBox
    Friend WithEvents lst_Chosen As ListBox
    Friend WithEvents cmd_MoveRight As Button
    Friend WithEvents cmd_MoveLeft As Button
    Friend WithEvents cmd_MoveUp As Button
    Friend WithEvents cmd_MoveDown As Button
    Friend WithEvents txt_Custom As TextBox
    Friend WithEvents cmd_Add As Button

End Class
