' Describes a details section: an optional title, an optional description and a list of detail
' rows, laid out as one vertical stack. The constructor copies the rows without any Nothing
' entries, passes spacing through the section tokens and stores padding, margin, key and a polish
' flag. ToLayoutItem adds each present part in a fixed order and wraps the stack in a full-width,
' Auto-height node. When polish is on and a value is empty, it swaps in the Details padding or
' margin token.
Option Strict On
Option Explicit On
Option Infer Off

Imports ZenleNor.Controls
Imports ZenleNor.Layout

Namespace ZenleNor.Composition
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIODetailsSection
        Private ReadOnly _Title As DRAVOLIOControlBase
        Private ReadOnly _Description As DRAVOLIOControlBase
        Private ReadOnly _Rows As IReadOnlyList(Of DRAVOLIODetailsRow)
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

        Friend ReadOnly Property Rows As IReadOnlyList(Of DRAVOLIODetailsRow)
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
        ''' Title may be Nothing here, unlike DRAVOLIOFormSection, which throws. The stack then starts
        ''' with the description or the first row. A Nothing key is stored as an empty string.
        ''' </summary>
        Friend Sub New(ByVal title As DRAVOLIOControlBase,
                       ByVal rows As IEnumerable(Of DRAVOLIODetailsRow),
                       Optional ByVal description As DRAVOLIOControlBase = Nothing,
                       Optional ByVal spacing As Single = DRAVOLIOCompositionSectionSizeTokens.DetailsSpacing,
                       Optional ByVal padding As DRAVOLIOLayoutThickness = Nothing,
                       Optional ByVal margin As DRAVOLIOLayoutThickness = Nothing,
                       Optional ByVal key As String = "",
                       Optional ByVal useDefaultVisualPolish As Boolean = True)
            _Title = title
            _Description = description
            ' The sequence is enumerated once into a new list, so Rows is never Nothing and holds
            ' no Nothing entries.
            _Rows = NormalizeRows(rows)
            _Spacing = SafeSpacing(spacing)
            _Padding = padding
            _Margin = margin
            _Key = If(key, String.Empty)
            _UseDefaultVisualPolish = useDefaultVisualPolish
        End Sub

        ''' <summary>
        ''' Example: a title, no description and two rows give three children: the title, row 1 and
        ''' row 2. Each row contributes the item returned by its own ToLayoutItem.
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

            ' The rows keep the order in which they were supplied to the constructor.
            For Each row As DRAVOLIODetailsRow In Rows
                If row IsNot Nothing Then
                    sectionItems.Add(row.ToLayoutItem())
                End If
            Next

            ' The padding is set on the inner vertical node and the margin on the outer item. Both
            ' are resolved against the polish flag before use.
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
        ''' Example: {d1, Nothing} becomes {d1}, and a Nothing input becomes an empty read-only
        ''' list.
        ''' </summary>
        Private Shared Function NormalizeRows(ByVal rows As IEnumerable(Of DRAVOLIODetailsRow)) As IReadOnlyList(Of DRAVOLIODetailsRow)
            Dim result As New List(Of DRAVOLIODetailsRow)()
            If rows IsNot Nothing Then
                For Each row As DRAVOLIODetailsRow In rows
                    If row IsNot Nothing Then result.Add(row)
                Next
            End If
            Return result.AsReadOnly()
        End Function

        ''' <summary>
        ''' With polish on and an empty value under the section tokens, this returns the
        ''' DetailsPadding token. Otherwise it returns the argument unchanged.
        ''' </summary>
        Private Shared Function ResolveSectionPadding(ByVal value As DRAVOLIOLayoutThickness,
                                                      ByVal useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso DRAVOLIOCompositionSectionSizeTokens.IsEmptyThickness(value) Then
                Return DRAVOLIOCompositionSectionSizeTokens.DetailsPadding()
            End If

            Return value
        End Function

        ''' <summary>
        ''' This follows the same rule as ResolveSectionPadding but falls back to the DetailsMargin
        ''' token.
        ''' </summary>
        Private Shared Function ResolveSectionMargin(ByVal value As DRAVOLIOLayoutThickness,
                                                     ByVal useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso DRAVOLIOCompositionSectionSizeTokens.IsEmptyThickness(value) Then
                Return DRAVOLIOCompositionSectionSizeTokens.DetailsMargin()
            End If

            Return value
        End Function

        ''' <summary>
        ''' The stored Spacing is the section tokens' SafeSpacing result for the argument, whose
        ''' default is the DetailsSpacing token.
        ''' </summary>
        Private Shared Function SafeSpacing(ByVal value As Single) As Single
            Return DRAVOLIOCompositionSectionSizeTokens.SafeSpacing(value)
        End Function
    End Class
End Namespace
