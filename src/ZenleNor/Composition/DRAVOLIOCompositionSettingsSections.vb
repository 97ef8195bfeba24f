' Describes settings rows and settings sections as immutable objects and turns them into layout
' items. In DRAVOLIOSettingsRow, the label and an optional description are stacked vertically in a
' left column, and the editor control sits beside that column in one horizontal node.
' DRAVOLIOSettingsSection stacks an optional title, an optional description and the layout item of
' each stored row vertically. Both classes resolve an empty padding or margin to a token default
' when their polish flag is on. The row takes those defaults from the page tokens, while the
' section takes them from the section tokens.
Option Strict On
Option Explicit On
Option Infer Off

Imports ZenleNor.Controls
Imports ZenleNor.Layout

Namespace ZenleNor.Composition
    ''' <summary>
    ''' All values are set in the constructor and are read-only afterwards. ToLayoutItem rebuilds
    ''' the row's node tree from them on each call.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOSettingsRow
        Private ReadOnly _Label As DRAVOLIOControlBase
        Private ReadOnly _Description As DRAVOLIOControlBase
        Private ReadOnly _Editor As DRAVOLIOControlBase
        ''' <summary>
        ''' Sizes the whole left column node, which contains both the label and the description, not
        ''' the label control alone.
        ''' </summary>
        Private ReadOnly _LabelColumnWidth As DRAVOLIOSizePolicy
        Private ReadOnly _EditorWidth As DRAVOLIOSizePolicy
        Private ReadOnly _EditorHeight As DRAVOLIOSizePolicy
        Private ReadOnly _RowHeight As DRAVOLIOSizePolicy
        Private ReadOnly _Spacing As Single
        Private ReadOnly _Padding As DRAVOLIOLayoutThickness
        Private ReadOnly _Margin As DRAVOLIOLayoutThickness
        Private ReadOnly _Key As String
        ''' <summary>
        ''' When True, an empty padding or margin is replaced by the RowPadding or RowMargin token
        ''' at layout time. When False, the values are used as given.
        ''' </summary>
        Private ReadOnly _UseDefaultVisualPolish As Boolean

        Friend ReadOnly Property Label As DRAVOLIOControlBase
            Get
                Return _Label
            End Get
        End Property

        Friend ReadOnly Property Description As DRAVOLIOControlBase
            Get
                Return _Description
            End Get
        End Property

        Friend ReadOnly Property Editor As DRAVOLIOControlBase
            Get
                Return _Editor
            End Get
        End Property

        Friend ReadOnly Property LabelColumnWidth As DRAVOLIOSizePolicy
            Get
                Return _LabelColumnWidth
            End Get
        End Property

        Friend ReadOnly Property EditorWidth As DRAVOLIOSizePolicy
            Get
                Return _EditorWidth
            End Get
        End Property

        Friend ReadOnly Property EditorHeight As DRAVOLIOSizePolicy
            Get
                Return _EditorHeight
            End Get
        End Property

        Friend ReadOnly Property RowHeight As DRAVOLIOSizePolicy
            Get
                Return _RowHeight
            End Get
        End Property

        Friend ReadOnly Property Spacing As Single
            Get
                Return _Spacing
            End Get
        End Property

        Friend ReadOnly Property Padding As DRAVOLIOLayoutThickness
            Get
                Return _Padding
            End Get
        End Property

        Friend ReadOnly Property Margin As DRAVOLIOLayoutThickness
            Get
                Return _Margin
            End Get
        End Property

        Friend ReadOnly Property Key As String
            Get
                Return _Key
            End Get
        End Property

        Friend ReadOnly Property UseDefaultVisualPolish As Boolean
            Get
                Return _UseDefaultVisualPolish
            End Get
        End Property

        ''' <summary>
        ''' Unlike DRAVOLIOFormField, this row has its own padding and the polish switch. Its padding and
        ''' margin defaults come from the page tokens, not the section tokens.
        ''' </summary>
        Friend Sub New(ByVal label As DRAVOLIOControlBase,
                       ByVal editor As DRAVOLIOControlBase,
                       Optional ByVal description As DRAVOLIOControlBase = Nothing,
                       Optional ByVal labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
                       Optional ByVal editorWidth As DRAVOLIOSizePolicy = Nothing,
                       Optional ByVal editorHeight As DRAVOLIOSizePolicy = Nothing,
                       Optional ByVal rowHeight As DRAVOLIOSizePolicy = Nothing,
                       Optional ByVal spacing As Single = DRAVOLIOCompositionPageSizeTokens.SettingsRowSpacing,
                       Optional ByVal padding As DRAVOLIOLayoutThickness = Nothing,
                       Optional ByVal margin As DRAVOLIOLayoutThickness = Nothing,
                       Optional ByVal key As String = "",
                       Optional ByVal useDefaultVisualPolish As Boolean = True)
            ' The label and the editor are required. The description may be Nothing, and only then
            ' is the label column a single-item stack.
            If label Is Nothing Then Throw New ArgumentNullException(NameOf(label))
            If editor Is Nothing Then Throw New ArgumentNullException(NameOf(editor))

            _Label = label
            _Description = description
            _Editor = editor
            ' Default sizes: the label column gets Fill(1.0F), the editor gets the page-token
            ' width, and EditorHeight and RowHeight get Auto.
            _LabelColumnWidth = If(labelColumnWidth, DRAVOLIOSizePolicy.Fill(1.0F))
            _EditorWidth = If(editorWidth, DRAVOLIOCompositionPageSizeTokens.SettingsEditorWidthPolicy())
            _EditorHeight = If(editorHeight, DRAVOLIOSizePolicy.Auto())
            _RowHeight = If(rowHeight, DRAVOLIOSizePolicy.Auto())
            ' The default is the page token SettingsRowSpacing. The stored value is whatever the
            ' page tokens' SafeSpacing returns for the argument.
            _Spacing = SafeSpacing(spacing)
            _Padding = padding
            _Margin = margin
            _Key = If(key, String.Empty)
            _UseDefaultVisualPolish = useDefaultVisualPolish
        End Sub

        ''' <summary>
        ''' Builds the label column first as a separate vertical node. That node is then wrapped as
        ''' one cell of the horizontal row.
        ''' </summary>
        Friend Function ToLayoutItem() As DRAVOLIOLayoutItem
            Dim labelChildren As New List(Of DRAVOLIOLayoutItem)()
            labelChildren.Add(DRAVOLIOComposition.Item(
                Label,
                DRAVOLIOSizePolicy.Fill(1.0F),
                DRAVOLIOSizePolicy.Auto(),
                DRAVOLIOLayoutAlignment.Stretch,
                Nothing,
                ""))
            If Description IsNot Nothing Then
                labelChildren.Add(DRAVOLIOComposition.Item(
                    Description,
                    DRAVOLIOSizePolicy.Fill(1.0F),
                    DRAVOLIOSizePolicy.Auto(),
                    DRAVOLIOLayoutAlignment.Stretch,
                    Nothing,
                    ""))
            End If

            ' The gap depends on whether a description exists. With no description the stack has
            ' one child and a spacing of 0.0F. With a description it has two children separated by
            ' RowDescriptionSpacing.
            Dim labelNode As IMASLayoutNode =
                DRAVOLIOComposition.Vertical(
                    labelChildren.ToArray(),
                    If(Description Is Nothing, 0.0F, DRAVOLIOCompositionPageSizeTokens.RowDescriptionSpacing),
                    DRAVOLIOLayoutThickness.None(),
                    DRAVOLIOLayoutAlignment.Stretch)

            ' The horizontal node is aligned Center and carries the resolved row padding. The
            ' label column cell is Stretch and the editor cell is Center. The outer item has
            ' Fill(1.0F) width and RowHeight height, and it holds the resolved margin and the Key.
            Return DRAVOLIOComposition.NodeItem(
                DRAVOLIOComposition.Horizontal(
                    New DRAVOLIOLayoutItem() {
                        DRAVOLIOComposition.NodeItem(
                            labelNode,
                            LabelColumnWidth,
                            DRAVOLIOSizePolicy.Auto(),
                            DRAVOLIOLayoutAlignment.Stretch,
                            Nothing,
                            ""),
                        DRAVOLIOComposition.Item(
                            Editor,
                            EditorWidth,
                            EditorHeight,
                            DRAVOLIOLayoutAlignment.Center,
                            Nothing,
                            "")},
                    Spacing,
                    ResolveRowPadding(Padding, UseDefaultVisualPolish),
                    DRAVOLIOLayoutAlignment.Center),
                DRAVOLIOSizePolicy.Fill(1.0F),
                RowHeight,
                DRAVOLIOLayoutAlignment.Stretch,
                ResolveRowMargin(Margin, UseDefaultVisualPolish),
                Key)
        End Function

        ''' <summary>
        ''' If polish is on and the value counts as empty under the page tokens, the RowPadding
        ''' token is used. Otherwise the caller's value is kept, even when it is empty.
        ''' </summary>
        Private Shared Function ResolveRowPadding(ByVal value As DRAVOLIOLayoutThickness,
                                                  ByVal useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
                Return DRAVOLIOCompositionPageSizeTokens.RowPadding()
            End If

            Return value
        End Function

        ''' <summary>
        ''' This follows the same rule as ResolveRowPadding but returns the RowMargin token.
        ''' </summary>
        Private Shared Function ResolveRowMargin(ByVal value As DRAVOLIOLayoutThickness,
                                                 ByVal useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
                Return DRAVOLIOCompositionPageSizeTokens.RowMargin()
            End If

            Return value
        End Function

        ''' <summary>
        ''' The emptiness test uses the page tokens, while the section classes test with
        ''' DRAVOLIOCompositionSectionSizeTokens.IsEmptyThickness.
        ''' </summary>
        Private Shared Function IsEmptyThickness(ByVal value As DRAVOLIOLayoutThickness) As Boolean
            Return DRAVOLIOCompositionPageSizeTokens.IsEmptyThickness(value)
        End Function

        ''' <summary>
        ''' The row's spacing goes through the page tokens. The section's spacing in the next class
        ''' goes through the section tokens.
        ''' </summary>
        Private Shared Function SafeSpacing(ByVal value As Single) As Single
            Return DRAVOLIOCompositionPageSizeTokens.SafeSpacing(value)
        End Function
    End Class

    ''' <summary>
    ''' A vertical stack inside a full-width, Auto-height node. The title and description are each
    ''' added only when present, followed by one item per stored row.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOSettingsSection
        Private ReadOnly _Title As DRAVOLIOControlBase
        Private ReadOnly _Description As DRAVOLIOControlBase
        Private ReadOnly _Rows As IReadOnlyList(Of DRAVOLIOSettingsRow)
        Private ReadOnly _Spacing As Single
        Private ReadOnly _Padding As DRAVOLIOLayoutThickness
        Private ReadOnly _Margin As DRAVOLIOLayoutThickness
        Private ReadOnly _Key As String
        Private ReadOnly _UseDefaultVisualPolish As Boolean

        Friend ReadOnly Property Title As DRAVOLIOControlBase
            Get
                Return _Title
            End Get
        End Property

        Friend ReadOnly Property Description As DRAVOLIOControlBase
            Get
                Return _Description
            End Get
        End Property

        Friend ReadOnly Property Rows As IReadOnlyList(Of DRAVOLIOSettingsRow)
            Get
                Return _Rows
            End Get
        End Property

        Friend ReadOnly Property Spacing As Single
            Get
                Return _Spacing
            End Get
        End Property

        Friend ReadOnly Property Padding As DRAVOLIOLayoutThickness
            Get
                Return _Padding
            End Get
        End Property

        Friend ReadOnly Property Margin As DRAVOLIOLayoutThickness
            Get
                Return _Margin
            End Get
        End Property

        Friend ReadOnly Property Key As String
            Get
                Return _Key
            End Get
        End Property

        Friend ReadOnly Property UseDefaultVisualPolish As Boolean
            Get
                Return _UseDefaultVisualPolish
            End Get
        End Property

        ''' <summary>
        ''' Title may be Nothing, as in DRAVOLIODetailsSection. Rows may be Nothing or empty. A Nothing
        ''' key is stored as an empty string.
        ''' </summary>
        Friend Sub New(ByVal title As DRAVOLIOControlBase,
                       ByVal rows As IEnumerable(Of DRAVOLIOSettingsRow),
                       Optional ByVal description As DRAVOLIOControlBase = Nothing,
                       Optional ByVal spacing As Single = DRAVOLIOCompositionSectionSizeTokens.SettingsSpacing,
                       Optional ByVal padding As DRAVOLIOLayoutThickness = Nothing,
                       Optional ByVal margin As DRAVOLIOLayoutThickness = Nothing,
                       Optional ByVal key As String = "",
                       Optional ByVal useDefaultVisualPolish As Boolean = True)
            ' The title is stored without a check. ToLayoutItem tests for Nothing and skips it.
            _Title = title
            _Description = description
            ' The rows are copied once into a new read-only list with Nothing entries dropped.
            ' Later changes to the caller's sequence do not reach Rows.
            _Rows = NormalizeRows(rows)
            _Spacing = SafeSpacing(spacing)
            _Padding = padding
            _Margin = margin
            _Key = If(key, String.Empty)
            _UseDefaultVisualPolish = useDefaultVisualPolish
        End Sub

        ''' <summary>
        ''' Example: no title, a description and two rows give three children: the description, row
        ''' 1 and row 2. With no title, no description and no rows, the stack gets an empty array
        ''' but is still wrapped with its padding and margin.
        ''' </summary>
        Friend Function ToLayoutItem() As DRAVOLIOLayoutItem
            Dim sectionItems As New List(Of DRAVOLIOLayoutItem)()
            If Title IsNot Nothing Then
                sectionItems.Add(DRAVOLIOComposition.Item(
                    Title,
                    DRAVOLIOSizePolicy.Fill(1.0F),
                    DRAVOLIOSizePolicy.Auto(),
                    DRAVOLIOLayoutAlignment.Stretch,
                    Nothing,
                    ""))
            End If

            If Description IsNot Nothing Then
                sectionItems.Add(DRAVOLIOComposition.Item(
                    Description,
                    DRAVOLIOSizePolicy.Fill(1.0F),
                    DRAVOLIOSizePolicy.Auto(),
                    DRAVOLIOLayoutAlignment.Stretch,
                    Nothing,
                    ""))
            End If

            ' Each stored row adds exactly one item, in the order the rows were supplied.
            For Each row As DRAVOLIOSettingsRow In Rows
                If row IsNot Nothing Then
                    sectionItems.Add(row.ToLayoutItem())
                End If
            Next

            ' The resolved padding is set on the inner vertical node and the resolved margin on
            ' the outer item. This matches how DRAVOLIOFormSection places them.
            Return DRAVOLIOComposition.NodeItem(
                DRAVOLIOComposition.Vertical(
                    sectionItems.ToArray(),
                    Spacing,
                    ResolveSectionPadding(Padding, UseDefaultVisualPolish),
                    DRAVOLIOLayoutAlignment.Stretch),
                DRAVOLIOSizePolicy.Fill(1.0F),
                DRAVOLIOSizePolicy.Auto(),
                DRAVOLIOLayoutAlignment.Stretch,
                ResolveSectionMargin(Margin, UseDefaultVisualPolish),
                Key)
        End Function

        ''' <summary>
        ''' Example: {r1, Nothing, r2} becomes {r1, r2}. A Nothing input becomes an empty list
        ''' rather than Nothing, so the loop in ToLayoutItem can run without a null check on Rows.
        ''' </summary>
        Private Shared Function NormalizeRows(ByVal rows As IEnumerable(Of DRAVOLIOSettingsRow)) As IReadOnlyList(Of DRAVOLIOSettingsRow)
            Dim result As New List(Of DRAVOLIOSettingsRow)()
            If rows IsNot Nothing Then
                For Each row As DRAVOLIOSettingsRow In rows
                    If row IsNot Nothing Then result.Add(row)
                Next
            End If
            Return result.AsReadOnly()
        End Function

        ''' <summary>
        ''' The default applies only when polish is on and the section tokens report the value as
        ''' empty. In that case the SettingsPadding token is returned, and in every other case the
        ''' argument is returned unchanged.
        ''' </summary>
        Private Shared Function ResolveSectionPadding(ByVal value As DRAVOLIOLayoutThickness,
                                                      ByVal useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso DRAVOLIOCompositionSectionSizeTokens.IsEmptyThickness(value) Then
                Return DRAVOLIOCompositionSectionSizeTokens.SettingsPadding()
            End If

            Return value
        End Function

        ''' <summary>
        ''' This follows the same rule as ResolveSectionPadding but falls back to the SettingsMargin
        ''' token.
        ''' </summary>
        Private Shared Function ResolveSectionMargin(ByVal value As DRAVOLIOLayoutThickness,
                                                     ByVal useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso DRAVOLIOCompositionSectionSizeTokens.IsEmptyThickness(value) Then
                Return DRAVOLIOCompositionSectionSizeTokens.SettingsMargin()
            End If

            Return value
        End Function

        ''' <summary>
        ''' The stored Spacing is the section tokens' SafeSpacing result for the argument, whose
        ''' default is the SettingsSpacing token.
        ''' </summary>
        Private Shared Function SafeSpacing(ByVal value As Single) As Single
            Return DRAVOLIOCompositionSectionSizeTokens.SafeSpacing(value)
        End Function
    End Class
End Namespace
