' Groups control entries into one section node, with spacing between them and padding around them,
' both scaled by the size profile when the node is built.
Imports System
Imports System.Collections.Generic
Imports ZenleNor.Controls
Imports ZenleNor.Layout

Namespace ZenleNor.Application

Friend NotInheritable Class DRAVOLIOApplicationLayoutSectionEntry
    Private ReadOnly _children As List(Of DRAVOLIOApplicationLayoutControlEntry)
    Private ReadOnly _spacing As Single
    Private ReadOnly _padding As DRAVOLIOLayoutInset

    Friend Sub New(children As IEnumerable(Of DRAVOLIOApplicationLayoutControlEntry), spacing As Single, padding As DRAVOLIOLayoutInset)
        ' Children are copied into a private list, so later changes to the passed sequence do not
        ' affect the section; Nothing yields an empty section.
        _children = New List(Of DRAVOLIOApplicationLayoutControlEntry)()
        If children IsNot Nothing Then _children.AddRange(children)
        ' Spacing is clamped through the page builder's non-negative helper, while padding is
        ' stored as given.
        _spacing = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(spacing)
        _padding = padding
    End Sub

    Friend Function BuildNode(Optional sizeProfile As ZenleNor.Layout.DRAVOLIOSizeProfile = Nothing) As DRAVOLIOLayoutNode
        ' Scaling happens here at build time rather than at construction, so the same section
        ' rebuilt under a different profile gets different spacing and padding.
        Dim resolvedProfile As ZenleNor.Layout.DRAVOLIOSizeProfile = ZenleNor.Layout.DRAVOLIOSizeProfile.Normalize(sizeProfile)
        Dim children As New List(Of DRAVOLIOLayoutNode)()
        For Each child As DRAVOLIOApplicationLayoutControlEntry In _children
            children.Add(child.BuildNode())
        Next

        Return DRAVOLIOLayoutBuilder.Section(children, DRAVOLIOLayoutSpacingResolver.ScaleLength(_spacing, resolvedProfile), DRAVOLIOLayoutSpacingResolver.ScaleInset(_padding, resolvedProfile))
    End Function

    Friend Sub CollectControls(target As IList(Of DRAVOLIOControlBase))
        If target Is Nothing Then Return
        For Each child As DRAVOLIOApplicationLayoutControlEntry In _children
            child.CollectControls(target)
        Next
    End Sub
End Class

End Namespace
