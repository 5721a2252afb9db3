Partial Public Class FoldBox
    Inherits System.Windows.Forms.UserControl

    Private ReadOnly Column As New System.Windows.Forms.FlowLayoutPanel

End Class
