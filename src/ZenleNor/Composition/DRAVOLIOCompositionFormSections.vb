' Describes form rows and form sections as immutable objects and turns them into layout items.
' DRAVOLIOFormField puts a label control and a field control side by side in one horizontal node.
' DRAVOLIOFormSection stacks its title, an optional description and the layout item of each stored
' field in one vertical node. Each constructor checks the required controls, fills missing size
' policies and passes spacing through a token helper. ToLayoutItem then rebuilds the node tree
' from those stored values on every call. Only the section swaps an empty padding or margin for a
' token default, and only when its polish flag is on.
Option Strict On
Option Explicit On
Option Infer Off

Imports ZenleNor.Controls
Imports ZenleNor.Layout

Namespace ZenleNor.Composition
    ''' <summary>
    ''' All values are fixed in the constructor. ToLayoutItem reads them back through the properties
    ''' to build a two-cell horizontal row.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOFormField
        Private ReadOnly _Label As DRAVOLIOControlBase
        Private ReadOnly _Field As DRAVOLIOControlBase
        Private ReadOnly _LabelWidth As DRAVOLIOSizePolicy
        Private ReadOnly _FieldWidth As DRAVOLIOSizePolicy
        Private ReadOnly _FieldHeight As DRAVOLIOSizePolicy
        ''' <summary>
        ''' Sizes the whole row node. _FieldHeight sizes only the field cell inside that row.
        ''' </summary>
        Private ReadOnly _RowHeight As DRAVOLIOSizePolicy
        Private ReadOnly _Spacing As Single
        ''' <summary>
        ''' Passed to the outer row item exactly as given. This class has no polish fallback, so a
        ''' Nothing margin stays Nothing.
        ''' </summary>
        Private ReadOnly _Margin As DRAVOLIOLayoutThickness
        Private ReadOnly _Key As String

        Friend ReadOnly Property Label As DRAVOLIOControlBase
            Get
                Return _Label
            End Get
        End Property

        Friend ReadOnly Property Field As DRAVOLIOControlBase
            Get
                Return _Field
            End Get
        End Property

        Friend ReadOnly Property LabelWidth As DRAVOLIOSizePolicy
            Get
                Return _LabelWidth
            End Get
        End Property

        Friend ReadOnly Property FieldWidth As DRAVOLIOSizePolicy
            Get
                Return _FieldWidth
            End Get
        End Property

        Friend ReadOnly Property FieldHeight As DRAVOLIOSizePolicy
            Get
                Return _FieldHeight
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

        Friend Sub New(ByVal label As DRAVOLIOControlBase,
                       ByVal [field] As DRAVOLIOControlBase,
                       Optional ByVal labelWidth As DRAVOLIOSizePolicy = Nothing,
                       Optional ByVal fieldWidth As DRAVOLIOSizePolicy = Nothing,
                       Optional ByVal fieldHeight As DRAVOLIOSizePolicy = Nothing,
                       Optional ByVal rowHeight As DRAVOLIOSizePolicy = Nothing,
                       Optional ByVal spacing As Single = DRAVOLIOCompositionPageSizeTokens.FormFieldSpacing,
                       Optional ByVal margin As DRAVOLIOLayoutThickness = Nothing,
                       Optional ByVal key As String = "")
            ' Only the two controls are required. Each Nothing size policy below is replaced with
            ' a default here, so ToLayoutItem gets the default instead of Nothing.
            If label Is Nothing Then Throw New ArgumentNullException(NameOf(label))
            If [field] Is Nothing Then Throw New ArgumentNullException(NameOf([field]))

            _Label = label
            _Field = [field]
            ' The label column uses a token width while the field takes the rest. DRAVOLIOSettingsRow
            ' reverses this: the label fills and the editor uses a token width.
            _LabelWidth = If(labelWidth, DRAVOLIOCompositionPageSizeTokens.FormFieldLabelWidthPolicy())
            _FieldWidth = If(fieldWidth, DRAVOLIOSizePolicy.Fill(1.0F))
            _FieldHeight = If(fieldHeight, DRAVOLIOSizePolicy.Auto())
            _RowHeight = If(rowHeight, DRAVOLIOSizePolicy.Auto())
            ' Spacing goes through DRAVOLIOCompositionPageSizeTokens, not the section tokens that
            ' DRAVOLIOFormSection uses.
            _Spacing = SafeSpacing(spacing)
            _Margin = margin
            ' A Nothing key is stored as an empty string, so Key never returns Nothing.
            _Key = If(key, String.Empty)
        End Sub

        ''' <summary>
        ''' The label cell uses LabelWidth with Auto height and Center alignment. The field cell
        ''' uses FieldWidth by FieldHeight with Stretch alignment. The horizontal node gets no
        ''' padding of its own. The outer item has Fill(1.0F) width and RowHeight height, and it
        ''' carries the row's Margin and Key.
        ''' </summary>
        Friend Function ToLayoutItem() As DRAVOLIOLayoutItem
            Return DRAVOLIOComposition.NodeItem(
                DRAVOLIOComposition.Horizontal(
                    New DRAVOLIOLayoutItem() {
                        DRAVOLIOComposition.Item(
                            Label,
                            LabelWidth,
                            DRAVOLIOSizePolicy.Auto(),
                            DRAVOLIOLayoutAlignment.Center,
                            Nothing,
                            ""),
                        DRAVOLIOComposition.Item(
                            Field,
                            FieldWidth,
                            FieldHeight,
                            DRAVOLIOLayoutAlignment.Stretch,
                            Nothing,
                            "")},
                    Spacing,
                    DRAVOLIOLayoutThickness.None(),
                    DRAVOLIOLayoutAlignment.Stretch),
                DRAVOLIOSizePolicy.Fill(1.0F),
                RowHeight,
                DRAVOLIOLayoutAlignment.Stretch,
                Margin,
                Key)
        End Function

        ''' <summary>
        ''' The stored Spacing is the result of this helper, not the raw constructor argument.
        ''' ToLayoutItem therefore only ever sees the adjusted value.
        ''' </summary>
        Private Shared Function SafeSpacing(ByVal value As Single) As Single
            Return DRAVOLIOCompositionPageSizeTokens.SafeSpacing(value)
        End Function
    End Class

    ''' <summary>
    ''' A vertical stack inside a full-width, Auto-height node. The title comes first, then the
    ''' description if it is present, then one row per stored field in the order given.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOFormSection
        Private ReadOnly _Title As DRAVOLIOControlBase
        Private ReadOnly _Description As DRAVOLIOControlBase
        Private ReadOnly _Fields As IReadOnlyList(Of DRAVOLIOFormField)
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

        Friend ReadOnly Property Fields As IReadOnlyList(Of DRAVOLIOFormField)
            Get
                Return _Fields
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

        Friend Sub New(ByVal title As DRAVOLIOControlBase,
                       ByVal fields As IEnumerable(Of DRAVOLIOFormField),
                       Optional ByVal description As DRAVOLIOControlBase = Nothing,
                       Optional ByVal spacing As Single = DRAVOLIOCompositionSectionSizeTokens.FormSpacing,
                       Optional ByVal padding As DRAVOLIOLayoutThickness = Nothing,
                       Optional ByVal margin As DRAVOLIOLayoutThickness = Nothing,
                       Optional ByVal key As String = "",
                       Optional ByVal useDefaultVisualPolish As Boolean = True)
            ' Only the title is required. The description, fields, padding and margin may all be
            ' Nothing.
            If title Is Nothing Then Throw New ArgumentNullException(NameOf(title))
            _Title = title
            _Description = description
            ' The caller's sequence is enumerated once into a new list. Adding to or removing from
            ' that collection later does not change Fields.
            _Fields = NormalizeFields(fields)
            _Spacing = SafeSpacing(spacing)
            _Padding = padding
            _Margin = margin
            _Key = If(key, String.Empty)
            _UseDefaultVisualPolish = useDefaultVisualPolish
        End Sub

        ''' <summary>
        ''' Example: a title, a description and three fields give five children in this order:
        ''' title, description, field 1, field 2, field 3. Without a description there are four
        ''' children.
        ''' </summary>
        Friend Function ToLayoutItem() As DRAVOLIOLayoutItem
            Dim sectionItems As New List(Of DRAVOLIOLayoutItem)()
            sectionItems.Add(DRAVOLIOComposition.Item(
                Title,
                DRAVOLIOSizePolicy.Fill(1.0F),
                DRAVOLIOSizePolicy.Auto(),
                DRAVOLIOLayoutAlignment.Stretch,
                Nothing,
                ""))
            If Description IsNot Nothing Then
                sectionItems.Add(DRAVOLIOComposition.Item(
                    Description,
                    DRAVOLIOSizePolicy.Fill(1.0F),
                    DRAVOLIOSizePolicy.Auto(),
                    DRAVOLIOLayoutAlignment.Stretch,
                    Nothing,
                    ""))
            End If

            ' After NormalizeFields, Fields holds no Nothing entries. Each stored field adds one
            ' row item here.
            For Each field As DRAVOLIOFormField In Fields
                If field IsNot Nothing Then sectionItems.Add(field.ToLayoutItem())
            Next

            ' The resolved padding goes on the inner vertical node and the resolved margin on the
            ' outer item. The padding therefore lies inside the section's bounds and the margin
            ' outside them.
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
        ''' Example: {a, Nothing, b} becomes {a, b}, and a Nothing sequence becomes an empty list.
        ''' With an empty list, the section lays out only its title and description.
        ''' </summary>
        Private Shared Function NormalizeFields(ByVal fields As IEnumerable(Of DRAVOLIOFormField)) As IReadOnlyList(Of DRAVOLIOFormField)
            Dim result As New List(Of DRAVOLIOFormField)()
            If fields IsNot Nothing Then
                For Each field As DRAVOLIOFormField In fields
                    If field IsNot Nothing Then result.Add(field)
                Next
            End If
            Return result.AsReadOnly()
        End Function

        ''' <summary>
        ''' If polish is on and the value counts as empty under the section tokens, the FormPadding
        ''' token is used. Otherwise the caller's value is returned, so with polish off even an
        ''' empty padding stays as given.
        ''' </summary>
        Private Shared Function ResolveSectionPadding(ByVal value As DRAVOLIOLayoutThickness,
                                                      ByVal useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso DRAVOLIOCompositionSectionSizeTokens.IsEmptyThickness(value) Then
                Return DRAVOLIOCompositionSectionSizeTokens.FormPadding()
            End If

            Return value
        End Function

        ''' <summary>
        ''' This follows the same rule as ResolveSectionPadding but falls back to the FormMargin
        ''' token.
        ''' </summary>
        Private Shared Function ResolveSectionMargin(ByVal value As DRAVOLIOLayoutThickness,
                                                     ByVal useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso DRAVOLIOCompositionSectionSizeTokens.IsEmptyThickness(value) Then
                Return DRAVOLIOCompositionSectionSizeTokens.FormMargin()
            End If

            Return value
        End Function

        Private Shared Function SafeSpacing(ByVal value As Single) As Single
            Return DRAVOLIOCompositionSectionSizeTokens.SafeSpacing(value)
        End Function
    End Class
End Namespace
