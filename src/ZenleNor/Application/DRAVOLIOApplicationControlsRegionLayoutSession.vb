' Keeps a window's controls laid out in explicit rectangular regions, re-running a caller-supplied
' regions callback on each host surface measurement or size-layout refresh, and once on demand
' through ApplyNow. Each pass builds a fresh regions builder inside the controls' retained-build
' admission bracket. It arranges each region's page separately within that region's own logical
' bounds, using the session's single layout engine and one shared diagnostics bag. Every region's
' control slots are merged into one plan sized to the whole surface, which is applied before the
' set of layout-hosted controls is reconciled. Handlers are attached in the constructor and
' detached in Dispose.
Imports System
Imports System.Collections.Generic
Imports ZenleNor.Controls
Imports ZenleNor.Host
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Application

Friend NotInheritable Class DRAVOLIOApplicationControlsRegionLayoutSession
    Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
    Private ReadOnly _controls As DRAVOLIOApplicationWindowControls
    Private ReadOnly _buildAction As Action(Of DRAVOLIOApplicationLayoutRegionsBuilder)
    Private ReadOnly _fixedSizeProfile As ZenleNor.Layout.DRAVOLIOSizeProfile
    Private ReadOnly _engine As New DRAVOLIOLayoutEngine()
    Private _disposed As Boolean
    ''' <summary>
    ''' Re-entrancy guard held for the whole of ApplyCore, so a host event arriving during a pass
    ''' returns False instead of nesting.
    ''' </summary>
    Private _isApplying As Boolean

    Friend Sub New(rootHost As DRAVOLIOSkiaRootHost,
                   controls As DRAVOLIOApplicationWindowControls,
                   buildAction As Action(Of DRAVOLIOApplicationLayoutRegionsBuilder),
                   fixedSizeProfile As ZenleNor.Layout.DRAVOLIOSizeProfile)
        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
        If controls Is Nothing Then Throw New ArgumentNullException(NameOf(controls))
        If buildAction Is Nothing Then Throw New ArgumentNullException(NameOf(buildAction))
        _rootHost = rootHost
        _controls = controls
        _buildAction = buildAction
        _fixedSizeProfile = fixedSizeProfile
        AddHandler _rootHost.SurfaceMeasured, AddressOf RootHost_SurfaceMeasured
        AddHandler _rootHost.SizeLayoutRefreshRequested, AddressOf RootHost_SizeLayoutRefreshRequested
    End Sub

    ''' <summary>
    ''' Throws an InvalidOperationException wrapping any failure; skipped or diagnostic-failed
    ''' passes return False.
    ''' </summary>
    Friend Function ApplyNow() As Boolean
        Return ApplyCore(throwOnError:=True)
    End Function

    ''' <summary>
    ''' Idempotent; after this, both event handlers return early and the host no longer calls into
    ''' the session.
    ''' </summary>
    Friend Sub Dispose()
        If _disposed Then Return
        _disposed = True
        RemoveHandler _rootHost.SurfaceMeasured, AddressOf RootHost_SurfaceMeasured
        RemoveHandler _rootHost.SizeLayoutRefreshRequested, AddressOf RootHost_SizeLayoutRefreshRequested
    End Sub

    ''' <summary>
    ''' The reported size is unused because the pass reads the viewport again; failures are
    ''' swallowed since this runs from a host event.
    ''' </summary>
    Private Sub RootHost_SurfaceMeasured(sizePx As SKSizeI)
        If _disposed Then Return
        ApplyCore(throwOnError:=False)
    End Sub

    Private Sub RootHost_SizeLayoutRefreshRequested(reason As String)
        If _disposed Then Return
        ApplyCore(throwOnError:=False)
    End Sub

    Private Function ResolveSizeProfile() As ZenleNor.Layout.DRAVOLIOSizeProfile
        ' A fixed profile is normalized on each pass; without one, the runtime service's current
        ' profile is used.
        If _fixedSizeProfile IsNot Nothing Then Return ZenleNor.Layout.DRAVOLIOSizeProfile.Normalize(_fixedSizeProfile)
        Return ZenleNor.Layout.DRAVOLIORuntimeSizeProfileService.Current
    End Function

    Private Function ApplyCore(throwOnError As Boolean) As Boolean
        If _disposed OrElse _isApplying OrElse _rootHost.IsDisposed Then Return False

        _isApplying = True
        Try
            _rootHost.EnsureThemeContextForComposition()
            Dim surfacePx As SKRect = _rootHost.GetSurfaceViewportPx(0.0F)
            Dim logicalBounds As SKRect = _rootHost.PxToLogical(surfacePx)
            ' A surface of one logical unit or less in either dimension skips the pass before the
            ' callback runs, leaving existing placement untouched.
            If logicalBounds.IsEmpty OrElse logicalBounds.Width <= 1.0F OrElse logicalBounds.Height <= 1.0F Then Return False

            Dim builder As New DRAVOLIOApplicationLayoutRegionsBuilder()
            ' Balanced by the Finally even when the callback throws.
            _controls.BeginRetainedLayoutBuildAdmissionInternal()
            Try
                _buildAction.Invoke(builder)
            Finally
                _controls.EndRetainedLayoutBuildAdmissionInternal()
            End Try

            Dim layoutHostedControls As New List(Of DRAVOLIOControlBase)()
            builder.CollectControls(layoutHostedControls)

            Dim diagnostics As New DRAVOLIOSizeLayoutDiagnosticBag()
            Dim context As JalriRexContext = _rootHost.ThemeHostCore.TryGetContext()
            Dim resolvedProfile As ZenleNor.Layout.DRAVOLIOSizeProfile = ResolveSizeProfile()
            Dim textMeasure As IMASTextMeasureContract = Nothing
            Dim integration As DRAVOLIOSizeLayoutIntegrationContext = DRAVOLIOSizeLayoutIntegrationGateway.Create(context,
                                                                                                       resolvedProfile,
                                                                                                       _rootHost.GetDpi(),
                                                                                                       textMeasure)
            ' Merged slot map keyed by control, so a control can hold only one slot across all
            ' regions.
            Dim slots As New Dictionary(Of DRAVOLIOControlBase, DRAVOLIOLayoutSlot)()
            For Each region As DRAVOLIOApplicationLayoutRegionEntry In builder.Entries
                ' Bounds were already sanitized by the builder; this drops any remaining empty or
                ' non-positive region silently, with no diagnostic.
                If region Is Nothing OrElse region.BoundsLogical.IsEmpty OrElse region.BoundsLogical.Width <= 0.0F OrElse region.BoundsLogical.Height <= 0.0F Then Continue For
                ' Each region gets its own context whose bounds are the region rectangle, so its
                ' page is arranged within that area rather than the full surface.
                Dim layoutContext As New DRAVOLIOLayoutContext(region.BoundsLogical, integration, diagnostics)
                Dim regionPlan As DRAVOLIOLayoutPlan = _engine.Arrange(region.BuildNode(resolvedProfile), layoutContext)
                ' The shared helper decides whether a missing plan blocks this region; a blocked
                ' region contributes no slots.
                If DRAVOLIOApplicationWindowControls.ShouldBlockMissingApplicationRegionLayoutPlan(regionPlan,
                                                                                             diagnostics,
                                                                                             "DRAVOLIOLayout.RegionPlanMissing",
                                                                                             "An explicit Application layout region did not produce a DRAVOLIOLayout plan.") Then Continue For

                For Each kvp As KeyValuePair(Of DRAVOLIOControlBase, DRAVOLIOLayoutSlot) In regionPlan.Slots
                    If kvp.Key Is Nothing OrElse kvp.Value Is Nothing Then Continue For
                    ' First region wins. A button placed in regions A and B keeps A's slot and
                    ' records an error, and that error then aborts the whole pass at the HasErrors
                    ' check below.
                    If slots.ContainsKey(kvp.Key) Then
                        diagnostics.AddError("DRAVOLIOLayout.RegionDuplicateControl",
                                             "The same control was assigned to more than one explicit layout region.",
                                             "Type=" & kvp.Key.GetType().Name)
                    Else
                        slots(kvp.Key) = kvp.Value
                    End If
                Next
            Next

            ' Errors from any region, including duplicates, stop the pass before any control is
            ' resized, so a faulty region never half-applies.
            If diagnostics.HasErrors Then Return False

            ' The merged plan is sized to the full logical surface, e.g. 800 x 600, even when the
            ' regions cover only part of it; controls in no region get no slot in this plan.
            Dim plan As New DRAVOLIOLayoutPlan(New SKSize(logicalBounds.Width, logicalBounds.Height), slots)
            Dim sizeApplied As Boolean = _controls.TryApplySizeLayoutPlanInternal(plan, diagnostics, Nothing)
            If diagnostics.HasErrors Then Return False

            ' Reconciliation runs only after the merged plan applied without errors.
            Dim layoutMembershipChanged As Boolean = _controls.ReconcileLayoutHostedControlsInternal(layoutHostedControls)
            If sizeApplied OrElse layoutMembershipChanged Then _rootHost.RequestInvalidate()
            Return Not diagnostics.HasErrors
        Catch ex As Exception
            ' ApplyNow gets the wrapped exception, while event-driven passes log through the
            ' silencer and return False.
            If throwOnError Then Throw New InvalidOperationException("DRAVOLIOApplicationWindow.Controls.LayoutRegions failed while building or applying the official DRAVOLIOLayout region plan.", ex)
            ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "Application.Controls.LayoutRegions.ResizeApply", ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            Return False
        Finally
            ' Always cleared, including on early Return and exceptions, so later passes are not
            ' blocked.
            _isApplying = False
        End Try
    End Function
End Class

End Namespace
