Partial Public Class FoldSection
    Inherits System.Windows.Forms.Panel

    Private ReadOnly Band As New FoldHeader
    Private ReadOnly Inside As New System.Windows.Forms.Panel

End Class
