' Holds an immutable settings section and turns it into one vertical layout node. The constructor
' cleans its inputs once: null rows are dropped, spacing is forced to a finite non-negative value,
' and a null key becomes empty. ToLayoutItem then stacks the optional title, the optional
' description and each row in that order, and wraps the stack in a node item that carries the
' section key. When default polish is on, a padding or margin whose four sides are all zero is
' swapped for fixed values at that point, so the stored Padding and Margin keep what the caller
' passed.
Imports JalriRex.Controls

Namespace JalriRex.Composition
    Public NotInheritable Class DRAVOLIOSettingsSection
        Public ReadOnly Property Title As ControlsBase
        Public ReadOnly Property Description As ControlsBase
        Public ReadOnly Property Rows As IReadOnlyList(Of DRAVOLIOSettingsRow)
        Public ReadOnly Property Spacing As Single
        Public ReadOnly Property Padding As DRAVOLIOLayoutThickness
        Public ReadOnly Property Margin As DRAVOLIOLayoutThickness
        Public ReadOnly Property Key As String
        Public ReadOnly Property UseDefaultVisualPolish As Boolean

        Public Sub New(title As ControlsBase,
                       rows As IEnumerable(Of DRAVOLIOSettingsRow),
                       Optional description As ControlsBase = Nothing,
                       Optional spacing As Single = 12.0F,
                       Optional padding As DRAVOLIOLayoutThickness = Nothing,
                       Optional margin As DRAVOLIOLayoutThickness = Nothing,
                       Optional key As String = "",
                       Optional useDefaultVisualPolish As Boolean = True)
            Me.Title = title
            Me.Description = description
            ' Rows is a new read-only list built here, so later changes to the caller's sequence
            ' don't reach the section, and a Nothing sequence gives an empty list.
            Me.Rows = NormalizeRows(rows)
            Me.Spacing = SafeSpacing(spacing)
            Me.Padding = padding
            Me.Margin = margin
            Me.Key = If(key, String.Empty)
            Me.UseDefaultVisualPolish = useDefaultVisualPolish
        End Sub

        ''' <summary>
        ''' Title and description are added only when present, each with Fill(1) and Auto size
        ''' policies, Stretch alignment and an empty key, while each row supplies its own layout
        ''' item.
        ''' </summary>
        Friend Function ToLayoutItem() As DRAVOLIOLayoutItem
            Dim children As New List(Of DRAVOLIOLayoutItem)

            If Title IsNot Nothing Then
                children.Add(DRAVOLIOComposition.Item(Title, DRAVOLIOSizePolicy.Fill(1.0F), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch, Nothing, ""))
            End If

            If Description IsNot Nothing Then
                children.Add(DRAVOLIOComposition.Item(Description, DRAVOLIOSizePolicy.Fill(1.0F), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch, Nothing, ""))
            End If

            For Each row In Rows
                If row IsNot Nothing Then
                    children.Add(row.ToLayoutItem())
                End If
            Next

            Return DRAVOLIOComposition.NodeItem(
                DRAVOLIOComposition.Vertical(children.ToArray(), Spacing, ResolveSectionPadding(Padding, UseDefaultVisualPolish), DRAVOLIOLayoutAlignment.Stretch),
                DRAVOLIOSizePolicy.Fill(1.0F),
                DRAVOLIOSizePolicy.Auto(),
                DRAVOLIOLayoutAlignment.Stretch,
                ResolveSectionMargin(Margin, UseDefaultVisualPolish),
                Key)
        End Function

        Private Shared Function NormalizeRows(rows As IEnumerable(Of DRAVOLIOSettingsRow)) As IReadOnlyList(Of DRAVOLIOSettingsRow)
            Dim normalized As New List(Of DRAVOLIOSettingsRow)
            If rows IsNot Nothing Then
                For Each row In rows
                    If row IsNot Nothing Then normalized.Add(row)
                Next
            End If
            Return normalized.AsReadOnly()
        End Function

        Private Shared Function ResolveSectionPadding(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            ' An explicit all-zero padding can't be kept while polish is on, because it can't be
            ' told apart from an unset one, so a section that needs zero padding must pass
            ' useDefaultVisualPolish as False.
            If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
                Return DRAVOLIOLayoutThickness.Symmetric(20, 16)
            End If
            Return value
        End Function

        Private Shared Function ResolveSectionMargin(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            ' The margin follows the same rule as the padding: with polish on, an all-zero margin
            ' becomes the fixed thickness (0, 0, 0, 4).
            If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
                Return New DRAVOLIOLayoutThickness(0, 0, 0, 4)
            End If
            Return value
        End Function

        Private Shared Function IsEmptyThickness(value As DRAVOLIOLayoutThickness) As Boolean
            Return value.Left = 0 AndAlso value.Top = 0 AndAlso value.Right = 0 AndAlso value.Bottom = 0
        End Function

        Private Shared Function SafeSpacing(value As Single) As Single
            ' For example, NaN, either infinity or -3 all become 0, while the default 12 is kept,
            ' so Vertical only ever receives a finite spacing of zero or more.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
                Return 0.0F
            End If
            Return value
        End Function
    End Class
End Namespace
