''' <summary> 
''' A stacking of collapsible <see cref="FoldSection"/>s in a scrollable column,
''' each section kept as wide as the column.
''' </summary>
<System.ComponentModel.DesignerCategory("Code")>
<System.ComponentModel.DefaultEvent(NameOf(FoldBox.SectionToggled))>
Partial Public Class FoldBox
    Inherits System.Windows.Forms.UserControl

#Region "The constructors"

    Public Sub New()
        ' Double buffering keeps the stack from flickering while sections resize.
        SetStyle(System.Windows.Forms.ControlStyles.OptimizedDoubleBuffer Or System.Windows.Forms.ControlStyles.AllPaintingInWmPaint, True)

        ' the sections are stacked inside a scrollable column
        With Column
            .Dock = System.Windows.Forms.DockStyle.Fill
            .FlowDirection = System.Windows.Forms.FlowDirection.TopDown
            .WrapContents = False
            .AutoScroll = True
            .Padding = New System.Windows.Forms.Padding(0)
            .Margin = New System.Windows.Forms.Padding(0)
            .BackColor = System.Drawing.SystemColors.Control
        End With
        Controls.Add(Column)
        BackColor = System.Drawing.SystemColors.Control
    End Sub

#End Region

#Region "The visual data"

    ''' <summary>
    ''' Kept in the same order as Column.Controls, because every add and remove goes through
    ''' AddSection and RemoveSection.
    ''' </summary>
    Private ReadOnly MySections As New List(Of FoldSection)

    Private _HeaderHeight As Integer = 24
    Private _HeaderColor As System.Drawing.Color = System.Drawing.SystemColors.ControlLight
    Private _HeaderTextColor As System.Drawing.Color = System.Drawing.SystemColors.ControlText

    <System.ComponentModel.DefaultValue(24)>
    <System.ComponentModel.Description("How tall each section's header band is.")>
    Public Property HeaderHeight As Integer
        Get
            Return _HeaderHeight
        End Get
        Set(value As Integer)
            ' Values below 12 are raised to 12, so 5 becomes 12. Existing sections take the new
            ' height, and later ones get it in AddSection.
            _HeaderHeight = Math.Max(12, value)
            For Each One As FoldSection In MySections
                One.HeaderHeight = _HeaderHeight
            Next
        End Set
    End Property

    <System.ComponentModel.Description("The header band's colour.")>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)>
    Public Property HeaderColor As System.Drawing.Color
        Get
            Return _HeaderColor
        End Get
        Set(value As System.Drawing.Color)
            ' Existing sections are repainted with the new colour here; new ones copy it in
            ' AddSection.
            _HeaderColor = value
            For Each One As FoldSection In MySections
                One.HeaderColor = value
            Next
        End Set
    End Property

    <System.ComponentModel.Description("The header caption's colour.")>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)>
    Public Property HeaderTextColor As System.Drawing.Color
        Get
            Return _HeaderTextColor
        End Get
        Set(value As System.Drawing.Color)
            _HeaderTextColor = value
            For Each One As FoldSection In MySections
                One.HeaderTextColor = value
            Next
        End Set
    End Property

#End Region

#Region "The sections and their states"

    Public Event SectionToggled(sender As Object, e As EventArgs)

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Sections As IReadOnlyList(Of FoldSection)
        Get
            ' The live list itself, typed read-only, so it changes as sections are added or
            ' removed.
            Return MySections
        End Get
    End Property

    ''' <summary>Adds a new section to the stack; open unless it is told otherwise.</summary>
    Public Function AddSection(Caption As String, Optional Open As Boolean = True) As FoldSection
        Dim Made As New FoldSection(Caption) With {
            .HeaderHeight = _HeaderHeight,
            .HeaderColor = _HeaderColor,
            .HeaderTextColor = _HeaderTextColor,
            .Margin = New System.Windows.Forms.Padding(0)}
        ' A click on a section's header reaches the box's users as SectionToggled.
        AddHandler Made.Toggled, AddressOf Section_Toggled
        MySections.Add(Made)
        Column.Controls.Add(Made)
        Made.SetOpenQuietly(Open) ' sized for the section's own state before the width is set to fit the column
        FitWidths()
        Return Made
    End Function

    Public Sub RemoveSection(Section As FoldSection)
        ' A null section or one from another box is ignored, so removing twice does nothing.
        If Section Is Nothing OrElse Not MySections.Contains(Section) Then Exit Sub
        ' Unhooked before Dispose so the box holds no reference to a dead section.
        RemoveHandler Section.Toggled, AddressOf Section_Toggled
        MySections.Remove(Section)
        Column.Controls.Remove(Section)
        ' The section is disposed here and cannot be added again.
        Section.Dispose
    End Sub

    Public Sub ClearSections()
        ' A copy is walked, because RemoveSection changes MySections during the loop.
        For Each One As FoldSection In MySections.ToArray
            RemoveSection(One)
        Next
    End Sub

    ''' <summary>The section carrying that caption, or nothing.</summary>
    Public Function SectionNamed(Caption As String) As FoldSection
        ' With duplicate captions only the first in stack order is found.
        Return MySections.FirstOrDefault(Function(S) String.Equals(S.Caption, Caption, StringComparison.CurrentCultureIgnoreCase))
    End Function

    ''' <summary>The captions of the sections that are open (read order is the stack order).</summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property OpenCaptions As IReadOnlyList(Of String)
        Get
            Return MySections.Where(Function(S) S.Open).Select(Function(S) S.Caption).ToList
        End Get
    End Property

    ''' <summary>Exactly those sections open (named in <paramref name="Captions"/>, 
    ''' case-insensitively); one SectionToggled afterward, not one per section.</summary>
    Public Sub OpenOnly(Captions As IEnumerable(Of String))
        ' Nothing counts as an empty list, so every section closes. Every section sharing a wanted
        ' caption opens.
        Dim Wanted As New HashSet(Of String)(If(Captions, Enumerable.Empty(Of String)), StringComparer.CurrentCultureIgnoreCase)
        ' Layout is held so the column reflows once, not once per section.
        Column.SuspendLayout
        For Each One As FoldSection In MySections
            One.SetOpenQuietly(Wanted.Contains(One.Caption))
        Next
        Column.ResumeLayout
        ' The column may have gained or lost its scrollbar, so the widths are fitted again.
        FitWidths()
        ' Raised even when no section changed state.
        RaiseEvent SectionToggled(Me, EventArgs.Empty)
    End Sub

    Public Sub OpenAll()
        OpenOnly(MySections.Select(Function(S) S.Caption))
    End Sub

    Public Sub CloseAll()
        OpenOnly(Enumerable.Empty(Of String))
    End Sub

    Private Sub Section_Toggled(sender As Object, e As EventArgs)
        FitWidths()
        RaiseEvent SectionToggled(Me, EventArgs.Empty)
    End Sub

#End Region

#Region "Fitting the width"

    ' the stack always fits the column's width (less a vertical scrollbar if 
    ' one is showing), so the full header can always be clicked
    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        FitWidths()
    End Sub

    Private Sub FitWidths()
        If MySections.Count = 0 Then Exit Sub
        Dim Targeted As Integer = Column.ClientSize.Width
        ' The scrollbar width is taken off so no header runs under the scrollbar.
        If Column.VerticalScroll.Visible Then Targeted -= SystemInformation.VerticalScrollBarWidth
        ' Under 40 pixels, such as before the first layout, the widths are left alone.
        If Targeted < 40 Then Exit Sub
        Column.SuspendLayout
        For Each One As FoldSection In MySections
            ' Only a changed width is set, to avoid needless layout passes.
            If One.Width <> Targeted Then One.Width = Targeted
        Next
        Column.ResumeLayout
    End Sub


#End Region

End Class
