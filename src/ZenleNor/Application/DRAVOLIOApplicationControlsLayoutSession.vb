' Keeps a window's controls laid out by re-running a caller-supplied page callback whenever the
' root host reports a measured surface or asks for a size-layout refresh, and once on demand
' through ApplyNow. Each pass converts the surface viewport to logical units and builds a fresh
' page builder inside the controls' retained-build admission bracket. It then arranges the node
' tree with one layout engine kept for the session's life, applies the plan, and reconciles which
' controls are layout-hosted. Host events are subscribed in the constructor and detached in
' Dispose, after which every path returns without work.
Imports System
Imports System.Collections.Generic
Imports ZenleNor.Controls
Imports ZenleNor.Host
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Application

Friend NotInheritable Class DRAVOLIOApplicationControlsLayoutSession
    Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
    Private ReadOnly _controls As DRAVOLIOApplicationWindowControls
    Private ReadOnly _buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)
    ''' <summary>
    ''' Optional; when Nothing, each pass takes the runtime size-profile service's current profile,
    ''' so scaling can change between passes.
    ''' </summary>
    Private ReadOnly _fixedSizeProfile As ZenleNor.Layout.DRAVOLIOSizeProfile
    Private ReadOnly _engine As New DRAVOLIOLayoutEngine()
    Private _disposed As Boolean
    ''' <summary>
    ''' Re-entrancy guard held for the whole of ApplyCore, so a host event raised while a pass is
    ''' running returns False instead of starting a nested pass.
    ''' </summary>
    Private _isApplying As Boolean

    Friend Sub New(rootHost As DRAVOLIOSkiaRootHost,
                   controls As DRAVOLIOApplicationWindowControls,
                   buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder),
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
    ''' Synchronous pass whose failures surface as an InvalidOperationException wrapping the cause;
    ''' a skipped pass or one with diagnostic errors still returns False without throwing.
    ''' </summary>
    Friend Function ApplyNow() As Boolean
        Return ApplyCore(throwOnError:=True)
    End Function

    ''' <summary>
    ''' Idempotent. Removing the handlers stops the root host's events from calling into this
    ''' session; neither the host nor the controls are disposed.
    ''' </summary>
    Friend Sub Dispose()
        If _disposed Then Return
        _disposed = True
        RemoveHandler _rootHost.SurfaceMeasured, AddressOf RootHost_SurfaceMeasured
        RemoveHandler _rootHost.SizeLayoutRefreshRequested, AddressOf RootHost_SizeLayoutRefreshRequested
    End Sub

    ''' <summary>
    ''' The measured size is ignored because the pass re-reads the viewport itself; errors are
    ''' swallowed because this runs from a host event.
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
        ' A fixed profile is normalized on every pass, so callers may hand in an unnormalized one.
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
            ' Viewports of one logical unit or less in either dimension skip the pass; e.g. bounds
            ' of 1 x 600 return False before the callback runs, so controls keep their previous
            ' placement.
            If logicalBounds.IsEmpty OrElse logicalBounds.Width <= 1.0F OrElse logicalBounds.Height <= 1.0F Then Return False

            Dim builder As New DRAVOLIOApplicationLayoutPageBuilder()
            ' The Finally guarantees the End call runs even when the callback throws, keeping the
            ' admission bracket balanced.
            _controls.BeginRetainedLayoutBuildAdmissionInternal()
            Try
                _buildAction.Invoke(builder)
            Finally
                _controls.EndRetainedLayoutBuildAdmissionInternal()
            End Try

            Dim layoutHostedControls As New List(Of DRAVOLIOControlBase)()
            ' Controls placed by this build are gathered now and handed to the reconcile step once
            ' the plan has been applied.
            builder.CollectControls(layoutHostedControls)

            Dim diagnostics As New DRAVOLIOSizeLayoutDiagnosticBag()
            Dim context As JalriRexContext = _rootHost.ThemeHostCore.TryGetContext()
            Dim resolvedProfile As ZenleNor.Layout.DRAVOLIOSizeProfile = ResolveSizeProfile()
            Dim textMeasure As IMASTextMeasureContract = Nothing
            Dim integration As DRAVOLIOSizeLayoutIntegrationContext = DRAVOLIOSizeLayoutIntegrationGateway.Create(context,
                                                                                                       resolvedProfile,
                                                                                                       _rootHost.GetDpi(),
                                                                                                       textMeasure)
            Dim layoutContext As New DRAVOLIOLayoutContext(logicalBounds, integration, diagnostics)
            ' The node tree is built against the same resolved profile that feeds the integration
            ' context, so spacing scaling and size resolution agree.
            Dim plan As DRAVOLIOLayoutPlan = _engine.Arrange(builder.BuildNode(resolvedProfile), layoutContext)
            ' Arrange errors stop the pass before any control is resized or reconciled.
            If diagnostics.HasErrors Then Return False

            Dim sizeApplied As Boolean = _controls.TryApplySizeLayoutPlanInternal(plan, diagnostics, Nothing)
            If diagnostics.HasErrors Then Return False

            Dim layoutMembershipChanged As Boolean = _controls.ReconcileLayoutHostedControlsInternal(layoutHostedControls)
            ' One invalidate covers both kinds of change; when nothing changed, no redraw is
            ' requested.
            If sizeApplied OrElse layoutMembershipChanged Then _rootHost.RequestInvalidate()
            Return Not diagnostics.HasErrors
        Catch ex As Exception
            ' ApplyNow callers receive the wrapped exception, while event-driven passes hand it to
            ' the silencer and return False.
            If throwOnError Then Throw New InvalidOperationException("DRAVOLIOApplicationWindow.Controls.LayoutPage failed while building or applying the official DRAVOLIOLayout plan.", ex)
            ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "Application.Controls.LayoutPage.ResizeApply", ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            Return False
        Finally
            ' Cleared in Finally so that neither an exception nor an early Return leaves the guard
            ' set, which would block every later pass.
            _isApplying = False
        End Try
    End Function
End Class

End Namespace
