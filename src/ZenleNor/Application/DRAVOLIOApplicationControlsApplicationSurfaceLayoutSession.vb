' Builds the application-surface layout by running a caller-supplied build action against a fresh
' builder, then arranging each region's controls and merging them into one plan. That plan is
' applied to the window's controls. The session also paints the whole-surface background and each
' region's card background before controls are drawn, and the workspace scroll visuals after them.
' A layout pass runs on ApplyNow, when the host reports a measured surface or asks for a size
' refresh, and when the workspace scroll state calls back. The rendering side reads the background
' list that the last successful pass stored, and a reentrancy flag stops a pass from starting
' inside another. Dispose detaches every host hook before releasing the painters.
Imports ZenleNor.Components
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Host
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Application
''' <summary>
''' Both styles are currently DRAVOLIOCardVisualStyle.Default.
''' </summary>
Friend NotInheritable Class DRAVOLIOApplicationSurfaceBackgroundRegistry
    ''' <summary>
    ''' Both properties are constant. The session keeps one registry and hands it to every builder
    ''' it creates in ApplyCore.
    ''' </summary>
    Friend ReadOnly Property CommandBackgroundVisualStyle() As DRAVOLIOCardVisualStyle
        Get
            Return DRAVOLIOCardVisualStyle.Default
        End Get
    End Property

    Friend ReadOnly Property RegionBackgroundVisualStyle() As DRAVOLIOCardVisualStyle
        Get
            Return DRAVOLIOCardVisualStyle.Default
        End Get
    End Property

End Class

''' <summary>
''' Immutable record of one rectangle to paint behind controls, in logical units.
''' RootHost_RenderBeforeControls converts it to pixels at draw time.
''' </summary>
Friend NotInheritable Class DRAVOLIOApplicationSurfaceBackgroundEntry
    Friend ReadOnly Property BoundsLogical() As SKRect

    Friend ReadOnly Property VisualStyle() As DRAVOLIOCardVisualStyle

    Friend ReadOnly Property SurfaceMaterialKey() As String

    Friend Sub New(boundsLogical As SKRect, visualStyle As DRAVOLIOCardVisualStyle, Optional surfaceMaterialKey As String = Nothing)
        Me.BoundsLogical = boundsLogical
        Me.VisualStyle = visualStyle
        ' The key is normalized once at construction, so later comparisons and drawing see the
        ' stored form rather than the raw argument.
        Me.SurfaceMaterialKey = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(surfaceMaterialKey)
    End Sub
End Class

''' <summary>
''' Result of one builder pass: the regions to arrange and the backgrounds to paint for the current
''' viewport.
''' </summary>
Friend NotInheritable Class DRAVOLIOApplicationSurfaceLayoutModel
    Private ReadOnly _regionEntries As IReadOnlyList(Of DRAVOLIOApplicationLayoutRegionEntry)
    Private ReadOnly _backgroundEntries As IReadOnlyList(Of DRAVOLIOApplicationSurfaceBackgroundEntry)

    Friend Sub New(regionEntries As IReadOnlyList(Of DRAVOLIOApplicationLayoutRegionEntry), backgroundEntries As IReadOnlyList(Of DRAVOLIOApplicationSurfaceBackgroundEntry))
        ' Null lists become empty arrays, so callers can enumerate both properties without null
        ' checks.
        _regionEntries = If(regionEntries, Array.Empty(Of DRAVOLIOApplicationLayoutRegionEntry)())
        _backgroundEntries = If(backgroundEntries, Array.Empty(Of DRAVOLIOApplicationSurfaceBackgroundEntry)())
    End Sub

    Friend ReadOnly Property RegionEntries() As IReadOnlyList(Of DRAVOLIOApplicationLayoutRegionEntry)
        Get
            Return _regionEntries
        End Get
    End Property

    Friend ReadOnly Property BackgroundEntries() As IReadOnlyList(Of DRAVOLIOApplicationSurfaceBackgroundEntry)
        Get
            Return _backgroundEntries
        End Get
    End Property

    ''' <summary>
    ''' Appends to the caller's list without clearing it. A null target is ignored and null region
    ''' entries are skipped.
    ''' </summary>
    Friend Sub CollectControls(target As IList(Of DRAVOLIOControlBase))
        If target Is Nothing Then
            Return
        End If

        For Each regionEntry In _regionEntries
            If regionEntry IsNot Nothing Then
                regionEntry.CollectControls(target)
            End If
        Next
    End Sub
End Class

Friend NotInheritable Class DRAVOLIOApplicationControlsApplicationSurfaceLayoutSession

    Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
    Private ReadOnly _controls As DRAVOLIOApplicationWindowControls
    Private ReadOnly _buildAction As Action(Of DRAVOLIOApplicationSurfaceLayoutBuilder)
    Private ReadOnly _fixedSizeProfile As DRAVOLIOSizeProfile
    Private ReadOnly _engine As New DRAVOLIOLayoutEngine()
    Private ReadOnly _backgrounds As New DRAVOLIOApplicationSurfaceBackgroundRegistry()
    Private ReadOnly _applicationBackground As New DRAVOLIOBackground()
    Private ReadOnly _backgroundPainter As New DRAVOLIOCardSurfacePainter()
    ''' <summary>
    ''' Owns the scrollable-region arrangement and pointer handling; the session forwards pointer,
    ''' render and layout work to it.
    ''' </summary>
    Private ReadOnly _workspaceScroll As DRAVOLIOApplicationWorkspaceScrollState

    ''' <summary>
    ''' Tolerance in logical units for rectangle comparison. For example, a left edge of 10.000
    ''' against 10.005 counts as the same, while 10.02 does not.
    ''' </summary>
    Private Const MaterialEpsilon As Single = 0.01F

    ''' <summary>
    ''' Background list from the last layout pass without errors. It is read on every frame and
    ''' replaced only by ReplaceBackgroundEntries.
    ''' </summary>
    Private _currentBackgroundEntries As IReadOnlyList(Of DRAVOLIOApplicationSurfaceBackgroundEntry) = Array.Empty(Of DRAVOLIOApplicationSurfaceBackgroundEntry)()
    Private _disposed As Boolean
    ''' <summary>
    ''' Reentrancy guard: ApplyCore can be reached from host events and from the scroll callback,
    ''' and a nested call returns False instead of starting a second pass.
    ''' </summary>
    Private _isApplying As Boolean

    Friend Sub New(rootHost As DRAVOLIOSkiaRootHost, controls As DRAVOLIOApplicationWindowControls, buildAction As Action(Of DRAVOLIOApplicationSurfaceLayoutBuilder), fixedSizeProfile As DRAVOLIOSizeProfile)
        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
        If controls Is Nothing Then Throw New ArgumentNullException(NameOf(controls))
        If buildAction Is Nothing Then Throw New ArgumentNullException(NameOf(buildAction))

        _rootHost = rootHost
        _controls = controls
        _buildAction = buildAction
        _fixedSizeProfile = fixedSizeProfile
        ' Gives the scroll state a way to rerun layout. It uses the non-throwing path, as the host
        ' events do.
        _workspaceScroll = New DRAVOLIOApplicationWorkspaceScrollState(_rootHost, Sub()
                                                                                 ApplyCore(throwOnError:=False)
                                                                             End Sub)

        ' Every routed pointer handler checks _disposed before forwarding, so late calls from the
        ' host after Dispose do nothing.
        _rootHost.AttachApplicationScrollPointerRouter(Me,
                                                      AddressOf ApplicationScroll_PointerDown,
                                                      AddressOf ApplicationScroll_PointerMove,
                                                      AddressOf ApplicationScroll_PointerUp,
                                                      AddressOf ApplicationScroll_PointerWheel,
                                                      AddressOf ApplicationScroll_PointerLeave,
                                                      AddressOf ApplicationScroll_PointerCancel,
                                                      AddressOf ApplicationScroll_WantsPointer,
                                                      AddressOf ApplicationScroll_HasCapture)

        ' These four subscriptions are undone in Dispose; the pointer router is cleared there as
        ' well.
        AddHandler _rootHost.SurfaceMeasured, AddressOf RootHost_SurfaceMeasured
        AddHandler _rootHost.SizeLayoutRefreshRequested, AddressOf RootHost_SizeLayoutRefreshRequested
        AddHandler _rootHost.RenderBeforeControls, AddressOf RootHost_RenderBeforeControls
        AddHandler _rootHost.RenderAfterControls, AddressOf RootHost_RenderAfterControls
    End Sub

    ''' <summary>
    ''' Throws InvalidOperationException wrapping any failure inside the pass. It still returns
    ''' False without throwing when disposed, already applying, the viewport is too small, or
    ''' diagnostics hold errors.
    ''' </summary>
    Friend Function ApplyNow() As Boolean
        Return ApplyCore(throwOnError:=True)
    End Function

    Friend Sub Dispose()
        If _disposed Then Return

        ' Evaluated before the list is cleared, so a repaint is requested only if region
        ' backgrounds had been registered.
        Dim shouldInvalidateForBackgroundRemoval = ShouldInvalidateAfterApplicationSurfaceDispose(_currentBackgroundEntries)
        _disposed = True

        RemoveHandler _rootHost.SurfaceMeasured, AddressOf RootHost_SurfaceMeasured
        RemoveHandler _rootHost.SizeLayoutRefreshRequested, AddressOf RootHost_SizeLayoutRefreshRequested
        RemoveHandler _rootHost.RenderBeforeControls, AddressOf RootHost_RenderBeforeControls
        RemoveHandler _rootHost.RenderAfterControls, AddressOf RootHost_RenderAfterControls

        _rootHost.ClearApplicationScrollPointerRouter(Me)
        _currentBackgroundEntries = Array.Empty(Of DRAVOLIOApplicationSurfaceBackgroundEntry)()
        If shouldInvalidateForBackgroundRemoval AndAlso Not _rootHost.IsDisposed Then
            _rootHost.RequestInvalidate()
        End If

        ' Each disposal has its own Try, so a failure in one still lets the others run.
        Try
            _workspaceScroll.Dispose()
        Catch cleanupException As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(cleanupException, Nothing)
        End Try

        Try
            _backgroundPainter.Dispose()
        Catch cleanupException As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(cleanupException, Nothing)
        End Try

        Try
            _applicationBackground.Dispose()
        Catch cleanupException As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(cleanupException, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' True only for a non-null, non-empty list.
    ''' </summary>
    Friend Shared Function ShouldInvalidateAfterApplicationSurfaceDispose(entries As IReadOnlyList(Of DRAVOLIOApplicationSurfaceBackgroundEntry)) As Boolean
        Return entries IsNot Nothing AndAlso entries.Count > 0
    End Function

    ''' <summary>
    ''' The measured size is not used; ApplyCore reads the viewport from the host itself.
    ''' </summary>
    Private Sub RootHost_SurfaceMeasured(sizePx As SKSizeI)
        If _disposed Then Return
        ApplyCore(throwOnError:=False)
    End Sub

    Private Sub RootHost_SizeLayoutRefreshRequested(reason As String)
        If _disposed Then Return
        ApplyCore(throwOnError:=False)
    End Sub

    ''' <summary>
    ''' A fixed profile is normalized on every call. Without one, the runtime service's current
    ''' profile is used.
    ''' </summary>
    Private Function ResolveSizeProfile() As DRAVOLIOSizeProfile
        If _fixedSizeProfile IsNot Nothing Then
            Return DRAVOLIOSizeProfile.Normalize(_fixedSizeProfile)
        End If

        Return DRAVOLIORuntimeSizeProfileService.Current
    End Function

    ''' <summary>
    ''' Stores the new list even when it compares equal, and reports whether anything visible
    ''' changed so ApplyCore can decide on a repaint.
    ''' </summary>
    Private Function ReplaceBackgroundEntries(entries As IReadOnlyList(Of DRAVOLIOApplicationSurfaceBackgroundEntry)) As Boolean
        Dim normalized = If(entries, Array.Empty(Of DRAVOLIOApplicationSurfaceBackgroundEntry)())
        Dim changed = Not AreSameBackgroundEntries(_currentBackgroundEntries, normalized)
        _currentBackgroundEntries = normalized
        Return changed
    End Function

    ''' <summary>
    ''' Comparison is element by element and order sensitive, and treats null lists as empty. Two
    ''' lists with the same entries in swapped order count as different. Material keys are compared
    ''' case-insensitively, and bounds within MaterialEpsilon.
    ''' </summary>
    Private Shared Function AreSameBackgroundEntries(left As IReadOnlyList(Of DRAVOLIOApplicationSurfaceBackgroundEntry), right As IReadOnlyList(Of DRAVOLIOApplicationSurfaceBackgroundEntry)) As Boolean
        If ReferenceEquals(left, right) Then
            Return True
        End If

        If left Is Nothing Then left = Array.Empty(Of DRAVOLIOApplicationSurfaceBackgroundEntry)()
        If right Is Nothing Then right = Array.Empty(Of DRAVOLIOApplicationSurfaceBackgroundEntry)()
        If left.Count <> right.Count Then Return False

        For index = 0 To left.Count - 1
            Dim leftEntry = left(index)
            Dim rightEntry = right(index)
            If leftEntry Is Nothing AndAlso rightEntry Is Nothing Then Continue For
            If leftEntry Is Nothing OrElse rightEntry Is Nothing Then Return False
            If leftEntry.VisualStyle <> rightEntry.VisualStyle Then Return False
            If Not String.Equals(leftEntry.SurfaceMaterialKey, rightEntry.SurfaceMaterialKey, StringComparison.OrdinalIgnoreCase) Then Return False
            If Not IsSameRect(leftEntry.BoundsLogical, rightEntry.BoundsLogical) Then Return False
        Next

        Return True
    End Function

    Private Shared Function IsSameRect(left As SKRect, right As SKRect) As Boolean
        Return Math.Abs(left.Left - right.Left) <= MaterialEpsilon AndAlso
            Math.Abs(left.Top - right.Top) <= MaterialEpsilon AndAlso
            Math.Abs(left.Right - right.Right) <= MaterialEpsilon AndAlso
            Math.Abs(left.Bottom - right.Bottom) <= MaterialEpsilon
    End Function

    ''' <summary>
    ''' Draws the full-surface background sized to the frame first, refreshing its material key from
    ''' the host each time, then each registered region background on top.
    ''' </summary>
    Private Sub RootHost_RenderBeforeControls(canvas As SKCanvas, info As SKImageInfo, ctx As JalriRexContext)
        If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return

        Try
            _applicationBackground.SurfaceMaterial = _rootHost.ApplicationSurfaceMaterialKeyCore
            _applicationBackground.Render(canvas, ctx, info.Width, info.Height)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "Application.Controls.LayoutApplicationSurface.ApplicationBackgroundRender")
        End Try

        Dim entries = _currentBackgroundEntries
        If entries Is Nothing OrElse entries.Count = 0 Then Return

        Try
            ' The DPI falls back from the host value to the context value, then to 1, whenever the
            ' value is zero, negative, NaN or infinite.
            Dim dpi = _rootHost.GetDpi()
            If dpi <= 0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
                dpi = ctx.Dpi
            End If
            If dpi <= 0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
                dpi = 1.0F
            End If

            For Each entry In entries
                If entry Is Nothing Then Continue For
                ' Backgrounds 1 logical unit wide or high or smaller are skipped. The same test
                ' runs again after conversion, because scaling can shrink a rectangle below a
                ' pixel.
                If entry.BoundsLogical.IsEmpty OrElse entry.BoundsLogical.Width <= 1.0F OrElse entry.BoundsLogical.Height <= 1.0F Then Continue For

                Dim pxBounds = _rootHost.LogicalToPx(entry.BoundsLogical)

                If pxBounds.IsEmpty OrElse pxBounds.Width <= 1.0F OrElse pxBounds.Height <= 1.0F Then Continue For
                ' One Try covers the whole loop, so an exception in one entry drops the remaining
                ' entries for this frame.
                _backgroundPainter.Draw(canvas, ctx, pxBounds, dpi, entry.VisualStyle, entry.SurfaceMaterialKey)
            Next
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "Application.Controls.LayoutApplicationSurface.ApplicationSurfaceBackgroundRender")
        End Try
    End Sub

    Private Sub RootHost_RenderAfterControls(canvas As SKCanvas, info As SKImageInfo, ctx As JalriRexContext)
        If _disposed Then Return
        ' Drawn after controls, so scroll visuals sit on top of them.
        _workspaceScroll.Render(canvas, ctx)
    End Sub

    ''' <summary>
    ''' Returns False once disposed; otherwise it returns whatever the scroll state answers.
    ''' </summary>
    Private Function ApplicationScroll_PointerDown(xPx As Integer, yPx As Integer, button As System.Windows.Forms.MouseButtons) As Boolean
        If _disposed Then Return False
        Return _workspaceScroll.PointerDown(xPx, yPx, button)
    End Function

    Private Function ApplicationScroll_PointerMove(xPx As Integer, yPx As Integer) As Boolean
        If _disposed Then Return False
        Return _workspaceScroll.PointerMove(xPx, yPx)
    End Function

    Private Function ApplicationScroll_PointerUp(xPx As Integer, yPx As Integer, button As System.Windows.Forms.MouseButtons) As Boolean
        If _disposed Then Return False
        Return _workspaceScroll.PointerUp(xPx, yPx, button)
    End Function

    Private Function ApplicationScroll_PointerWheel(xPx As Integer, yPx As Integer, delta As Integer) As Boolean
        If _disposed Then Return False
        Return _workspaceScroll.PointerWheel(xPx, yPx, delta)
    End Function

    Private Function ApplicationScroll_PointerLeave() As Boolean
        If _disposed Then Return False
        Return _workspaceScroll.PointerLeaveOrCancel()
    End Function

    ''' <summary>
    ''' Cancel shares Leave's handling: both end any pointer interaction in the scroll state.
    ''' </summary>
    Private Function ApplicationScroll_PointerCancel() As Boolean
        If _disposed Then Return False
        Return _workspaceScroll.PointerLeaveOrCancel()
    End Function

    Private Function ApplicationScroll_WantsPointer(xPx As Integer, yPx As Integer) As Boolean
        If _disposed Then Return False
        Return _workspaceScroll.WantsPointer(xPx, yPx)
    End Function

    Private Function ApplicationScroll_HasCapture() As Boolean
        ' Reports no capture after Dispose, even if the scroll state still holds one.
        Return Not _disposed AndAlso _workspaceScroll.HasPointerCapture
    End Function

    ''' <summary>
    ''' One full layout pass: build the model, arrange regions, check diagnostics, commit
    ''' backgrounds, apply the plan, reconcile hosted controls, then repaint if anything changed.
    ''' </summary>
    Private Function ApplyCore(throwOnError As Boolean) As Boolean
        If _disposed OrElse _isApplying OrElse _rootHost.IsDisposed Then Return False

        _isApplying = True
        Try
            _rootHost.EnsureThemeContextForComposition()

            ' The pixel viewport is converted to logical units. A viewport of 1 logical unit or
            ' less aborts before the build action runs.
            Dim viewportPx = _rootHost.GetSurfaceViewportPx(0F)
            Dim viewportLogical = _rootHost.PxToLogical(viewportPx)
            If viewportLogical.IsEmpty OrElse viewportLogical.Width <= 1.0F OrElse viewportLogical.Height <= 1.0F Then Return False

            Dim diagnostics As New DRAVOLIOSizeLayoutDiagnosticBag()
            Dim currentTheme = _rootHost.ThemeHostCore.TryGetContext()
            Dim profile = ResolveSizeProfile()
            Dim integration = DRAVOLIOSizeLayoutIntegrationGateway.Create(currentTheme, profile, _rootHost.GetDpi(), Nothing)
            Dim builder As New DRAVOLIOApplicationSurfaceLayoutBuilder(_backgrounds)
            ' Begin and End bracket the caller's build action, and Finally guarantees the End call
            ' even if the action throws.
            _controls.BeginRetainedLayoutBuildAdmissionInternal()
            Try
                _buildAction(builder)
            Finally
                _controls.EndRetainedLayoutBuildAdmissionInternal()
            End Try
            Dim model = builder.BuildLayoutModel(viewportLogical, profile)
            Dim backgroundEntries = model.BackgroundEntries
            Dim registeredControls As New List(Of DRAVOLIOControlBase)()
            ' These controls are later handed to ReconcileLayoutHostedControlsInternal.
            model.CollectControls(registeredControls)

            Dim controlSlots As New Dictionary(Of DRAVOLIOControlBase, DRAVOLIOLayoutSlot)()
            Dim controlHitBounds As New Dictionary(Of DRAVOLIOControlBase, SKRect)()
            Dim anyScrollableRegion = False

            For Each regionEntry In model.RegionEntries
                If regionEntry Is Nothing Then Continue For
                ' Regions with zero or negative size are skipped. This threshold is 0, while the
                ' viewport threshold above is 1.
                If regionEntry.BoundsLogical.IsEmpty OrElse regionEntry.BoundsLogical.Width <= 0.0F OrElse regionEntry.BoundsLogical.Height <= 0.0F Then Continue For

                ' A True result means the scroll state arranged the region itself and filled the
                ' slot and hit-bound maps, so the normal engine path is skipped.
                If _workspaceScroll.ArrangeScrollableRegion(regionEntry, profile, integration, diagnostics, _engine, controlSlots, controlHitBounds, anyScrollableRegion) Then
                    Continue For
                End If

                Dim context As New DRAVOLIOLayoutContext(regionEntry.BoundsLogical, integration, diagnostics)
                Dim regionPlan = _engine.Arrange(regionEntry.BuildNode(profile), context)
                ' When no plan is produced, the region is skipped. Whether that also records an
                ' error is decided by ShouldBlockMissingApplicationRegionLayoutPlan.
                If DRAVOLIOApplicationWindowControls.ShouldBlockMissingApplicationRegionLayoutPlan(
                    regionPlan,
                    diagnostics,
                    "DRAVOLIOLayout.ApplicationSurfaceRegionPlanMissing",
                    "A semantic application-surface region did not produce a DRAVOLIOLayout plan.") Then
                    Continue For
                End If

                For Each slot In regionPlan.Slots
                    If slot.Key Is Nothing OrElse slot.Value Is Nothing Then Continue For
                    ' The first region that claims a control keeps it. A later claim records an
                    ' error, which makes the check after the loop abort the whole pass.
                    If controlSlots.ContainsKey(slot.Key) Then
                        diagnostics.AddError("DRAVOLIOLayout.ApplicationSurfaceDuplicateControl", "The same control was assigned to more than one semantic application-surface region.", "Type=" & slot.Key.GetType().Name)
                        Continue For
                    End If
                    controlSlots(slot.Key) = slot.Value
                Next
            Next

            ' Errors abort before backgrounds or controls change, so the previous layout and
            ' backgrounds stay in place.
            If diagnostics.HasErrors Then Return False

            ' Backgrounds are committed before the plan is applied. If applying then reports
            ' errors, the new list is already stored, so a repaint is still requested for it.
            Dim backgroundsChanged = ReplaceBackgroundEntries(backgroundEntries)

            ' The combined plan is sized to the logical viewport and holds the slots gathered from
            ' every region.
            Dim plan As New DRAVOLIOLayoutPlan(New SKSize(viewportLogical.Width, viewportLogical.Height), controlSlots)
            Dim appliedPlan = _controls.TryApplySizeLayoutPlanInternal(plan, diagnostics, controlHitBounds)
            If diagnostics.HasErrors Then
                If backgroundsChanged Then _rootHost.RequestInvalidate()
                Return False
            End If
            Dim reconciledTree = _controls.ReconcileLayoutHostedControlsInternal(registeredControls)
            ' At most one invalidation is requested per pass, covering all kinds of change.
            If appliedPlan OrElse backgroundsChanged OrElse reconciledTree OrElse anyScrollableRegion Then
                _rootHost.RequestInvalidate()
            End If

            Return Not diagnostics.HasErrors
        Catch ex As Exception
            ' Only ApplyNow rethrows. Event-driven passes record the exception as diagnostic-only
            ' and return False.
            If throwOnError Then
                Throw New InvalidOperationException("DRAVOLIOApplicationWindow.Controls.LayoutApplicationSurface failed while building or applying the official DRAVOLIOLayout application-surface plan.", ex)
            End If
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "Application.Controls.LayoutApplicationSurface.ResizeApply", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            Return False
        Finally
            ' Clearing the flag in Finally covers every exit, including the early returns and
            ' thrown exceptions.
            _isApplying = False
        End Try
    End Function

End Class
End Namespace
