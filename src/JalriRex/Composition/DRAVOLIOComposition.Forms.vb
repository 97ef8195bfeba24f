' Builds form layout from two immutable types. A form field is a label beside a field control. A
' form section stacks a required title, an optional description and its fields vertically, calling
' each field's ToLayoutItem in list order. Fields apply no padding and no polish defaults and use
' their margin as passed. Sections apply padding and margin defaults at build time when polish is
' on and the stored value is all zero.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Collections.Generic
Imports JalriRex.Controls

Namespace JalriRex.Composition
''' <summary>
''' A single label-and-control row with no padding of its own and no polish defaults.
''' </summary>
Public NotInheritable Class DRAVOLIOFormField
    Public ReadOnly Property Label As ControlsBase
    Public ReadOnly Property Field As ControlsBase
    Public ReadOnly Property LabelWidth As DRAVOLIOSizePolicy
    Public ReadOnly Property FieldWidth As DRAVOLIOSizePolicy
    Public ReadOnly Property FieldHeight As DRAVOLIOSizePolicy
    Public ReadOnly Property RowHeight As DRAVOLIOSizePolicy
    Public ReadOnly Property Spacing As Single
    Public ReadOnly Property Margin As DRAVOLIOLayoutThickness
    Public ReadOnly Property Key As String

    ''' <summary>
    ''' Label and field are required and throw ArgumentNullException when Nothing. Size policies
    ''' passed as Nothing become Fixed(150) for the label, Fill(1) for the field width, and Auto for
    ''' the field and row heights. Spacing defaults to 14 and is clamped by SafeSpacing.
    ''' </summary>
    Public Sub New(
        label As ControlsBase,
        field As ControlsBase,
        Optional labelWidth As DRAVOLIOSizePolicy = Nothing,
        Optional fieldWidth As DRAVOLIOSizePolicy = Nothing,
        Optional fieldHeight As DRAVOLIOSizePolicy = Nothing,
        Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
        Optional spacing As Single = 14,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "")

        If label Is Nothing Then Throw New ArgumentNullException(NameOf(label))
        If field Is Nothing Then Throw New ArgumentNullException(NameOf(field))

        Me.Label = label
        Me.Field = field
        Me.LabelWidth = If(labelWidth, DRAVOLIOSizePolicy.Fixed(150))
        Me.FieldWidth = If(fieldWidth, DRAVOLIOSizePolicy.Fill(1))
        Me.FieldHeight = If(fieldHeight, DRAVOLIOSizePolicy.Auto())
        Me.RowHeight = If(rowHeight, DRAVOLIOSizePolicy.Auto())
        Me.Spacing = SafeSpacing(spacing)
        Me.Margin = margin
        Me.Key = If(key, String.Empty)
    End Sub

    ''' <summary>
    ''' The label uses Center alignment beside the field, while the field and the row use Stretch.
    ''' The row has no padding, and Margin is passed through unresolved, so an all-zero margin stays
    ''' zero here, unlike in the section and row types.
    ''' </summary>
    Friend Function ToLayoutItem() As DRAVOLIOLayoutItem
        Dim rowNode As IMASLayoutNode = DRAVOLIOComposition.Horizontal(
            New DRAVOLIOLayoutItem() {
                DRAVOLIOComposition.Item(Label, LabelWidth, DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Center, Nothing, ""),
                DRAVOLIOComposition.Item(Field, FieldWidth, FieldHeight, DRAVOLIOLayoutAlignment.Stretch, Nothing, "")
            },
            Spacing,
            DRAVOLIOLayoutThickness.None(),
            DRAVOLIOLayoutAlignment.Stretch)

        Return DRAVOLIOComposition.NodeItem(rowNode, DRAVOLIOSizePolicy.Fill(1), RowHeight, DRAVOLIOLayoutAlignment.Stretch, Margin, Key)
    End Function

    ''' <summary>
    ''' NaN, infinities and negatives become 0; for example, -2 gives 0 and 14 stays 14.
    ''' </summary>
    Private Shared Function SafeSpacing(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0 Then Return 0
        Return value
    End Function
End Class

''' <summary>
''' A titled group of form fields stacked vertically: the title, an optional description, then the
''' fields in the order given. The title is required here, unlike in DRAVOLIODetailsSection.
''' </summary>
Public NotInheritable Class DRAVOLIOFormSection
    Public ReadOnly Property Title As ControlsBase
    Public ReadOnly Property Description As ControlsBase
    Public ReadOnly Property Fields As IReadOnlyList(Of DRAVOLIOFormField)
    Public ReadOnly Property Spacing As Single
    Public ReadOnly Property Padding As DRAVOLIOLayoutThickness
    Public ReadOnly Property Margin As DRAVOLIOLayoutThickness
    Public ReadOnly Property Key As String
    Public ReadOnly Property UseDefaultVisualPolish As Boolean

    ''' <summary>
    ''' Only the title is required. Fields may be Nothing or hold Nothing entries, which
    ''' NormalizeFields drops, so Fields is an empty read-only list rather than Nothing. Spacing
    ''' defaults to 10.
    ''' </summary>
    Public Sub New(
        title As ControlsBase,
        fields As IEnumerable(Of DRAVOLIOFormField),
        Optional description As ControlsBase = Nothing,
        Optional spacing As Single = 10,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True)

        If title Is Nothing Then Throw New ArgumentNullException(NameOf(title))

        Me.Title = title
        Me.Description = description
        Me.Fields = NormalizeFields(fields)
        Me.Spacing = SafeSpacing(spacing)
        Me.Padding = padding
        Me.Margin = margin
        Me.Key = If(key, String.Empty)
        Me.UseDefaultVisualPolish = useDefaultVisualPolish
    End Sub

    ''' <summary>
    ''' The title always comes first, then the description if present, then each field in the order
    ''' given. Spacing goes between the children inside the resolved padding. With no fields, the
    ''' section still shows its title.
    ''' </summary>
    Friend Function ToLayoutItem() As DRAVOLIOLayoutItem
        Dim sectionChildren As New List(Of DRAVOLIOLayoutItem)
        sectionChildren.Add(DRAVOLIOComposition.Item(Title, DRAVOLIOSizePolicy.Fill(1), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch, Nothing, ""))

        If Description IsNot Nothing Then
            sectionChildren.Add(DRAVOLIOComposition.Item(Description, DRAVOLIOSizePolicy.Fill(1), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch, Nothing, ""))
        End If

        For Each field As DRAVOLIOFormField In Fields
            If field IsNot Nothing Then sectionChildren.Add(field.ToLayoutItem())
        Next

        Dim sectionNode As IMASLayoutNode = DRAVOLIOComposition.Vertical(sectionChildren.ToArray(), Spacing, ResolveSectionPadding(Padding, UseDefaultVisualPolish), DRAVOLIOLayoutAlignment.Stretch)
        Return DRAVOLIOComposition.NodeItem(sectionNode, DRAVOLIOSizePolicy.Fill(1), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch, ResolveSectionMargin(Margin, UseDefaultVisualPolish), Key)
    End Function

    ''' <summary>
    ''' Copies the input into a new list and skips Nothing entries. Later changes to the caller's
    ''' collection therefore do not reach Fields.
    ''' </summary>
    Private Shared Function NormalizeFields(fields As IEnumerable(Of DRAVOLIOFormField)) As IReadOnlyList(Of DRAVOLIOFormField)
        Dim result As New List(Of DRAVOLIOFormField)
        If fields IsNot Nothing Then
            For Each field As DRAVOLIOFormField In fields
                If field IsNot Nothing Then result.Add(field)
            Next
        End If

        Return result.AsReadOnly()
    End Function

    ''' <summary>
    ''' With polish on, an all-zero padding becomes Symmetric(18, 14), where the details section
    ''' uses Symmetric(20, 16). Any nonzero side keeps the value as passed.
    ''' </summary>
    Private Shared Function ResolveSectionPadding(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then Return DRAVOLIOLayoutThickness.Symmetric(18, 14)
        Return value
    End Function

    ''' <summary>
    ''' With polish on, an all-zero margin becomes (0, 0, 0, 2), a bottom of 2 where the details
    ''' section uses 4.
    ''' </summary>
    Private Shared Function ResolveSectionMargin(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then Return New DRAVOLIOLayoutThickness(0, 0, 0, 2)
        Return value
    End Function

    ''' <summary>
    ''' True only when every side is exactly 0.
    ''' </summary>
    Private Shared Function IsEmptyThickness(value As DRAVOLIOLayoutThickness) As Boolean
        Return value.Left = 0 AndAlso value.Top = 0 AndAlso value.Right = 0 AndAlso value.Bottom = 0
    End Function

    Private Shared Function SafeSpacing(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0 Then Return 0
        Return value
    End Function
End Class
End Namespace
