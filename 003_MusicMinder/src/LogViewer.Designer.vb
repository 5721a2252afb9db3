Partial Class LogViewer
    Inherits Form

    Private ReadOnly LogText As New TextBox
    Private ReadOnly CopyButton As New Button
    Private ReadOnly CloseButton As New Button
    Private ReadOnly PathLabel As New Label

End Class
