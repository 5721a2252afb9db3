''' <summary>
''' Paints the part of the desktop wallpaper that lies behind a control, darkened by a tint, so that
''' the control looks like glass. The wallpaper is the file named in HKCU\Control Panel\Desktop\Wallpaper;
''' where there is none, the parent's back colour is painted, tinted.
''' </summary>
Public Module WallpaperBackground

    Private Wallpaper As Image
    Private WallpaperPath As String

    ''' <param name="Tint">How much darker, 0 (not at all) to 100 (black).</param>
    Public Sub Paint(Target As Control, e As PaintEventArgs, Tint As Integer)
        Dim Shade As Integer = CInt(Math.Max(0, Math.Min(100, Tint)) * 2.55)
        Dim Picture As Image = Current()
        If Picture Is Nothing Then
            Using Back As New SolidBrush(If(Target.Parent, Target).BackColor)
                e.Graphics.FillRectangle(Back, Target.ClientRectangle)
            End Using
        Else
            ' The wallpaper is stretched over the primary screen, and the part behind the control is drawn.
            Dim Screen As Rectangle = System.Windows.Forms.Screen.PrimaryScreen.Bounds
            Dim OnScreen As Point = Target.PointToScreen(Point.Empty)
            Dim ScaleX As Double = Picture.Width / Screen.Width, ScaleY As Double = Picture.Height / Screen.Height
            e.Graphics.DrawImage(Picture, Target.ClientRectangle,
                                 CSng((OnScreen.X - Screen.X) * ScaleX), CSng((OnScreen.Y - Screen.Y) * ScaleY),
                                 CSng(Target.Width * ScaleX), CSng(Target.Height * ScaleY), GraphicsUnit.Pixel)
        End If
        Using Dark As New SolidBrush(Color.FromArgb(Shade, Color.Black))
            e.Graphics.FillRectangle(Dark, Target.ClientRectangle)
        End Using
    End Sub

    ''' <summary>The wallpaper the registry names, loaded once for each file; Nothing where there is none.</summary>
    Private Function Current() As Image
        Try
            Dim Named As String = TryCast(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Control Panel\Desktop", "Wallpaper", ""), String)
            If String.IsNullOrEmpty(Named) OrElse Not IO.File.Exists(Named) Then Return Nothing
            If Named <> WallpaperPath Then
                Wallpaper?.Dispose()
                Wallpaper = New Bitmap(New IO.MemoryStream(IO.File.ReadAllBytes(Named)))
                WallpaperPath = Named
            End If
            Return Wallpaper
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Module
