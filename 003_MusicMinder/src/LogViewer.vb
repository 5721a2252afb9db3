''' <summary>
''' Shows a log file read-only in a resizable dialog centred on its owner, with the path on top, the
''' text in a fixed-width box and buttons to copy everything or close. The constructor lays out and
''' anchors the controls, then reads the file once.
''' </summary>
Public Class LogViewer


    Public Sub New(LogPath As String, Owner As Form)
        Text = "Log — " & IO.Path.GetFileNameWithoutExtension(LogPath)
        ' If Owner is Nothing or its icon can't be read, the error is swallowed and the default
        ' icon stays.
        Try
            Icon = Owner.Icon
        Catch
        End Try
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(900, 560)
        MinimumSize = New Size(520, 300)
        ShowInTaskbar = False

        With PathLabel
            .Text = LogPath
            .AutoEllipsis = True
            .ForeColor = SystemColors.GrayText
            .Location = New Point(12, 12)
            .Size = New Size(ClientSize.Width - 24, 18)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        End With

        With LogText
            .Multiline = True
            .ReadOnly = True
            .ScrollBars = ScrollBars.Both
            .WordWrap = False
            .Font = New Font("Consolas", 9.5!)
            .BackColor = SystemColors.Window
            .Location = New Point(12, 36)
            ' Leaves 52 pixels below for the buttons: with a 560 client height the box is 472 tall
            ' and ends at 508, and the buttons sit at 520.
            .Size = New Size(ClientSize.Width - 24, ClientSize.Height - 36 - 52)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            .HideSelection = False
        End With

        With CopyButton
            .Text = "Copy all"
            .Size = New Size(100, 28)
            .Location = New Point(12, ClientSize.Height - 40)
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        End With
        AddHandler CopyButton.Click, AddressOf OnCopy

        With CloseButton
            .Text = "Close"
            .Size = New Size(100, 28)
            .Location = New Point(ClientSize.Width - 112, ClientSize.Height - 40)
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            .DialogResult = DialogResult.Cancel
        End With
        ' Esc or the Close button returns Cancel, which closes the form when shown modally.
        CancelButton = CloseButton

        Controls.AddRange({PathLabel, LogText, CopyButton, CloseButton})

        Try
            LogText.Text = IO.File.ReadAllText(LogPath)
        Catch ex As Exception
            ' A read failure is shown in the box instead of being thrown, so the dialog still
            ' opens.
            LogText.Text = "The log could not be read: " & ex.Message
        End Try
        ' Moves the caret to the end so the latest entries are in view.
        LogText.SelectionStart = LogText.TextLength
        LogText.ScrollToCaret()
    End Sub

    Private Sub OnCopy()
        ' Skipped when empty because Clipboard.SetText rejects an empty string.
        If LogText.TextLength > 0 Then Clipboard.SetText(LogText.Text)
    End Sub

End Class
