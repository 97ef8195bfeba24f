' Composes a layout node tree onto a host by measuring it against the host viewport, arranging it,
' settling scroll requests and passing the placements to a layout applier. Each attempt's outcome
' and diagnostics are stored and announced through the Applied event. The runtime keeps a layout
' factory and the last built node, so a full rebuild reruns the factory while a scroll change only
' re-arranges the kept node. Pointer input goes to a scroll state keyed by this runtime's prefix,
' and that scroll state calls back to re-arrange. The layout facade forwards builder calls to
' DRAVOLIOComposition and forwards show, rebuild and clear calls to the runtime.
Imports System.ComponentModel
Imports System.Globalization
Imports SkiaSharp
Imports ZenleNor.Diagnostics
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Composition

''' <summary>
''' Façade di comporre layout su un'istanza DRAVOLIOSkiaRootHost concreta.
''' </summary>
Friend NotInheritable Class DRAVOLIOCompositionHostRuntime
    Implements IDisposable

    ''' <summary>
    ''' Invoked on every apply, clear and scroll re-arrange, so the target and its viewport are read
    ''' fresh each time rather than cached.
    ''' </summary>
    Private ReadOnly _resolveTarget As Func(Of DRAVOLIOLayoutApplyTarget)
    ''' <summary>
    ''' Never Nothing after construction, because a missing callback is replaced by a no-op.
    ''' </summary>
    Private ReadOnly _requestInvalidate As Action
    Private ReadOnly _applier As DRAVOLIOLayoutApplier
    Private ReadOnly _layout As DRAVOLIOHostLayoutFacade
    Private ReadOnly _page As DRAVOLIOHostPageFacade
    Private ReadOnly _screen As DRAVOLIOHostScreenFacade
    ''' <summary>
    ''' Passed to every scroll-state call so that this runtime's scroll entries are kept apart from
    ''' entries under other prefixes.
    ''' </summary>
    Private ReadOnly _scrollKeyPrefix As String
    Private ReadOnly _scrollState As DRAVOLIOCompositionScrollState

    ''' <summary>
    ''' Nothing means no layout is configured, and RebuildCurrent then returns True without doing
    ''' anything.
    ''' </summary>
    Private _layoutFactory As Func(Of IMASLayoutNode)
    ''' <summary>
    ''' Re-arranged by RearrangeLastLayoutForScroll, so scrolling does not run the factory again or
    ''' measure again.
    ''' </summary>
    Private _lastLayout As IMASLayoutNode
    Private _lastDiagnostics As DRAVOLIOLayoutDiagnostic() = New DRAVOLIOLayoutDiagnostic() {}
    ''' <summary>
    ''' Starts as True, so a runtime that has not applied anything yet reports success.
    ''' </summary>
    Private _lastApplySucceeded As Boolean = True
    Private _disposed As Boolean

    ''' <summary>
    ''' Raised from SetLastResult for every recorded result, whether it succeeded or failed.
    ''' </summary>
    Friend Event Applied As EventHandler(Of DRAVOLIOCompositionAppliedEventArgs)

    ''' <summary>
    ''' The target function makes sure the root host has a theme context before it builds the
    ''' target, because measuring and arranging read target.ThemeContext.
    ''' </summary>
    Friend Sub New(rootHost As ZenleNor.Host.DRAVOLIOSkiaRootHost)
        Me.New(Function()
                   rootHost.EnsureThemeContextForComposition()
                   Return DRAVOLIOLayoutApplyTarget.FromRootHost(rootHost, 0F)
               End Function,
               Sub() rootHost.RequestInvalidate())
        ' Me.New must be the first statement, so this check runs after it; the lambdas only use
        ' rootHost when they are invoked later.
        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
    End Sub

    ''' <summary>
    ''' For hosts without a root host: resolveTarget ensures the theme context and returns the
    ''' current target each time layout is applied.
    ''' </summary>
    Friend Sub New(resolveTarget As Func(Of DRAVOLIOLayoutApplyTarget), requestInvalidate As Action)
        If resolveTarget Is Nothing Then Throw New ArgumentNullException(NameOf(resolveTarget))
        _resolveTarget = resolveTarget
        _requestInvalidate = If(requestInvalidate, Sub()
                                                   End Sub)
        ' For example, a hash code of 12345 gives the prefix "Host.12345.".
        _scrollKeyPrefix = "Host." & GetHashCode().ToString(CultureInfo.InvariantCulture) & "."
        ' The scroll state calls back here when its offsets change, so the kept layout is
        ' re-arranged against the new offsets.
        _scrollState = New DRAVOLIOCompositionScrollState(Sub() RearrangeLastLayoutForScroll())
        _applier = New DRAVOLIOLayoutApplier()
        ' The facades only store the runtime; the page facade is used later to bracket factory
        ' runs and to clear its text recipe cache.
        _layout = New DRAVOLIOHostLayoutFacade(Me)
        _page = New DRAVOLIOHostPageFacade(Me)
        _screen = New DRAVOLIOHostScreenFacade(Me)
    End Sub

    Friend ReadOnly Property Layout As DRAVOLIOHostLayoutFacade
        Get
            Return _layout
        End Get
    End Property

    Friend ReadOnly Property Page As DRAVOLIOHostPageFacade
        Get
            Return _page
        End Get
    End Property

    Friend ReadOnly Property Screen As DRAVOLIOHostScreenFacade
        Get
            Return _screen
        End Get
    End Property

    Friend ReadOnly Property LastDiagnostics As DRAVOLIOLayoutDiagnostic()
        Get
            ' Returns a copy, so a caller cannot change the stored diagnostics.
            Return CType(_lastDiagnostics.Clone(), DRAVOLIOLayoutDiagnostic())
        End Get
    End Property


    Friend ReadOnly Property LastApplySucceeded As Boolean
        Get
            Return _lastApplySucceeded
        End Get
    End Property

    Friend ReadOnly Property ScrollKeyPrefix As String
        Get
            Return _scrollKeyPrefix
        End Get
    End Property

    ''' <summary>
    ''' Blank or Nothing input falls back to "Page.Form"; with prefix "Host.12345.", " list " gives
    ''' "Host.12345.list" and "" gives "Host.12345.Page.Form".
    ''' </summary>
    Friend Function BuildScrollKey(scrollKey As String) As String
        Dim key As String = If(scrollKey, String.Empty).Trim()
        If key.Length = 0 Then key = "Page.Form"
        Return _scrollKeyPrefix & key
    End Function

    Friend ReadOnly Property HasLayoutFactory As Boolean
        Get
            Return _layoutFactory IsNot Nothing
        End Get
    End Property
    ''' <summary>
    ''' Wraps a fixed node in a factory, so a later RebuildCurrent arranges the same node instance
    ''' again; passing Nothing clears everything.
    ''' </summary>
    Friend Function SetLayout(layout As IMASLayoutNode) As Boolean
        If layout Is Nothing Then
            _layoutFactory = Nothing
            Return Clear()
        End If

        _layoutFactory = Function() layout
        Return RebuildCurrent()
    End Function

    ''' <summary>
    ''' The factory is stored first; when applyImmediately is False it returns True without touching
    ''' the host, the diagnostics or the Applied event.
    ''' </summary>
    Friend Function SetLayoutFactory(factory As Func(Of IMASLayoutNode), Optional applyImmediately As Boolean = True) As Boolean
        _layoutFactory = factory
        If factory Is Nothing Then Return Clear()
        If Not applyImmediately Then Return True
        Return RebuildCurrent()
    End Function

    ''' <summary>
    ''' Returns False after dispose without raising Applied; otherwise it runs the factory and hands
    ''' the node to Apply.
    ''' </summary>
    Friend Function RebuildCurrent() As Boolean
        If _disposed Then Return False
        If _layoutFactory Is Nothing Then Return True

        Dim layout As IMASLayoutNode = Nothing
        Dim buildBag As New DRAVOLIOLayoutDiagnosticBag()
        Try
            ' Begin and End bracket the factory run on the page facade, and End sits in Finally so
            ' the bracket closes even if the factory throws.
            _page.BeginLayoutFactoryBuild()
            Try
                layout = _layoutFactory.Invoke()
            Finally
                _page.EndLayoutFactoryBuild()
            End Try
        Catch ex As Exception
            ' A throwing factory leaves _lastLayout unchanged, so scroll re-arranges keep using
            ' the previous node.
            buildBag.AddError("DRAVOLIOComposition.LayoutFactoryException", "The Composition layout factory threw an exception.", ex.GetType().Name & ": " & ex.Message)
            SetLastResult(False, buildBag)
            Return False
        End Try

        ' If the factory returns Nothing, Apply records DRAVOLIOComposition.NullLayout and _lastLayout
        ' becomes Nothing.
        _lastLayout = layout
        Return Apply(layout)
    End Function

    ''' <summary>
    ''' Sets _lastLayout before any checks, so even a rejected node, or Nothing, becomes the node
    ''' used by the next scroll re-arrange.
    ''' </summary>
    Friend Function Apply(layout As IMASLayoutNode) As Boolean
        _lastLayout = layout
        Dim diagnostics As New DRAVOLIOLayoutDiagnosticBag()
        Return ApplyInternal(layout, diagnostics)
    End Function

    ''' <summary>
    ''' Returns False after dispose without raising Applied; otherwise it drops the factory and the
    ''' node, then hands the applier an empty arrange result.
    ''' </summary>
    Friend Function Clear() As Boolean
        If _disposed Then Return False
        _layoutFactory = Nothing
        _lastLayout = Nothing
        Dim diagnostics As New DRAVOLIOLayoutDiagnosticBag()
        Try
            Dim target As DRAVOLIOLayoutApplyTarget = _resolveTarget.Invoke()
            Dim emptyArrange As New DRAVOLIOLayoutArrangeResult()
            ' Scroll offsets under this prefix are cleared before the applier runs, so a later
            ' layout starts with fresh scroll state.
            _scrollState.ClearOwner(_scrollKeyPrefix)
            Dim ok As Boolean = _applier.Apply(target, emptyArrange, diagnostics)
            ' Invalida la cache dei text recipe della pagina
            _page.ClearTextRecipeCache()
            SetLastResult(ok, diagnostics)
            Return ok
        Catch ex As Exception
            diagnostics.AddError("DRAVOLIOComposition.ClearException", "Composition clear failed.", ex.GetType().Name & ": " & ex.Message)
            SetLastResult(False, diagnostics)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stops at the first failing stage, whether that is dispose, a null node, Measure errors, a
    ''' missing arrange result or applier errors; each failure records the bag and raises Applied.
    ''' </summary>
    Private Function ApplyInternal(layout As IMASLayoutNode, diagnostics As DRAVOLIOLayoutDiagnosticBag) As Boolean
        If _disposed Then
            diagnostics.AddError("DRAVOLIOComposition.ApplyAfterDispose", "Composition apply was called after dispose.", "")
            SetLastResult(False, diagnostics)
            Return False
        End If

        If layout Is Nothing Then
            diagnostics.AddError("DRAVOLIOComposition.NullLayout", "Composition apply failed because the layout node is Nothing.", "")
            SetLastResult(False, diagnostics)
            Return False
        End If

        Try
            Dim target As DRAVOLIOLayoutApplyTarget = _resolveTarget.Invoke()
            Dim sizeIntegration As DRAVOLIOSizeLayoutIntegrationContext = DRAVOLIOSizeLayoutIntegrationGateway.FromTheme(target.ThemeContext, textMeasurer:=Nothing)
            ' Measure receives only the viewport size, while Arrange receives the full viewport
            ' rectangle.
            Dim measureContext As New DRAVOLIOLayoutMeasureContext(New SKSize(target.ViewportLogical.Width, target.ViewportLogical.Height), sizeIntegration, diagnostics)
            layout.Measure(measureContext)
            If diagnostics.HasErrors Then
                SetLastResult(False, diagnostics)
                Return False
            End If

            ' Arrange reads offsets through _scrollState.GetOffset, so offsets changed by
            ' ApplyRequests show up when this same context is arranged again.
            Dim arrangeContext As New DRAVOLIOLayoutArrangeContext(target.ViewportLogical, sizeIntegration, diagnostics, AddressOf _scrollState.GetOffset)
            Dim arrange As DRAVOLIOLayoutArrangeResult = layout.Arrange(arrangeContext)
            If ShouldBlockCompositionApply(arrange, diagnostics, "DRAVOLIOComposition.ArrangeResultMissing") Then
                SetLastResult(False, diagnostics)
                Return False
            End If

            ' When requests changed the scroll state, the node is arranged a second time so the
            ' placements use the new offsets; requests from that second pass are applied but do
            ' not trigger a third pass, so there are at most two arranges.
            Dim scrollRequestApplied As Boolean = _scrollState.ApplyRequests(arrange.ScrollRequests, _scrollKeyPrefix, target.ThemeContext)
            If scrollRequestApplied Then
                arrange = layout.Arrange(arrangeContext)
                If ShouldBlockCompositionApply(arrange, diagnostics, "DRAVOLIOComposition.ArrangeResultMissingAfterScroll") Then
                    SetLastResult(False, diagnostics)
                    Return False
                End If
                _scrollState.ApplyRequests(arrange.ScrollRequests, _scrollKeyPrefix, target.ThemeContext)
            End If
            ' Final guard so the applier is never called while the bag holds an error.
            If diagnostics.HasErrors Then
                SetLastResult(False, diagnostics)
                Return False
            End If

            Dim ok As Boolean = _applier.Apply(target, arrange, diagnostics)
            ' Success needs the applier to report True and the bag to hold no errors, since the
            ' applier writes into the same bag.
            SetLastResult(ok AndAlso Not diagnostics.HasErrors, diagnostics)
            ' Redraw is requested here only when a scroll request changed offsets during this
            ' apply.
            If _lastApplySucceeded AndAlso scrollRequestApplied Then _requestInvalidate.Invoke()
            Return _lastApplySucceeded
        Catch ex As Exception
            diagnostics.AddError("DRAVOLIOComposition.ApplyException", "Composition apply failed with an exception.", ex.GetType().Name & ": " & ex.Message)
            SetLastResult(False, diagnostics)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Skips Measure and re-arranges the kept node; if there is no kept node, it falls back to a
    ''' full RebuildCurrent, which returns True when no factory is set.
    ''' </summary>
    Private Function RearrangeLastLayoutForScroll() As Boolean
        If _disposed Then Return False
        If _lastLayout Is Nothing Then Return RebuildCurrent()

        Dim diagnostics As New DRAVOLIOLayoutDiagnosticBag()
        Try
            Dim target As DRAVOLIOLayoutApplyTarget = _resolveTarget.Invoke()
            Dim sizeIntegration As DRAVOLIOSizeLayoutIntegrationContext = DRAVOLIOSizeLayoutIntegrationGateway.FromTheme(target.ThemeContext, textMeasurer:=Nothing)
            Dim arrangeContext As New DRAVOLIOLayoutArrangeContext(target.ViewportLogical, sizeIntegration, diagnostics, AddressOf _scrollState.GetOffset)
            Dim arrange As DRAVOLIOLayoutArrangeResult = _lastLayout.Arrange(arrangeContext)
            If ShouldBlockCompositionApply(arrange, diagnostics, "DRAVOLIOComposition.ScrollArrangeResultMissing") Then
                SetLastResult(False, diagnostics)
                Return False
            End If

            If _scrollState.ApplyRequests(arrange.ScrollRequests, _scrollKeyPrefix, target.ThemeContext) Then
                arrange = _lastLayout.Arrange(arrangeContext)
                If ShouldBlockCompositionApply(arrange, diagnostics, "DRAVOLIOComposition.ScrollArrangeResultMissingAfterScroll") Then
                    SetLastResult(False, diagnostics)
                    Return False
                End If
                _scrollState.ApplyRequests(arrange.ScrollRequests, _scrollKeyPrefix, target.ThemeContext)
            End If
            If diagnostics.HasErrors Then
                SetLastResult(False, diagnostics)
                Return False
            End If

            Dim ok As Boolean = _applier.Apply(target, arrange, diagnostics)
            SetLastResult(ok AndAlso Not diagnostics.HasErrors, diagnostics)
            ' Unlike ApplyInternal, a successful re-arrange always requests a redraw, because it
            ' is driven by a scroll change.
            If _lastApplySucceeded Then _requestInvalidate.Invoke()
            Return _lastApplySucceeded
        Catch ex As Exception
            diagnostics.AddError("DRAVOLIOComposition.ScrollRearrangeException", "Composition scroll rearrange failed and will require a full rebuild on the next host rebuild.", ex.GetType().Name & ": " & ex.Message)
            SetLastResult(False, diagnostics)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True without adding anything when the bag already has errors; a missing result adds
    ''' an error with the given code, or with the default code when the given code is blank.
    ''' </summary>
    Private Shared Function ShouldBlockCompositionApply(arrangeResult As DRAVOLIOLayoutArrangeResult, diagnostics As DRAVOLIOLayoutDiagnosticBag, code As String) As Boolean
        If diagnostics IsNot Nothing AndAlso diagnostics.HasErrors Then Return True
        If arrangeResult IsNot Nothing Then Return False
        If diagnostics IsNot Nothing Then
            diagnostics.AddError(If(String.IsNullOrWhiteSpace(code), "DRAVOLIOComposition.ArrangeResultMissing", code), "Composition layout did not produce an arrange result.", "Composition must fail before ControlsLayer mutation when Measure/Arrange cannot produce verified placements.")
        End If
        Return True
    End Function

    Private Sub SetLastResult(succeeded As Boolean, diagnostics As DRAVOLIOLayoutDiagnosticBag)
        _lastApplySucceeded = succeeded
        ' The bag is copied into an array, so errors added to the bag later do not change the
        ' stored diagnostics; a Nothing bag gives an empty array.
        _lastDiagnostics = If(diagnostics, New DRAVOLIOLayoutDiagnosticBag()).ToArray()
        ' The event args receive another copy taken through LastDiagnostics.
        RaiseEvent Applied(Me, New DRAVOLIOCompositionAppliedEventArgs(_lastApplySucceeded, LastDiagnostics))
    End Sub


    ''' <summary>
    ''' Returns False after dispose or when the scroll state does not handle the wheel; otherwise it
    ''' returns True even if the re-arrange fails, and that failure shows in LastApplySucceeded.
    ''' </summary>
    Friend Function RoutePointerWheel(pointLogical As SKPoint, delta As Integer) As Boolean
        If _disposed Then Return False
        If Not _scrollState.TryWheelAt(_scrollKeyPrefix, pointLogical, delta) Then Return False
        RearrangeLastLayoutForScroll()
        Return True
    End Function

    ''' <summary>
    ''' Works the same way as the wheel route: a handled pointer-down triggers a re-arrange under
    ''' this prefix.
    ''' </summary>
    Friend Function RoutePointerDown(pointLogical As SKPoint) As Boolean
        If _disposed Then Return False
        If Not _scrollState.TryPointerDownAt(_scrollKeyPrefix, pointLogical) Then Return False
        RearrangeLastLayoutForScroll()
        Return True
    End Function

    ''' <summary>
    ''' A handled move, such as a drag, re-arranges so the placements follow the changed offsets.
    ''' </summary>
    Friend Function RoutePointerMove(pointLogical As SKPoint) As Boolean
        If _disposed Then Return False
        If Not _scrollState.TryPointerMoveAt(_scrollKeyPrefix, pointLogical) Then Return False
        RearrangeLastLayoutForScroll()
        Return True
    End Function

    Friend Function RoutePointerUp(pointLogical As SKPoint) As Boolean
        If _disposed Then Return False
        If Not _scrollState.TryPointerUpAt(_scrollKeyPrefix, pointLogical) Then Return False
        ' Release, leave and cancel only request a redraw and do not re-arrange the layout.
        _requestInvalidate.Invoke()
        Return True
    End Function

    ''' <summary>
    ''' Returns False when the scroll state reports that there was nothing to leave for this prefix.
    ''' </summary>
    Friend Function RoutePointerLeave() As Boolean
        If _disposed Then Return False
        If Not _scrollState.PointerLeave(_scrollKeyPrefix) Then Return False
        _requestInvalidate.Invoke()
        Return True
    End Function

    ''' <summary>
    ''' Returns False when there was no capture to cancel under this prefix.
    ''' </summary>
    Friend Function RoutePointerCancel() As Boolean
        If _disposed Then Return False
        If Not _scrollState.CancelPointerCapture(_scrollKeyPrefix) Then Return False
        _requestInvalidate.Invoke()
        Return True
    End Function

    ''' <summary>
    ''' Draws only the indicators stored under this runtime's prefix; it does nothing after dispose.
    ''' </summary>
    Friend Sub RenderScrollIndicators(canvas As SKCanvas, ctx As ZenleNor.Theming.JalriRexContext)
        If _disposed Then Return
        _scrollState.RenderIndicators(_scrollKeyPrefix, canvas, ctx)
    End Sub

    ''' <summary>
    ''' Clear runs before _disposed is set, because Clear returns False at once after dispose; each
    ''' step swallows its own exception so the later steps still run, and a second Dispose does
    ''' nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        Try
            Clear()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "Dispose")
        End Try
        _disposed = True
        Try
            ' Clears the owner's scroll state again in case Clear failed before it reached its own
            ' ClearOwner call.
            _scrollState.ClearOwner(_scrollKeyPrefix)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "Dispose")
        End Try
        Try
            _applier.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "Dispose")
        End Try
    End Sub
End Class

''' <summary>
''' Facade Host.Layout: prepara/applicazione layout compositi su ControlsLayer.
''' </summary>
<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOHostLayoutFacade
    ''' <summary>
    ''' All show, rebuild and clear calls are forwarded to this runtime.
    ''' </summary>
    Private ReadOnly _runtime As DRAVOLIOCompositionHostRuntime

    Friend Sub New(runtime As DRAVOLIOCompositionHostRuntime)
        If runtime Is Nothing Then Throw New ArgumentNullException(NameOf(runtime))
        _runtime = runtime
    End Sub

    ''' <summary>
    ''' The builder methods only forward to DRAVOLIOComposition and never touch the runtime or the
    ''' host.
    ''' </summary>
    Friend Function Item(control As ZenleNor.Controls.DRAVOLIOControlBase,
                         Optional width As DRAVOLIOSizePolicy = Nothing,
                         Optional height As DRAVOLIOSizePolicy = Nothing,
                         Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
                         Optional margin As DRAVOLIOLayoutThickness = Nothing,
                         Optional key As String = "") As DRAVOLIOLayoutItem
        Return DRAVOLIOComposition.Item(control, width, height, alignment, margin, key)
    End Function

    Friend Function NodeItem(node As IMASLayoutNode,
                             Optional width As DRAVOLIOSizePolicy = Nothing,
                             Optional height As DRAVOLIOSizePolicy = Nothing,
                             Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
                             Optional margin As DRAVOLIOLayoutThickness = Nothing,
                             Optional key As String = "") As DRAVOLIOLayoutItem
        Return DRAVOLIOComposition.NodeItem(node, width, height, alignment, margin, key)
    End Function

    Friend Function Spacer(Optional preferredWidth As Single = 0F,
                           Optional preferredHeight As Single = 0F) As IMASLayoutNode
        Return DRAVOLIOComposition.Spacer(preferredWidth, preferredHeight)
    End Function

    ''' <summary>
    ''' Like Horizontal, this returns a node built from the given items and does not apply it; pass
    ''' the result to Show.
    ''' </summary>
    Friend Function Vertical(children As IEnumerable(Of DRAVOLIOLayoutItem),
                             Optional spacing As Single = 0F,
                             Optional padding As DRAVOLIOLayoutThickness = Nothing,
                             Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch) As IMASLayoutNode
        Return DRAVOLIOComposition.Vertical(children, spacing, padding, alignment)
    End Function

    Friend Function Horizontal(children As IEnumerable(Of DRAVOLIOLayoutItem),
                               Optional spacing As Single = 0F,
                               Optional padding As DRAVOLIOLayoutThickness = Nothing,
                               Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch) As IMASLayoutNode
        Return DRAVOLIOComposition.Horizontal(children, spacing, padding, alignment)
    End Function

    Friend Function Dock(children As IEnumerable(Of DRAVOLIOLayoutItem),
                         Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
        Return DRAVOLIOComposition.Dock(children, padding)
    End Function

    ''' <summary>
    ''' Passing Nothing clears the host and drops any stored factory.
    ''' </summary>
    Friend Function Show(layout As IMASLayoutNode) As Boolean
        Return _runtime.SetLayout(layout)
    End Function

    ''' <summary>
    ''' With applyImmediately set to False, the factory is stored until Rebuild is called or a
    ''' scroll re-arrange finds no kept node.
    ''' </summary>
    Friend Function ShowFactory(factory As Func(Of IMASLayoutNode),
                                Optional applyImmediately As Boolean = True) As Boolean
        Return _runtime.SetLayoutFactory(factory, applyImmediately)
    End Function

    ''' <summary>
    ''' Reruns the stored factory; it returns True without doing anything when no factory is set.
    ''' </summary>
    Friend Function Rebuild() As Boolean
        Return _runtime.RebuildCurrent()
    End Function

    Friend Function Clear() As Boolean
        Return _runtime.Clear()
    End Function
End Class

End Namespace
