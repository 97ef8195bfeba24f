' Builds a two-pane layout: a narrative pane and a surface pane, each a vertical stack of control
' entries or grids, joined by a split-pane node with a scaled gap and the narrative width tokens.
' Pane contents are stored as untyped objects and dispatched by TryCast both when building nodes
' and when collecting controls, so only control entries and grid builders contribute and anything
' else is skipped. When only one pane has content, its stack is returned alone without a split;
' when neither does, BuildNode returns Nothing.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports ZenleNor.Controls
Imports ZenleNor.Layout

Namespace ZenleNor.Application

Public NotInheritable Class DRAVOLIOApplicationSplitPaneLayoutBuilder
    ''' <summary>
    ''' Holds control entries and grid builders in insertion order, which becomes the top-to-bottom
    ''' stacking order.
    ''' </summary>
    Private ReadOnly _narrative As New List(Of Object)
    Private ReadOnly _surface As New List(Of Object)
    ''' <summary>
    ''' Unscaled base values that BuildNode scales by the size profile; only the gap has setters, so
    ''' both pane spacings stay at 10.
    ''' </summary>
    Private _gap As Single = 14.0F
    Private _narrativeSpacing As Single = 10.0F
    Private _surfaceSpacing As Single = 10.0F

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Gap(value As Single) As DRAVOLIOApplicationSplitPaneLayoutBuilder
        ' This overload clamps a raw value through SafeNonNegative, while the token overload below
        ' resolves a spacing token to its base value.
        _gap = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(value)
        Return Me
    End Function

    Public Function Gap(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationSplitPaneLayoutBuilder
        _gap = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
        Return Me
    End Function

    ''' <summary>
    ''' An alias for Gap: it sets the space between the two panes, not the spacing within them.
    ''' </summary>
    Public Function Spacing(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationSplitPaneLayoutBuilder
        Return Gap(value)
    End Function

    Public Function AddNarrative(control As DRAVOLIOControlBase, Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationSplitPaneLayoutBuilder
        ' A Nothing control is ignored so the chain can continue; entries are always added with
        ' Stretch cross alignment.
        If control IsNot Nothing Then _narrative.Add(New DRAVOLIOApplicationLayoutControlEntry(control, sizeIntent, DRAVOLIOLayoutCrossAlignment.Stretch))
        Return Me
    End Function

    Public Function AddSurface(control As DRAVOLIOControlBase, Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationSplitPaneLayoutBuilder
        If control IsNot Nothing Then _surface.Add(New DRAVOLIOApplicationLayoutControlEntry(control, sizeIntent, DRAVOLIOLayoutCrossAlignment.Stretch))
        Return Me
    End Function

    Friend Function AddSurfaceGrid(columns As Integer, kind As DRAVOLIOApplicationControlSurfaceSizeKind, ParamArray controls As DRAVOLIOControlBase()) As DRAVOLIOApplicationSplitPaneLayoutBuilder
        ' Column count is clamped to at least one, so columns = 0 gives a one-column grid; every
        ' control in it shares the size resolved from kind.
        Dim grid As New DRAVOLIOApplicationLayoutGridBuilder(Math.Max(1, columns))
        grid.Gap(DRAVOLIOLayoutSpacing.Medium)

        If controls IsNot Nothing Then
            Dim size As DRAVOLIOSize = DRAVOLIOApplicationLayoutPolicy.ResolveControlSurfaceSize(kind)
            For Each control As DRAVOLIOControlBase In controls
                If control IsNot Nothing Then grid.Add(control, size)
            Next
        End If

        ' The grid is appended even when controls is Nothing or every element is Nothing.
        _surface.Add(grid)
        Return Me
    End Function

    Friend Function BuildNode(Optional sizeProfile As ZenleNor.Layout.DRAVOLIOSizeProfile = Nothing) As ZenleNor.Layout.DRAVOLIOLayoutNode
        Dim resolvedProfile As ZenleNor.Layout.DRAVOLIOSizeProfile = ZenleNor.Layout.DRAVOLIOSizeProfile.Normalize(sizeProfile)
        Dim children As New List(Of ZenleNor.Layout.DRAVOLIOLayoutNode)()
        Dim narrative As ZenleNor.Layout.DRAVOLIOLayoutNode = BuildPaneNode(_narrative, _narrativeSpacing, resolvedProfile)
        If narrative IsNot Nothing Then children.Add(narrative)
        Dim surface As ZenleNor.Layout.DRAVOLIOLayoutNode = BuildPaneNode(_surface, _surfaceSpacing, resolvedProfile)
        If surface IsNot Nothing Then children.Add(surface)
        ' With only one pane filled, e.g. surface items alone, that pane's stack is returned
        ' directly and the gap and width tokens go unused.
        If children.Count = 0 Then Return Nothing
        If children.Count = 1 Then Return children(0)
        ' Both panes are non-Nothing here, since a count of two means both stacks were added.
        Return ZenleNor.Layout.DRAVOLIOLayoutBuilder.SplitPane(narrative, surface, ZenleNor.Layout.DRAVOLIOLayoutSpacingResolver.ScaleLength(_gap, resolvedProfile), ZenleNor.Layout.DRAVOLIOLayoutInset.Empty, ZenleNor.Layout.DRAVOLIOApplicationLayoutSizeTokens.NarrativeSurfaceNarrativePreferredWidth, ZenleNor.Layout.DRAVOLIOApplicationLayoutSizeTokens.NarrativeSurfaceMinimumSplitWidth)
    End Function

    Friend Sub CollectControls(target As IList(Of DRAVOLIOControlBase))
        If target Is Nothing Then Return
        CollectPaneControls(_narrative, target)
        CollectPaneControls(_surface, target)
    End Sub

    ''' <summary>
    ''' Child nodes that come back Nothing are dropped; a pane with no usable children yields
    ''' Nothing, which BuildNode treats as an absent pane.
    ''' </summary>
    Private Shared Function BuildPaneNode(children As IEnumerable(Of Object), spacing As Single,
                                          profile As ZenleNor.Layout.DRAVOLIOSizeProfile) As ZenleNor.Layout.DRAVOLIOLayoutNode
        Dim childrenNodes As New List(Of ZenleNor.Layout.DRAVOLIOLayoutNode)()
        If children IsNot Nothing Then
            For Each child As Object In children
                Dim childNode As ZenleNor.Layout.DRAVOLIOLayoutNode = BuildPaneChildNode(child, profile)
                If childNode IsNot Nothing Then childrenNodes.Add(childNode)
            Next
        End If

        If childrenNodes.Count = 0 Then Return Nothing
        Return ZenleNor.Layout.DRAVOLIOLayoutBuilder.StackVertical(childrenNodes, ZenleNor.Layout.DRAVOLIOLayoutSpacingResolver.ScaleLength(spacing, profile), ZenleNor.Layout.DRAVOLIOLayoutInset.Empty, ZenleNor.Layout.DRAVOLIOLayoutCrossAlignment.Stretch, ZenleNor.Layout.DRAVOLIOLayoutGroupSizingMode.Intrinsic, ZenleNor.Layout.DRAVOLIOLayoutMainAlignment.Start)
    End Function

    Private Shared Function BuildPaneChildNode(child As Object, profile As ZenleNor.Layout.DRAVOLIOSizeProfile) As ZenleNor.Layout.DRAVOLIOLayoutNode
        Dim controlEntry As DRAVOLIOApplicationLayoutControlEntry = TryCast(child, DRAVOLIOApplicationLayoutControlEntry)
        ' Control entries build without the profile; only grids receive it.
        If controlEntry IsNot Nothing Then Return controlEntry.BuildNode()
        Dim grid As DRAVOLIOApplicationLayoutGridBuilder = TryCast(child, DRAVOLIOApplicationLayoutGridBuilder)
        If grid IsNot Nothing Then Return grid.BuildNode(profile)
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same dispatch as BuildPaneChildNode, so the collected controls match the kinds of
    ''' child that produce nodes.
    ''' </summary>
    Private Shared Sub CollectPaneControls(children As IEnumerable(Of Object), target As IList(Of DRAVOLIOControlBase))
        If children Is Nothing OrElse target Is Nothing Then Return
        For Each child As Object In children
            Dim controlEntry As DRAVOLIOApplicationLayoutControlEntry = TryCast(child, DRAVOLIOApplicationLayoutControlEntry)
            If controlEntry IsNot Nothing Then
                controlEntry.CollectControls(target)
            Else
                Dim grid As DRAVOLIOApplicationLayoutGridBuilder = TryCast(child, DRAVOLIOApplicationLayoutGridBuilder)
                If grid IsNot Nothing Then grid.CollectControls(target)
            End If
        Next
    End Sub
End Class

End Namespace
