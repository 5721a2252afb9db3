Imports System.Drawing
Imports System.Windows.Forms

#Disable Warning CA1416
''' <summary>A small centred dialog that converts one picture to another kind: pick the kind, choose a
''' target file, set the quality when there is one, and decide whether the picture's camera/date/location
''' information is dropped. <see cref="Ask"/> shows it and returns what was chosen, or nothing when it
''' was cancelled; the convert itself stays with the caller.</summary>
<System.ComponentModel.DesignerCategory("Code")>
Partial Public Class ConvertDialog
    Inherits Form

#Region "The constructors"

    Private ReadOnly Source As String
    Private NameFollows As Boolean = True ' changes with the kind until the user picks a file of their own

    ''' <summary>
    ''' Private, so only Ask builds the dialog, and Source is fixed for that one showing.
    ''' </summary>
    Private Sub New(NewSource As String)
        Source = NewSource
        Text = "Convert " & IO.Path.GetFileName(Source)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(560, 210)
        AcceptButton = Go
        CancelButton = Leave

        Dim Grid As New TableLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(12), .ColumnCount = 3, .RowCount = 5}
        Grid.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        Grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Grid.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))

        For Each One As PictureConvert.Kind In PictureConvert.Kinds
            Kinds.Items.Add(One)
        Next
        Kinds.DisplayMember = "Caption"
        Dim Now = PictureConvert.KindOf(Source)
        ' When the source's own kind is not recognised, the first kind in the list is preselected.
        Kinds.SelectedItem = If(Now, PictureConvert.Kinds(0))

        Grid.Controls.Add(New Label With {.Text = "Kind:", .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, 0)
        Grid.Controls.Add(Kinds, 1, 0)

        Dim QualityLine As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0)}
        QualityLine.Controls.Add(Quality)
        QualityLine.Controls.Add(QualityNote)
        QualityNote.Margin = New Padding(8, 6, 0, 0)
        Grid.Controls.Add(New Label With {.Text = "Quality:", .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, 1)
        Grid.Controls.Add(QualityLine, 1, 1)

        Grid.Controls.Add(Stripped, 1, 2)

        Grid.Controls.Add(New Label With {.Text = "Save as:", .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, 3)
        Where.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        Grid.Controls.Add(Where, 1, 3)
        Grid.Controls.Add(Browse, 2, 3)

        Dim Buttons As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft, .AutoSize = True, .Anchor = AnchorStyles.Right}
        Buttons.Controls.Add(Leave)
        Buttons.Controls.Add(Go)
        Grid.Controls.Add(Buttons, 1, 4)
        Grid.SetColumnSpan(Buttons, 2)

        Controls.Add(Grid)

        AddHandler Kinds.SelectedIndexChanged, Sub() KindChanged()
        ' Only edits made while the box has focus stop the name from following the kind. Text set
        ' from code while focus is elsewhere leaves NameFollows as it is.
        AddHandler Where.TextChanged, Sub() If Where.Focused Then NameFollows = False
        AddHandler Browse.Click, Sub() Browsed()
        ' Run once by hand, because the selection above was made before the handler was attached.
        ' This makes the quality state, the note and the suggested name match the preselected
        ' kind.
        KindChanged()
    End Sub

#End Region

#Region "The chosen kind"

    Private ReadOnly Property Chosen As PictureConvert.Kind
        Get
            Return TryCast(Kinds.SelectedItem, PictureConvert.Kind)
        End Get
    End Property

    Private Sub KindChanged()
        Dim One As PictureConvert.Kind = Chosen
        If One Is Nothing Then Exit Sub
        Quality.Enabled = One.Lossy
        QualityNote.Text = If(One.Lossy, "10 smallest, 100 best", One.Caption & " loses nothing; quality does not apply")
        ' Replaces the box's text only while the name still follows the kind. Once the user has
        ' typed or browsed, their name stays.
        If NameFollows Then Where.Text = PictureConvert.Beside(Source, One)
    End Sub

    Private Sub Browsed()
        ' An empty or illegal name in the box leaves the dialog at its own folder and name.
        Dim Folder As String = "", FileName As String = ""
        Try : Folder = IO.Path.GetDirectoryName(Where.Text) : FileName = IO.Path.GetFileName(Where.Text) : Catch ex As Exception : End Try
        Using Picked As New SaveFileDialog With {
        .Title = "Convert to", .InitialDirectory = Folder,
        .FileName = FileName,
        .Filter = String.Join("|", PictureConvert.Kinds.Select(Function(K) K.Caption & " (*" & K.Extension & ")|*" & K.Extension)),
        .OverwritePrompt = False} ' the overwrite is asked once, by OnFormClosing
            Dim One As PictureConvert.Kind = Chosen
            ' FilterIndex counts from 1, and the filter was built from the same list in the same
            ' order.
            If One IsNot Nothing Then Picked.FilterIndex = PictureConvert.Kinds.IndexOf(One) + 1
            If Picked.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            NameFollows = False ' a file of their own choosing; the name is theirs now
            Where.Text = Picked.FileName
            ' A file with a recognised extension switches the kind to match; an unrecognised one
            ' keeps the current kind. NameFollows is already false, so the switch leaves the
            ' chosen name alone.
            Dim FromName As PictureConvert.Kind = PictureConvert.KindOf(Picked.FileName)
            If FromName IsNot Nothing Then Kinds.SelectedItem = FromName
        End Using
    End Sub

#End Region

#Region "Showing it"

    ' on OK, no kind or an empty file keeps the dialog open; a file whose extension does not name
    ' the chosen kind gets that kind's extension, and a file that would be replaced is confirmed first
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        ' Cancel and closing from the title bar skip all checks.
        If DialogResult <> DialogResult.OK Then Exit Sub
        Dim One As PictureConvert.Kind = Chosen, Target As String = Where.Text.Trim
        ' Setting e.Cancel keeps the dialog open so the user can correct the choice.
        If One Is Nothing OrElse Target = "" Then e.Cancel = True : Exit Sub
        ' With a kind whose extension is .png, "photo", "photo.txt" or "photo.jpg" becomes "photo.png".
        If PictureConvert.KindOf(Target) IsNot One Then Target = IO.Path.ChangeExtension(Target, One.Extension) ' a name without the chosen kind
        ' A target equal to the source, ignoring case, is not confirmed. No is the default button,
        ' so pressing Enter does not overwrite.
        If IO.File.Exists(Target) AndAlso Not String.Equals(Target, Source, StringComparison.OrdinalIgnoreCase) AndAlso
        MessageBox.Show(Me, IO.Path.GetFileName(Target) & " already exists." & vbCrLf & vbCrLf & "Overwrite it?", "Convert",
        MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            e.Cancel = True
            Exit Sub
        End If
        ' The adjusted name goes back into the box, because Ask reads the target from there.
        Where.Text = Target
    End Sub


    ''' <summary>Shows the dialog for <paramref name="Source"/>; the choice it made, or nothing when the
    ''' user let it go.</summary>
    Public Shared Function Ask(Owner As IWin32Window, Source As String) As Choice
        Using Dialog As New ConvertDialog(Source)
            If Dialog.ShowDialog(Owner) <> DialogResult.OK Then Return Nothing
            ' Quality is returned even for a lossless kind, whose box was disabled but still holds
            ' its last value.
            Return New Choice With {.Target = Dialog.Where.Text, .Quality = CInt(Dialog.Quality.Value), .Strip = Dialog.Stripped.Checked}
        End Using
    End Function

    ''' <summary>What the user asked for: the file to write, the quality if there is one, and whether
    ''' the picture's information is dropped.</summary>
    Public NotInheritable Class Choice
        Public Target As String
        Public Quality As Integer
        Public Strip As Boolean
    End Class

#End Region

End Class
#Enable Warning CA1416
