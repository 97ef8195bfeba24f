' Describes a titled block of detail rows and turns it into layout. The constructor cleans its
' inputs once, and ToLayoutItem builds a vertical stack from the title, the description and each
' row's own ToLayoutItem. Padding and margin are stored as passed and are swapped for polish
' defaults only when the layout is built, so the stored properties can differ from what is laid
' out.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Collections.Generic
Imports JalriRex.Controls

Namespace JalriRex.Composition
''' <summary>
''' Immutable description of a titled block of detail rows. ToLayoutItem stacks the title, then the
''' description, then the rows, in that order. Unlike DRAVOLIOFormSection, the title is optional and is
''' left out when Nothing.
''' </summary>
Public NotInheritable Class DRAVOLIODetailsSection
    Public ReadOnly Property Title As ControlsBase
    Public ReadOnly Property Description As ControlsBase
    Public ReadOnly Property Rows As IReadOnlyList(Of DRAVOLIODetailsRow)
    Public ReadOnly Property Spacing As Single
    Public ReadOnly Property Padding As DRAVOLIOLayoutThickness
    Public ReadOnly Property Margin As DRAVOLIOLayoutThickness
    Public ReadOnly Property Key As String
    Public ReadOnly Property UseDefaultVisualPolish As Boolean

    ''' <summary>
    ''' Title and description may be Nothing. Rows may be Nothing or hold Nothing entries; those
    ''' entries are dropped, so Rows is never Nothing. A null key becomes an empty string, and
    ''' spacing is clamped by SafeSpacing.
    ''' </summary>
    Public Sub New(
        title As ControlsBase,
        rows As IEnumerable(Of DRAVOLIODetailsRow),
        Optional description As ControlsBase = Nothing,
        Optional spacing As Single = 12,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True)

        Me.Title = title
        Me.Description = description
        Me.Rows = NormalizeRows(rows)
        Me.Spacing = SafeSpacing(spacing)
        Me.Padding = padding
        Me.Margin = margin
        Me.Key = If(key, String.Empty)
        Me.UseDefaultVisualPolish = useDefaultVisualPolish
    End Sub

    ''' <summary>
    ''' The title and description take Fill(1) width at Auto height, and Spacing goes between all
    ''' children inside the resolved padding. With no title, no description and no rows, an empty
    ''' stack is still returned, with its padding and margin.
    ''' </summary>
    Friend Function ToLayoutItem() As DRAVOLIOLayoutItem
        Dim sectionChildren As New List(Of DRAVOLIOLayoutItem)
        If Title IsNot Nothing Then
            sectionChildren.Add(DRAVOLIOComposition.Item(Title, DRAVOLIOSizePolicy.Fill(1), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch, Nothing, ""))
        End If

        If Description IsNot Nothing Then
            sectionChildren.Add(DRAVOLIOComposition.Item(Description, DRAVOLIOSizePolicy.Fill(1), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch, Nothing, ""))
        End If

        For Each row As DRAVOLIODetailsRow In Rows
            If row IsNot Nothing Then sectionChildren.Add(row.ToLayoutItem())
        Next

        Dim sectionNode As IMASLayoutNode = DRAVOLIOComposition.Vertical(sectionChildren.ToArray(), Spacing, ResolveSectionPadding(Padding, UseDefaultVisualPolish), DRAVOLIOLayoutAlignment.Stretch)
        Return DRAVOLIOComposition.NodeItem(sectionNode, DRAVOLIOSizePolicy.Fill(1), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch, ResolveSectionMargin(Margin, UseDefaultVisualPolish), Key)
    End Function

    Private Shared Function NormalizeRows(rows As IEnumerable(Of DRAVOLIODetailsRow)) As IReadOnlyList(Of DRAVOLIODetailsRow)
        Dim result As New List(Of DRAVOLIODetailsRow)
        If rows IsNot Nothing Then
            For Each row As DRAVOLIODetailsRow In rows
                If row IsNot Nothing Then result.Add(row)
            Next
        End If

        Return result.AsReadOnly()
    End Function

    ''' <summary>
    ''' With polish on, an all-zero padding becomes Symmetric(20, 16), and any nonzero side keeps
    ''' the value as passed. An explicit zero padding therefore survives only when polish is off.
    ''' </summary>
    Private Shared Function ResolveSectionPadding(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then Return DRAVOLIOLayoutThickness.Symmetric(20, 16)
        Return value
    End Function

    ''' <summary>
    ''' The margin follows the same rule with a bottom of 4. For example, (0, 0, 0, 0) becomes (0,
    ''' 0, 0, 4), while (0, 0, 0, 1) is kept.
    ''' </summary>
    Private Shared Function ResolveSectionMargin(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
        If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then Return New DRAVOLIOLayoutThickness(0, 0, 0, 4)
        Return value
    End Function

    Private Shared Function IsEmptyThickness(value As DRAVOLIOLayoutThickness) As Boolean
        Return value.Left = 0 AndAlso value.Top = 0 AndAlso value.Right = 0 AndAlso value.Bottom = 0
    End Function

    ''' <summary>
    ''' NaN, infinities and negatives give 0, so -3 becomes 0 while 12.5 is kept.
    ''' </summary>
    Private Shared Function SafeSpacing(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0 Then Return 0
        Return value
    End Function
End Class
End Namespace
