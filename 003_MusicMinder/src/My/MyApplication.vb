Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            ' Frame's default instance becomes the form the application framework shows first.
            Me.MainForm = Global.Music_Minder.Frame
        End Sub
    End Class
End Namespace
