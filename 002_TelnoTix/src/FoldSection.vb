''' <summary> 
''' One collapsible section of a FoldBox: a FoldHeader band across the top and, 
''' under it, a Body panel that holds whatever the section is really about (Caption is
''' the header's words; Open whether the body shows). The section's height is
''' HeaderHeight for the band, plus, while open, BodyHeight or (AutoHeight) as far
''' down as the body's visible controls reach.
''' </summary>
<System.ComponentModel.DesignerCategory("Code")>
Partial Public Class FoldSection
    Inherits System.Windows.Forms.Panel

#Region "The constructors"

    Public Sub New(NewCaption As String)
        ' Double buffering keeps the section from flickering while it resizes.
        SetStyle(System.Windows.Forms.ControlStyles.OptimizedDoubleBuffer Or System.Windows.Forms.ControlStyles.AllPaintingInWmPaint, True)

        With Inside
            .Dock = System.Windows.Forms.DockStyle.Fill
            ' Transparent so the section's own back colour shows behind the body.
            .BackColor = System.Drawing.Color.Transparent
            .Padding = New System.Windows.Forms.Padding(10, 6, 10, 8)
        End With

        With Band
            .Dock = System.Windows.Forms.DockStyle.Top
            .Height = _HeaderHeight
            .Caption = NewCaption
        End With
        ' Goes through the Open property, so Toggled fires and the FoldBox hears of it.
        AddHandler Band.Clicked, Sub() Open = Not Open
        ' Adding or removing a body control re-measures the section.
        AddHandler Inside.ControlAdded, Sub() Relayout()
        AddHandler Inside.ControlRemoved, Sub() Relayout()

        ' The Fill body is added before the Top band, so the band docks first and the body takes
        ' only what is left beneath it.
        Controls.Add(Inside)
        Controls.Add(Band)
        BackColor = System.Drawing.SystemColors.Control
    End Sub

#End Region

#Region "Sections data"

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Body As System.Windows.Forms.Panel
        Get
            Return Inside
        End Get
    End Property

    <System.ComponentModel.DefaultValue("")>
    Public Property Caption As String
        Get
            Return Band.Caption
        End Get
        Set(value As String)
            Band.Caption = value
        End Set
    End Property

    Private _Open As Boolean = True

    <System.ComponentModel.DefaultValue(True)>
    Public Property Open As Boolean
        Get
            Return _Open
        End Get
        Set(value As Boolean)
            ' No event and no relayout when the state is unchanged.
            If _Open = value Then Exit Property
            SetOpenQuietly(value)
            RaiseEvent Toggled(Me, EventArgs.Empty)
        End Set
    End Property

    ' the state flipping without the event: what FoldBox's OpenOnly does so it 
    ' can raise one event for a whole run of toggles instead of one apiece
    Friend Sub SetOpenQuietly(Value As Boolean)
        _Open = Value
        ' Hiding the body also stops it being clicked or tabbed into while closed.
        Inside.Visible = Value
        Band.Open = Value
        Relayout()
    End Sub

    Private _HeaderHeight As Integer = 24

    <System.ComponentModel.DefaultValue(24)>
    Public Property HeaderHeight As Integer
        Get
            Return _HeaderHeight
        End Get
        Set(value As Integer)
            ' Values below 12 are raised to 12.
            _HeaderHeight = Math.Max(12, value)
            Band.Height = _HeaderHeight
            Relayout()
        End Set
    End Property

    Private _AutoHeight As Boolean = True

    <System.ComponentModel.DefaultValue(True)>
    Public Property AutoHeight As Boolean
        Get
            Return _AutoHeight
        End Get
        Set(value As Boolean)
            _AutoHeight = value
            Relayout()
        End Set
    End Property

    Private _BodyHeight As Integer = 0

    <System.ComponentModel.DefaultValue(0)>
    Public Property BodyHeight As Integer
        Get
            Return _BodyHeight
        End Get
        Set(value As Integer)
            ' Negative values become 0.
            _BodyHeight = Math.Max(0, value)
            Relayout()
        End Set
    End Property

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)>
    Public Property HeaderColor As System.Drawing.Color
        Get
            Return Band.BandColor
        End Get
        Set(value As System.Drawing.Color)
            Band.BandColor = value
        End Set
    End Property

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)>
    Public Property HeaderTextColor As System.Drawing.Color
        Get
            Return Band.ForeColor
        End Get
        Set(value As System.Drawing.Color)
            Band.ForeColor = value
        End Set
    End Property

    ''' <summary>Recalculates the section's height from whether it is open, how tall 
    ''' the header is, and how big the body needs to be.</summary>
    Public Sub Relayout()
        ' For example, header 24, open, controls reaching 120 and bottom padding 8 give 24 + 128 =
        ' 152. Closed, it is always 24.
        Height = _HeaderHeight + If(_Open, ContentExtent(), 0)
    End Sub

    ''' <summary>
    ''' Catches controls added to the section itself; body contents are caught by Inside's handlers.
    ''' </summary>
    Protected Overrides Sub OnControlAdded(e As System.Windows.Forms.ControlEventArgs)
        MyBase.OnControlAdded(e)
        Relayout()
    End Sub

    ''' <summary>
    ''' Body controls count only while visible, and none is while the form is hidden, so the section
    ''' is measured again once it is shown.
    ''' </summary>
    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        Relayout()
    End Sub

    Private Function ContentExtent() As Integer
        ' With AutoHeight off, a BodyHeight of 0 leaves an open section only as tall as its
        ' header.
        If Not _AutoHeight Then Return _BodyHeight
        Dim Reach As Integer = 0
        For Each Control As System.Windows.Forms.Control In Inside.Controls
            ' Hidden controls do not count towards the height.
            If Control.Visible Then Reach = Math.Max(Reach, Control.Bottom)
        Next
        ' An empty body still takes its padding, 6 + 8 = 14, so an open section stays visibly
        ' taller than a closed one.
        Return If(Reach = 0, Inside.Padding.Vertical, Reach + Inside.Padding.Bottom)
    End Function

#End Region

#Region "Events"

    Friend Event Toggled(sender As Object, e As EventArgs)

#End Region

End Class
