''' <summary>The EXIF properties of an image, which can be copied onto another image so that a resized copy keeps them.</summary>
Public Class ImageProperties

    Private ReadOnly Picture As Image

    Public Sub New(Picture As Image)
        Me.Picture = Picture
    End Sub

    ''' <summary>
    ''' Sets every property item of this image on the target's image. Where the platform holds no
    ''' property items on the target (libgdiplus refuses them on a new bitmap), they are left out.
    ''' </summary>
    Public Sub CloneTo(Target As ImageProperties)
        Try
            For Each Item As Imaging.PropertyItem In Picture.PropertyItems
                Target.Picture.SetPropertyItem(Item)
            Next
        Catch ex As NotSupportedException
        End Try
    End Sub

End Class
