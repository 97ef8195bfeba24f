' Describes one label-and-value row and builds it as a horizontal node. A label column sits beside
' a value column, which stacks the value control over an optional description. The constructor
' fixes every default once, and ToLayoutItem reads only the stored properties. Padding and margin
' are resolved against polish defaults only at build time.
Option Explicit On
Option Strict On
Option Infer Off

Imports JalriRex.Controls

Namespace JalriRex.Composition
''' <summary>
''' All properties are set in the constructor and have no setters.
''' </summary>
Public NotInheritable Class DRAVOLIODetailsRow
    Public ReadOnly Property Label As ControlsBase
    Public ReadOnly Property ValueControl As ControlsBase
    Public ReadOnly Property Description As ControlsBase
    Public ReadOnly Property LabelColumnWidth As DRAVOLIOSizePolicy
    Public ReadOnly Property ValueWidth As DRAVOLIOSizePolicy
    Public ReadOnly Property ValueHeight As DRAVOLIOSizePolicy
    Public ReadOnly Property RowHeight As DRAVOLIOSizePolicy
    Public ReadOnly Property Spacing As Single
    Public ReadOnly Property Padding As DRAVOLIOLayoutThickness
    Public ReadOnly Property Margin As DRAVOLIOLayoutThickness
    Public ReadOnly Property Key As String
    Public ReadOnly Property UseDefaultVisualPolish As Boolean

    ''' <summary>
    ''' Label and value control are required and throw ArgumentNullException when Nothing; the
    ''' description is optional. Size policies passed as Nothing fall back to Fixed(180) for the
    ''' label column, Fill(1) for the value width, and Auto for the value and row heights.
    ''' </summary>
    Public Sub New(
        label As ControlsBase,
        valueControl As ControlsBase,
        Optional description As ControlsBase = Nothing,
        Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
        Optional valueWidth As DRAVOLIOSizePolicy = Nothing,
        Optional valueHeight As DRAVOLIOSizePolicy = Nothing,
        Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
        Optional spacing As Single = 18,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True)

        If label Is Nothing Then Throw New ArgumentNullException(NameOf(label))
        If valueControl Is Nothing Then Throw New ArgumentNullException(NameOf(valueControl))

        Me.Label = label
        Me.ValueControl = valueControl
        Me.Description = description
        Me.LabelColumnWidth = If(labelColumnWidth, DRAVOLIOSizePolicy.Fixed(180))
        Me.ValueWidth = If(valueWidth, DRAVOLIOSizePolicy.Fill(1))
        Me.ValueHeight = If(valueHeight, DRAVOLIOSizePolicy.Auto())
        Me.RowHeight = If(rowHeight, DRAVOLIOSizePolicy.Auto())
        Me.Spacing = SafeSpacing(spacing)
        Me.Padding = padding
        Me.Margin = margin
        Me.Key = If(key, String.Empty)
        Me.UseDefaultVisualPolish = useDefaultVisualPolish
    End Sub

    ''' <summary>
    ''' Builds the tree from the inside out. The value column comes first, then the row around it,
    ''' then the outer item carrying RowHeight, the resolved margin and Key.
    ''' </summary>
    Friend Function ToLayoutItem() As DRAVOLIOLayoutItem
        Dim valueChildren As New List(Of DRAVOLIOLayoutItem)
        valueChildren.Add(DRAVOLIOComposition.Item(ValueControl, DRAVOLIOSizePolicy.Fill(1), ValueHeight, DRAVOLIOLayoutAlignment.Stretch, Nothing, ""))
        If Description IsNot Nothing Then valueChildren.Add(DRAVOLIOComposition.Item(Description, DRAVOLIOSizePolicy.Fill(1), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch, Nothing, ""))

        ' The gap between the value control and its description is 4. With no description the
        ' column has a single child and the spacing passed is 0.
        Dim valueNode As IMASLayoutNode = DRAVOLIOComposition.Vertical(valueChildren.ToArray(), If(Description Is Nothing, 0.0F, 4.0F), DRAVOLIOLayoutThickness.None(), DRAVOLIOLayoutAlignment.Stretch)
        ' The label and the row use Start alignment, unlike the Center used by DRAVOLIOSettingsRow.
        ' This keeps the label with the top of the value column when a description makes that
        ' column taller.
        Dim rowNode As IMASLayoutNode = DRAVOLIOComposition.Horizontal(
            New DRAVOLIOLayoutItem() {
                DRAVOLIOComposition.Item(Label, LabelColumnWidth, DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Start, Nothing, ""),
                DRAVOLIOComposition.NodeItem(valueNode, ValueWidth, DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch, Nothing, "")
            },
            Spacing,
            ResolveRowPadding(Padding, UseDefaultVisualPolish),
            DRAVOLIOLayoutAlignment.Start)

        ' Width is always Fill(1); only the height follows RowHeight, which defaults to Auto.
        Return DRAVOLIOComposition.NodeItem(rowNode, DRAVOLIOSizePolicy.Fill(1), RowHeight, DRAVOLIOLayoutAlignment.Stretch, ResolveRowMargin(Margin, UseDefaultVisualPolish), Key)
    End Function

    Private Shared Function ResolveRowPadding(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        ' With polish on, all-zero padding becomes Symmetric(0, 6) and an all-zero margin becomes
        ' (0, 0, 0, 2). These are the same values DRAVOLIOSettingsRow uses, so both kinds of row space
        ' alike.
        If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then Return DRAVOLIOLayoutThickness.Symmetric(0, 6)
        Return value
    End Function

    ''' <summary>
    ''' Any nonzero side disables the default, so a margin of (4, 0, 0, 0) is used as is and gains
    ''' no bottom gap.
    ''' </summary>
    Private Shared Function ResolveRowMargin(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then Return New DRAVOLIOLayoutThickness(0, 0, 0, 2)
        Return value
    End Function

    ''' <summary>
    ''' A side counts as set whenever it is not exactly 0.
    ''' </summary>
    Private Shared Function IsEmptyThickness(value As DRAVOLIOLayoutThickness) As Boolean
        Return value.Left = 0 AndAlso value.Top = 0 AndAlso value.Right = 0 AndAlso value.Bottom = 0
    End Function

    ''' <summary>
    ''' Keeps Spacing finite and non-negative. NaN, infinities and negatives become 0, and other
    ''' values pass through, so 18 stays 18.
    ''' </summary>
    Private Shared Function SafeSpacing(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0 Then Return 0
        Return value
    End Function
End Class
End Namespace
