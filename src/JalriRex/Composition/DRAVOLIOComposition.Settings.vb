' Describes a settings row whose left column stacks a label over an optional description and whose
' right side holds an editor. The row uses Center alignment. The constructor stores defaults once.
' ToLayoutItem builds the label column first and wraps it with the editor in a horizontal node,
' resolving padding and margin against polish defaults at build time.
Option Explicit On
Option Strict On
Option Infer Off

Imports JalriRex.Controls

Namespace JalriRex.Composition
Public NotInheritable Class DRAVOLIOSettingsRow
    Public ReadOnly Property Label As ControlsBase
    Public ReadOnly Property Description As ControlsBase
    Public ReadOnly Property Editor As ControlsBase
    Public ReadOnly Property LabelColumnWidth As DRAVOLIOSizePolicy
    Public ReadOnly Property EditorWidth As DRAVOLIOSizePolicy
    Public ReadOnly Property EditorHeight As DRAVOLIOSizePolicy
    Public ReadOnly Property RowHeight As DRAVOLIOSizePolicy
    Public ReadOnly Property Spacing As Single
    Public ReadOnly Property Padding As DRAVOLIOLayoutThickness
    Public ReadOnly Property Margin As DRAVOLIOLayoutThickness
    Public ReadOnly Property Key As String
    Public ReadOnly Property UseDefaultVisualPolish As Boolean

    ''' <summary>
    ''' Label and editor are required and throw ArgumentNullException when Nothing. Size policies
    ''' passed as Nothing become Fill(1) for the label column, Range(220, 360) for the editor width,
    ''' and Auto for the editor and row heights. Here Fill(1) goes to the label column, not to the
    ''' value side as in DRAVOLIODetailsRow.
    ''' </summary>
    Public Sub New(
        label As ControlsBase,
        editor As ControlsBase,
        Optional description As ControlsBase = Nothing,
        Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
        Optional editorWidth As DRAVOLIOSizePolicy = Nothing,
        Optional editorHeight As DRAVOLIOSizePolicy = Nothing,
        Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
        Optional spacing As Single = 18,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True)

        If label Is Nothing Then Throw New ArgumentNullException(NameOf(label))
        If editor Is Nothing Then Throw New ArgumentNullException(NameOf(editor))

        Me.Label = label
        Me.Description = description
        Me.Editor = editor
        Me.LabelColumnWidth = If(labelColumnWidth, DRAVOLIOSizePolicy.Fill(1))
        Me.EditorWidth = If(editorWidth, DRAVOLIOSizePolicy.Range(220, 360))
        Me.EditorHeight = If(editorHeight, DRAVOLIOSizePolicy.Auto())
        Me.RowHeight = If(rowHeight, DRAVOLIOSizePolicy.Auto())
        Me.Spacing = SafeSpacing(spacing)
        Me.Padding = padding
        Me.Margin = margin
        Me.Key = If(key, String.Empty)
        Me.UseDefaultVisualPolish = useDefaultVisualPolish
    End Sub

    Friend Function ToLayoutItem() As DRAVOLIOLayoutItem
        Dim labelChildren As New List(Of DRAVOLIOLayoutItem)
        labelChildren.Add(DRAVOLIOComposition.Item(Label, DRAVOLIOSizePolicy.Fill(1), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch, Nothing, ""))
        If Description IsNot Nothing Then labelChildren.Add(DRAVOLIOComposition.Item(Description, DRAVOLIOSizePolicy.Fill(1), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch, Nothing, ""))
        ' The label and its description sit 4 apart. With no description, the single label is
        ' given spacing 0.
        Dim labelNode As IMASLayoutNode = DRAVOLIOComposition.Vertical(labelChildren.ToArray(), If(Description Is Nothing, 0.0F, 4.0F), DRAVOLIOLayoutThickness.None(), DRAVOLIOLayoutAlignment.Stretch)

        ' The editor and the row use Center alignment, where DRAVOLIODetailsRow uses Start for its
        ' label and row. The outer item spans Fill(1) width with RowHeight, the resolved margin
        ' and Key.
        Return DRAVOLIOComposition.NodeItem(DRAVOLIOComposition.Horizontal(
            New DRAVOLIOLayoutItem() {
                DRAVOLIOComposition.NodeItem(labelNode, LabelColumnWidth, DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch, Nothing, ""),
                DRAVOLIOComposition.Item(Editor, EditorWidth, EditorHeight, DRAVOLIOLayoutAlignment.Center, Nothing, "")
            },
            Spacing,
            ResolveRowPadding(Padding, UseDefaultVisualPolish),
            DRAVOLIOLayoutAlignment.Center),
            DRAVOLIOSizePolicy.Fill(1),
            RowHeight,
            DRAVOLIOLayoutAlignment.Stretch,
            ResolveRowMargin(Margin, UseDefaultVisualPolish),
            Key)
    End Function

    ''' <summary>
    ''' With polish on, all-zero padding becomes Symmetric(0, 6) and all-zero margin becomes (0, 0,
    ''' 0, 2). A value with any nonzero side is kept unchanged.
    ''' </summary>
    Private Shared Function ResolveRowPadding(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then Return DRAVOLIOLayoutThickness.Symmetric(0, 6)
        Return value
    End Function

    Private Shared Function ResolveRowMargin(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then Return New DRAVOLIOLayoutThickness(0, 0, 0, 2)
        Return value
    End Function

    Private Shared Function IsEmptyThickness(value As DRAVOLIOLayoutThickness) As Boolean
        Return value.Left = 0 AndAlso value.Top = 0 AndAlso value.Right = 0 AndAlso value.Bottom = 0
    End Function

    ''' <summary>
    ''' Clamps spacing: NaN, infinities and negatives become 0, so a spacing of -18 gives 0.
    ''' </summary>
    Private Shared Function SafeSpacing(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0 Then Return 0
        Return value
    End Function
End Class
End Namespace
