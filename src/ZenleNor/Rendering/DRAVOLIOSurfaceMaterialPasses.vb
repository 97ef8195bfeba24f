' Defines what a native material rule works with: a pass record, a contributor that collects
' material rules and pass contributors keyed by integer priority, and an abstract pass builder. A
' registered rule applier fills a contributor. ApplyMaterialRules then runs every rule against a
' target. AppendPasses lets each contributor add passes to one shared list, and both of these run
' in ascending priority order.
Imports System
Imports System.Collections.Generic
Imports SkiaSharp

Namespace ZenleNor.Rendering
    Friend Delegate Sub DRAVOLIOSurfacePaintPassDelegate(canvas As SKCanvas, bounds As SKRect, context As DRAVOLIOSurfaceMaterialContext, palette As DRAVOLIOSurfaceMaterialPalette)
    Friend Delegate Sub DRAVOLIOSurfaceMaterialRuleDelegate(target As DRAVOLIOSurfaceMaterialTarget)
    Friend Delegate Sub DRAVOLIOSurfaceMaterialPassContributor(target As DRAVOLIOSurfaceMaterialTarget, passes As List(Of DRAVOLIOSurfaceMaterialPass))

    ''' <summary>
    ''' PlanePath and BlendMode are nullable, so a pass can leave either unset; Priority defaults to
    ''' 0 and is only stored here, not used for ordering.
    ''' </summary>
    Friend Structure DRAVOLIOSurfaceMaterialPass
        Public ReadOnly PlanePath As System.Nullable(Of DRAVOLIOSurfacePlanePath)
        Public ReadOnly BlendMode As System.Nullable(Of SKBlendMode)
        Public ReadOnly Painter As DRAVOLIOSurfacePaintPassDelegate
        Public ReadOnly Priority As Integer

        Public Sub New(
            planePath As System.Nullable(Of DRAVOLIOSurfacePlanePath),
            blendMode As System.Nullable(Of SKBlendMode),
            painter As DRAVOLIOSurfacePaintPassDelegate,
            Optional priority As Integer = 0)
            Me.PlanePath = planePath
            Me.BlendMode = blendMode
            Me.Painter = painter
            Me.Priority = priority
        End Sub
    End Structure

    Friend NotInheritable Class DRAVOLIOSurfaceMaterialRuleContributor
        ''' <summary>
        ''' Keyed by priority, so iteration is ascending and each priority holds at most one rule.
        ''' </summary>
        Private ReadOnly _materialRules As New SortedList(Of Integer, DRAVOLIOSurfaceMaterialRuleDelegate)
        Private ReadOnly _passContributors As New SortedList(Of Integer, DRAVOLIOSurfaceMaterialPassContributor)

        Public Sub ConfigureMaterial(priority As Integer, rule As DRAVOLIOSurfaceMaterialRuleDelegate)
            If rule Is Nothing Then
                Return
            End If

            ' Assigning through the indexer replaces any rule already at this priority, so two
            ' calls with priority 10 leave only the second rule.
            _materialRules(priority) = rule
        End Sub

        Public Sub AddPassContributor(priority As Integer, contributor As DRAVOLIOSurfaceMaterialPassContributor)
            If contributor Is Nothing Then
                Return
            End If

            _passContributors(priority) = contributor
        End Sub

        ''' <summary>
        ''' Rules run in ascending priority order, so rules registered at 20, -5 and 10 run as -5,
        ''' 10, 20.
        ''' </summary>
        Friend Sub ApplyMaterialRules(target As DRAVOLIOSurfaceMaterialTarget)
            For Each rule In _materialRules.Values
                rule(target)
            Next
        End Sub

        ''' <summary>
        ''' Every contributor receives the same list and appends in ascending priority order, so a
        ''' lower priority's passes come first unless a contributor reorders the list.
        ''' </summary>
        Friend Sub AppendPasses(target As DRAVOLIOSurfaceMaterialTarget, passes As List(Of DRAVOLIOSurfaceMaterialPass))
            For Each contributor In _passContributors.Values
                contributor(target, passes)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Base for types that add the passes for a target into a list supplied by the caller.
    ''' </summary>
    Friend MustInherit Class DRAVOLIOSurfaceMaterialPassBuilder
        Public MustOverride Sub AddPasses(
            target As DRAVOLIOSurfaceMaterialTarget,
            passes As List(Of DRAVOLIOSurfaceMaterialPass))
    End Class
End Namespace
