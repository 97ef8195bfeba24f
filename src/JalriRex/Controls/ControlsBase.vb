' Abstract base for lightweight controls drawn with SkiaSharp inside a shared host rather than as
' native window controls. Each instance keeps logical state: visibility, enabled, logical bounds,
' an optional clip rectangle and keyboard focus. It also owns a tree of registered child controls
' and an optional ControlsLayer that is created on first access. Attach hands a ThemeHost and an
' invalidate callback down through children and the layer, and Detach takes them back. The Friend
' *Internal entry points gate render, hit-test and input calls on disposed, visible, enabled and
' focus state before calling Overridable hooks. A hook that reports an event as handled triggers a
' repaint.
Imports System.Windows.Forms
Imports SkiaSharp
Imports JalriRex.Theming
Imports JalriRex.Architecture
Imports JalriRex.Diagnostics

Namespace JalriRex.Controls
    Public MustInherit Class ControlsBase
        Implements IDisposable
        Implements IMASArchitecturalComponent

        ''' <summary>
        ''' Assigned once in the constructor and never changed afterwards; exposed through the
        ''' interface property below.
        ''' </summary>
        Private ReadOnly _architectureContract As DRAVOLIOResolvedComponentContract

        Friend ReadOnly Property ArchitectureContract As DRAVOLIOResolvedComponentContract Implements IMASArchitecturalComponent.ArchitectureContract
            Get
                Return _architectureContract
            End Get
        End Property

        Protected Sub New()
            ' In VB the base constructor runs before a derived class's field initializers and
            ' constructor body, so this call sees the derived instance with its fields still at
            ' defaults; any exception thrown here stops construction.
            _architectureContract = DRAVOLIOArchitectureRuntime.ValidateComponentOrThrow(Me)
        End Sub

        ''' <summary>
        ''' Host, invalidate callback and focus callback are all Nothing until Attach or
        ''' SetFocusRequestCallbackInternal supplies them; Detach and Dispose reset them.
        ''' </summary>
        Private _host As ThemeHost
        Private _invalidate As Action
        Private _requestFocus As Action(Of ControlsBase)

        Private _disposed As Boolean
        Private _isAttached As Boolean

        Private _visible As Boolean = True
        Private _enabled As Boolean = True

        Private _boundsL As SKRect
        Private _clipBoundsL As SKRect?
        Private _hasKeyboardFocus As Boolean

        ''' <summary>
        ''' Re-entrancy flag for InvalidateVisual; it is true only while the invalidate callback is
        ''' running.
        ''' </summary>
        Private _invalidatePending As Boolean

        ''' <summary>
        ''' Reached only through RenderInternal, after its disposed, visibility, size and clip
        ''' checks have passed.
        ''' </summary>
        Protected MustOverride Sub Render(canvas As SKCanvas, ctx As ThemeContext, pixelBounds As SKRect)

        ' ============================================================
        ' RAII EVENTS
        ' ============================================================

        Public Event TextChanged As EventHandler
        Public Event GotFocus As EventHandler
        Public Event LostFocus As EventHandler
        Public Event EnabledChanged As EventHandler
        Public Event VisibleChanged As EventHandler
        Public Event BoundsChanged As EventHandler

        ''' <summary>
        ''' Each Raise*Safe wrapper catches handler exceptions and passes them to Swallow, so a
        ''' failing subscriber cannot abort the setter that raised the event; the hook and the
        ''' repaint after it still run.
        ''' </summary>
        Private Sub RaiseTextChangedSafe()
            Try
                RaiseEvent TextChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "ControlsBase.TextChanged", NameOf(RaiseTextChangedSafe))
            End Try
        End Sub

        Private Sub RaiseGotFocusSafe()
            Try
                RaiseEvent GotFocus(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "ControlsBase.GotFocus", NameOf(RaiseGotFocusSafe))
            End Try
        End Sub

        Private Sub RaiseLostFocusSafe()
            Try
                RaiseEvent LostFocus(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "ControlsBase.LostFocus", NameOf(RaiseLostFocusSafe))
            End Try
        End Sub

        Private Sub RaiseEnabledChangedSafe()
            Try
                RaiseEvent EnabledChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "ControlsBase.EnabledChanged", NameOf(RaiseEnabledChangedSafe))
            End Try
        End Sub

        Private Sub RaiseVisibleChangedSafe()
            Try
                RaiseEvent VisibleChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "ControlsBase.VisibleChanged", NameOf(RaiseVisibleChangedSafe))
            End Try
        End Sub

        Private Sub RaiseBoundsChangedSafe()
            Try
                RaiseEvent BoundsChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "ControlsBase.BoundsChanged", NameOf(RaiseBoundsChangedSafe))
            End Try
        End Sub

        ' ============================================================
        ' Name
        ' ============================================================

        Public Property Name As String = ""

        ' ============================================================
        ' Visibilidade lógica
        ' ============================================================

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                ' A disposed control ignores writes, and writing the current value raises nothing
                ' and does not repaint.
                If _disposed Then Exit Property
                If _visible = value Then Exit Property

                _visible = value
                ' Focus is dropped before VisibleChanged is raised, so subscribers see LostFocus
                ' first and a hidden control never keeps focus.
                If Not _visible AndAlso _hasKeyboardFocus Then
                    SetKeyboardFocusInternal(False)
                End If

                ' Order is public event, then subclass hook, then repaint; the Enabled and
                ' BoundsLogical setters follow the same order.
                RaiseVisibleChangedSafe()
                OnVisibleChanged()
                InvalidateVisual()
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                If _disposed Then Exit Property
                If _enabled = value Then Exit Property

                _enabled = value
                ' A disabled control gives up keyboard focus too, since the key and text entry
                ' points reject disabled controls.
                If Not _enabled AndAlso _hasKeyboardFocus Then
                    SetKeyboardFocusInternal(False)
                End If

                RaiseEnabledChangedSafe()
                OnEnabledChanged()
                InvalidateVisual()
            End Set
        End Property

        ' ============================================================
        ' Geometria lógica
        ' ============================================================

        Public Property BoundsLogical As SKRect
            Get
                Return _boundsL
            End Get
            Set(value As SKRect)
                If _disposed Then Exit Property
                ' SKRect equality compares all four edges, so assigning identical bounds is a
                ' no-op with no BoundsChanged event.
                If _boundsL.Equals(value) Then Exit Property

                _boundsL = value
                RaiseBoundsChangedSafe()
                OnBoundsChanged()
                InvalidateVisual()
            End Set
        End Property

        Friend Property ClipBoundsLogicalInternal As SKRect?
            Get
                Return _clipBoundsL
            End Get
            Set(value As SKRect?)
                If _disposed Then Exit Property

                ' Handles Nothing on both sides: Nothing to Nothing does nothing, switching
                ' between Nothing and a value counts as a change, and two values are compared edge
                ' by edge. A change only repaints and raises no event.
                If _clipBoundsL.HasValue <> value.HasValue OrElse
                   (value.HasValue AndAlso Not _clipBoundsL.Value.Equals(value.Value)) Then
                    _clipBoundsL = value
                    InvalidateVisual()
                End If
            End Set
        End Property

        ' ============================================================
        ' Foco lógico interno
        ' ============================================================

        Public ReadOnly Property HasKeyboardFocus As Boolean
            Get
                Return _hasKeyboardFocus
            End Get
        End Property

        ' ============================================================
        ' HOST
        ' ============================================================

        Friend ReadOnly Property Host As ThemeHost
            Get
                Return _host
            End Get
        End Property

        Protected ReadOnly Property HasHost As Boolean
            Get
                ' True whenever a host is set, and that host only comes from Attach, so this
                ' matches IsAttached except while Dispose is running.
                Return _host IsNot Nothing
            End Get
        End Property

        Protected ReadOnly Property IsAttached As Boolean
            Get
                Return _isAttached
            End Get
        End Property

        Protected ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        ' ============================================================
        ' PARENT / CHILDREN REGISTRY
        ' ============================================================

        Private ReadOnly _children As New List(Of ControlsBase)
        ''' <summary>
        ''' Back-reference set only through SetParentControlInternal; RegisterChild uses it to
        ''' refuse a child owned elsewhere.
        ''' </summary>
        Private _parentControl As ControlsBase

        Friend ReadOnly Property ParentControlInternal As ControlsBase
            Get
                Return _parentControl
            End Get
        End Property

        Friend Sub SetParentControlInternal(parent As ControlsBase)
            If _disposed Then Exit Sub

            ' Only direct self-parenting is rejected here; Nothing is accepted and clears the
            ' link.
            If parent Is Me Then
                Throw New InvalidOperationException("A control cannot be its own parent.")
            End If

            _parentControl = parent
        End Sub

        ''' <summary>
        ''' Registering links the parent, adds the child to the list, passes down the focus callback
        ''' and, if this control is already attached, attaches the child to the same host straight
        ''' away.
        ''' </summary>
        Protected Sub RegisterChild(child As ControlsBase)
            If _disposed Then Exit Sub
            If child Is Nothing Then Throw New ArgumentNullException(NameOf(child))

            If child Is Me Then
                Throw New InvalidOperationException("A control cannot be its own child.")
            End If

            ' Registering the same child twice does nothing.
            If _children.Contains(child) Then Exit Sub

            ' A child whose parent link already points to this control is accepted even though it
            ' is not in the list yet.
            If child._parentControl IsNot Nothing AndAlso
               Not ReferenceEquals(child._parentControl, Me) Then
                Throw New InvalidOperationException("Child already belongs to another parent control.")
            End If

            child.SetParentControlInternal(Me)
            _children.Add(child)

            ' The child gets this control's current focus callback, which may be Nothing, and
            ' passes it on to its own subtree and layer.
            child.SetFocusRequestCallbackInternal(_requestFocus)

            ' If this control is not attached yet, the child is attached later when Attach walks
            ' the children.
            If _isAttached Then
                child.Attach(_host, _invalidate)
            End If
        End Sub

        ''' <summary>
        ''' Teardown runs in the reverse order of registration: drop focus, detach, clear the
        ''' callback, unlink the parent, then remove from the list. A child that is not registered
        ''' is silently ignored.
        ''' </summary>
        Protected Sub UnregisterChild(child As ControlsBase)
            If child Is Nothing Then Exit Sub
            If Not _children.Contains(child) Then Exit Sub

            If child._hasKeyboardFocus Then
                child.SetKeyboardFocusInternal(False)
            End If

            If child._isAttached Then
                child.Detach()
            End If

            child.SetFocusRequestCallbackInternal(Nothing)
            child.SetParentControlInternal(Nothing)
            _children.Remove(child)
        End Sub

        Protected Function GetChildrenSnapshot() As ControlsBase()
            ' Returns a copy, so callers can register or unregister children while looping over
            ' the result.
            Return _children.ToArray()
        End Function

        Friend Function GetChildrenSnapshotInternal() As ControlsBase()
            Return _children.ToArray()
        End Function

        ' ============================================================
        ' FOCO LÓGICO POR OBJETO
        ' ============================================================

        Protected Sub RequestFocus()
            RequestFocus(Me)
        End Sub

        ''' <summary>
        ''' Focus is not set here; the target is passed to the callback installed from above, and
        ''' that callback decides. With no callback nothing happens, and exceptions from the
        ''' callback are swallowed.
        ''' </summary>
        Protected Sub RequestFocus(target As ControlsBase)
            If _disposed OrElse target Is Nothing Then Exit Sub
            Try
                _requestFocus?.Invoke(target)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(RequestFocus))
            End Try
        End Sub

        Friend Sub SetFocusRequestCallbackInternal(callback As Action(Of ControlsBase))
            ' Recursive, so one call replaces the callback for the whole subtree and the layer;
            ' passing Nothing clears it everywhere.
            _requestFocus = callback
            For Each child In _children
                If child Is Nothing Then Continue For
                child.SetFocusRequestCallbackInternal(callback)
            Next
            If _childLayer IsNot Nothing Then
                _childLayer.SetFocusForwarder(callback)
            End If
        End Sub

        ' ============================================================
        ' ATTACH / DETACH
        ' ============================================================

        Friend Sub Attach(sharedHost As ThemeHost, invalidate As Action)
            ' A null host throws, but a null invalidate callback is accepted; InvalidateVisual
            ' then does nothing.
            If _disposed Then Exit Sub
            If sharedHost Is Nothing Then Throw New ArgumentNullException(NameOf(sharedHost))

            If _isAttached Then
                ' Attaching again with the same host and the same delegate instance is a no-op,
                ' while a different host or delegate throws; both are compared by reference.
                If Not ReferenceEquals(_host, sharedHost) OrElse
                   Not ReferenceEquals(_invalidate, invalidate) Then
                    Throw New InvalidOperationException("Control is already attached to a host.")
                End If
                Exit Sub
            End If

            _host = sharedHost
            _invalidate = invalidate
            _isAttached = True

            ' OnAttached runs after this control's own state is set but before any child is
            ' attached.
            OnAttached()

            For Each child In _children
                If child Is Nothing Then Continue For
                child.Attach(sharedHost, invalidate)
            Next

            ' The layer gets the same invalidate callback and host, plus the current focus
            ' callback.
            If _childLayer IsNot Nothing Then
                _childLayer.SetInvalidate(invalidate)
                _childLayer.SetHost(sharedHost)
                _childLayer.SetFocusForwarder(_requestFocus)
            End If

            InvalidateVisual()
        End Sub

        Public Sub Detach()
            If _disposed OrElse Not _isAttached Then Exit Sub
            ' Focus is released while the invalidate callback is still set, so the LostFocus
            ' repaint still reaches the host.
            If _hasKeyboardFocus Then SetKeyboardFocusInternal(False)
            ' Children are detached in reverse registration order and stay registered, so a later
            ' Attach reconnects them. OnDetached below sees its children already detached.
            For index As Integer = _children.Count - 1 To 0 Step -1
                Dim child = _children(index)
                If child Is Nothing Then Continue For
                child.Detach()
            Next
            If _childLayer IsNot Nothing Then
                _childLayer.SetHost(Nothing)
                _childLayer.SetInvalidate(Nothing)
                _childLayer.SetFocusForwarder(Nothing)
            End If
            ' OnDetached runs while Host and the invalidate callback are still available; they are
            ' cleared only afterwards.
            OnDetached()
            _host = Nothing
            _invalidate = Nothing
            _isAttached = False
        End Sub

        ' ============================================================
        ' RENDER (chamado pelo host)
        ' ============================================================

        Friend Sub RenderInternal(canvas As SKCanvas, ctx As ThemeContext, pixelBounds As SKRect)
            If _disposed OrElse Not _visible Then Exit Sub
            If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
            ' Bounds at or below 0.5 pixel on either axis skip drawing; for example, a width of
            ' 0.4 renders nothing.
            If pixelBounds.Width <= 0.5F OrElse pixelBounds.Height <= 0.5F Then Exit Sub

            ' The clip only decides whether to draw at all, and the canvas is not clipped here.
            ' For example, at dpi 1.5 a logical clip (0,0,100,20) becomes (0,0,150,30); pixel
            ' bounds (0,40,150,70) do not overlap it, so Render is skipped.
            If _clipBoundsL.HasValue Then
                Dim clipPixelBounds As SKRect = LogicalToPixelRect(_clipBoundsL.Value, ctx)
                If clipPixelBounds.Width <= 0.5F OrElse
                   clipPixelBounds.Height <= 0.5F OrElse
                   Not RectsIntersect(pixelBounds, clipPixelBounds) Then
                    Exit Sub
                End If
            End If

            Render(canvas, ctx, pixelBounds)
        End Sub

        ' ============================================================
        ' INPUT (mouse) – contrato interno FASE 4
        ' ============================================================

        Friend Sub MouseMoveInternal(ctx As ThemeContext, ptPx As SKPoint)
            ' Hidden, disabled or disposed controls ignore moves and wheel events and report press
            ' and release events as unhandled.
            If _disposed OrElse Not _visible OrElse Not _enabled OrElse ctx Is Nothing Then Exit Sub
            OnMouseMove(ctx, ptPx)
        End Sub

        Friend Function MouseDownInternal(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If _disposed OrElse Not _visible OrElse Not _enabled OrElse ctx Is Nothing Then
                Return False
            End If

            ' Only handled events repaint; a False result means this control did not consume the
            ' press.
            Dim handled = OnMouseDown(ctx, ptPx, button)
            If handled Then
                InvalidateVisual()
            End If

            Return handled
        End Function

        Friend Function MouseUpInternal(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If _disposed OrElse Not _visible OrElse Not _enabled OrElse ctx Is Nothing Then
                Return False
            End If

            Dim handled = OnMouseUp(ctx, ptPx, button)
            If handled Then
                InvalidateVisual()
            End If

            Return handled
        End Function

        Friend Sub MouseWheelInternal(ctx As ThemeContext, delta As Integer, ptPx As SKPoint)
            If _disposed OrElse Not _visible OrElse Not _enabled OrElse ctx Is Nothing Then Exit Sub
            OnMouseWheel(ctx, delta, ptPx)
        End Sub

        Friend Sub MouseLeaveInternal(ctx As ThemeContext)
            ' Leave, cancel and host focus loss skip the visible and enabled checks, so a control
            ' hidden or disabled in the middle of an interaction still gets these hooks.
            If _disposed OrElse ctx Is Nothing Then Exit Sub
            OnMouseLeave(ctx)
        End Sub

        Friend Sub MouseCancelInternal(ctx As ThemeContext)
            If _disposed OrElse ctx Is Nothing Then Exit Sub
            OnMouseCancel(ctx)
            ' Cancel and host focus loss always repaint, whether or not the hook changed anything.
            InvalidateVisual()
        End Sub

        Friend Sub HostLostFocusInternal(ctx As ThemeContext)
            If _disposed OrElse ctx Is Nothing Then Exit Sub
            OnHostLostFocus(ctx)
            InvalidateVisual()
        End Sub

        Friend Function KeyDownInternal(ctx As ThemeContext, keyCode As Keys) As Boolean
            If _disposed OrElse Not _visible OrElse Not _enabled OrElse ctx Is Nothing Then
                Return False
            End If
            ' Key events go only to the control holding keyboard focus; any other control returns
            ' False.
            If Not _hasKeyboardFocus Then Return False

            Dim handled = OnKeyDown(ctx, keyCode)
            If handled Then
                InvalidateVisual()
            End If

            Return handled
        End Function

        Friend Function KeyUpInternal(ctx As ThemeContext, keyCode As Keys) As Boolean
            If _disposed OrElse Not _visible OrElse Not _enabled OrElse ctx Is Nothing Then
                Return False
            End If
            If Not _hasKeyboardFocus Then Return False

            Dim handled = OnKeyUp(ctx, keyCode)
            If handled Then
                InvalidateVisual()
            End If

            Return handled
        End Function

        Friend Function TextInputInternal(ctx As ThemeContext, text As String) As Boolean
            If _disposed OrElse Not _visible OrElse Not _enabled OrElse ctx Is Nothing Then
                Return False
            End If
            ' Null or empty text is reported as unhandled and never reaches OnTextInput.
            If Not _hasKeyboardFocus OrElse String.IsNullOrEmpty(text) Then
                Return False
            End If

            Dim handled = OnTextInput(ctx, text)
            If handled Then
                InvalidateVisual()
            End If

            Return handled
        End Function

        ' ============================================================
        ' FOCO – pedido visual (host)
        ' ============================================================

        Friend Function WantsKeyboardFocusInternal() As Boolean
            ' Hidden, disabled or disposed controls never ask for keyboard focus, whatever the
            ' subclass override returns.
            If _disposed OrElse Not _visible OrElse Not _enabled Then Return False
            Return WantsKeyboardFocus()
        End Function

        ''' <summary>
        ''' Called by the Visible and Enabled setters, Detach and UnregisterChild. The subclass hook
        ''' runs before the public event, then the control repaints; setting the current value again
        ''' does nothing.
        ''' </summary>
        Protected Friend Sub SetKeyboardFocusInternal(value As Boolean)
            If _disposed Then Exit Sub
            If _hasKeyboardFocus = value Then Exit Sub

            _hasKeyboardFocus = value
            If value Then
                OnGotKeyboardFocus()
                RaiseGotFocusSafe()
            Else
                OnLostKeyboardFocus()
                RaiseLostFocusSafe()
            End If

            InvalidateVisual()
        End Sub

        ' ============================================================
        ' UTILITÁRIOS USADOS PELOS SUBCONTROLES
        ' ============================================================

        Friend Function ExcludeFromPointerRoutingInternal() As Boolean
            ' Disposed or hidden controls are always excluded, and otherwise the subclass decides;
            ' Enabled plays no part here.
            If _disposed OrElse Not _visible Then Return True
            Return ExcludeFromPointerRouting()
        End Function

        ''' <summary>
        ''' Falls back to a scale of 1 when ctx is Nothing or its Dpi is zero, negative, NaN or
        ''' infinite. For example, bounds (10,10,110,40) at dpi 2 give (20,20,220,80).
        ''' </summary>
        Protected Function GetPixelBounds(ctx As ThemeContext) As SKRect
            Dim dpi = 1.0F
            If ctx IsNot Nothing Then
                dpi = ctx.Dpi
                If dpi <= 0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F
            End If

            Return New SKRect(
                _boundsL.Left * dpi,
                _boundsL.Top * dpi,
                _boundsL.Right * dpi,
                _boundsL.Bottom * dpi
            )
        End Function

        ''' <summary>
        ''' The default hit area is the scaled bounds rectangle. SKRect.Contains counts the left and
        ''' top edges as inside and the right and bottom edges as outside.
        ''' </summary>
        Protected Overridable Function HitTest(ctx As ThemeContext, ptPx As SKPoint) As Boolean
            Dim r = GetPixelBounds(ctx)
            Return r.Contains(ptPx.X, ptPx.Y)
        End Function

        Friend Function HitTestPx(ctx As ThemeContext, ptPx As SKPoint) As Boolean
            ' The clip is tested before the subclass hit test, so a point outside the clip misses
            ' even when it lies inside the bounds.
            If _disposed OrElse Not _visible OrElse ctx Is Nothing Then Return False
            If _clipBoundsL.HasValue Then
                Dim clipPixelBounds As SKRect = LogicalToPixelRect(_clipBoundsL.Value, ctx)
                If Not clipPixelBounds.Contains(ptPx.X, ptPx.Y) Then Return False
            End If
            Return HitTest(ctx, ptPx)
        End Function

        ''' <summary>
        ''' Same scaling and same Dpi fallback as GetPixelBounds, but for any rectangle instead of
        ''' this control's bounds.
        ''' </summary>
        Private Shared Function LogicalToPixelRect(boundsLogical As SKRect, ctx As ThemeContext) As SKRect
            Dim dpi = 1.0F
            If ctx IsNot Nothing Then
                dpi = ctx.Dpi
                If dpi <= 0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F
            End If
            Return New SKRect(
                boundsLogical.Left * dpi,
                boundsLogical.Top * dpi,
                boundsLogical.Right * dpi,
                boundsLogical.Bottom * dpi
            )
        End Function

        ''' <summary>
        ''' Uses strict comparisons, so rectangles that only touch do not intersect. For example, a
        ''' (0,0,10,10) and b (10,0,20,10) give False.
        ''' </summary>
        Private Shared Function RectsIntersect(a As SKRect, b As SKRect) As Boolean
            If a.Right <= b.Left OrElse b.Right <= a.Left Then Return False
            If a.Bottom <= b.Top OrElse b.Bottom <= a.Top Then Return False
            Return True
        End Function

        Protected Sub InvalidateVisual()
            ' If the callback calls InvalidateVisual on this control again before returning, the
            ' nested call is dropped. Finally resets the flag, so an exception cannot leave later
            ' repaints blocked.
            If _disposed OrElse _invalidate Is Nothing OrElse _invalidatePending Then Exit Sub
            _invalidatePending = True
            Try
                _invalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(InvalidateVisual))
            Finally
                _invalidatePending = False
            End Try
        End Sub

        ' ============================================================
        ' Hooks para subclasses
        ' ============================================================

        Protected Overridable Sub OnAttached()
        End Sub

        Protected Overridable Sub OnDetached()
        End Sub

        Protected Overridable Sub OnBoundsChanged()
        End Sub

        Protected Overridable Sub OnEnabledChanged()
        End Sub

        Protected Overridable Sub OnVisibleChanged()
        End Sub

        Protected Overridable Sub OnMouseMove(ctx As ThemeContext, ptPx As SKPoint)
        End Sub

        ''' <summary>
        ''' The default input hooks return False, so the entry points above treat the event as
        ''' unhandled and do not repaint.
        ''' </summary>
        Protected Overridable Function OnMouseDown(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            Return False
        End Function

        Protected Overridable Function OnMouseUp(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            Return False
        End Function

        Protected Overridable Sub OnMouseWheel(ctx As ThemeContext, delta As Integer, ptPx As SKPoint)
        End Sub

        Protected Overridable Sub OnMouseLeave(ctx As ThemeContext)
        End Sub

        Protected Overridable Sub OnMouseCancel(ctx As ThemeContext)
        End Sub

        Protected Overridable Sub OnHostLostFocus(ctx As ThemeContext)
        End Sub

        Protected Overridable Function OnKeyDown(ctx As ThemeContext, keyCode As Keys) As Boolean
            Return False
        End Function

        Protected Overridable Function OnKeyUp(ctx As ThemeContext, keyCode As Keys) As Boolean
            Return False
        End Function

        Protected Overridable Function OnTextInput(ctx As ThemeContext, text As String) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' By default a control does not ask for keyboard focus.
        ''' </summary>
        Protected Overridable Function WantsKeyboardFocus() As Boolean
            Return False
        End Function

        Friend Function WantsPointerFocusInternal() As Boolean
            ' Same gate as keyboard focus: disposed, hidden or disabled controls never ask for
            ' pointer focus.
            If _disposed OrElse Not _visible OrElse Not _enabled Then Return False
            Return WantsPointerFocus()
        End Function

        Protected Overridable Function WantsPointerFocus() As Boolean
            ' Defaults to the keyboard answer, so overriding only WantsKeyboardFocus changes both.
            Return WantsKeyboardFocus()
        End Function

        Protected Overridable Function ExcludeFromPointerRouting() As Boolean
            Return False
        End Function

        Protected Overridable Sub OnGotKeyboardFocus()
        End Sub

        Protected Overridable Sub OnLostKeyboardFocus()
        End Sub

        ' ============================================================
        ' Helpers protegidos para valores derivados
        ' ============================================================

        Protected Sub RaiseTextChanged()
            ' VB allows RaiseEvent only in the declaring class, so derived controls raise
            ' TextChanged through this wrapper.
            RaiseTextChangedSafe()
        End Sub

        ' ============================================================
        ' Dispose controlado
        ' ============================================================

        Public Sub Dispose() Implements IDisposable.Dispose
            ' A second call does nothing.
            If _disposed Then Exit Sub

            ' Detach runs before the flag is set, because Detach exits early once disposed. This
            ' releases focus and runs OnDetached for the whole subtree.
            Detach()
            ' Setting the flag first means Dispose(True) runs with every setter, InvalidateVisual
            ' and focus request already turned into no-ops.
            _disposed = True

            Try
                Dispose(True)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose))
            End Try
            ' The layer is disposed in its own Try, so a failure there does not stop the fields
            ' below from being cleared.
            If _childLayer IsNot Nothing Then
                Try
                    _childLayer.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose))
                End Try
                _childLayer = Nothing
            End If

            _host = Nothing
            _invalidate = Nothing
            _requestFocus = Nothing
            _hasKeyboardFocus = False
            _isAttached = False
            _parentControl = Nothing
            ' Children are only dropped from the list here; they are neither disposed nor unlinked
            ' from this parent.
            _children.Clear()
        End Sub

        ''' <summary>
        ''' Cleanup hook for subclasses; the base calls it only with True, after detaching and after
        ''' the disposed flag is set.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
        End Sub

        ' ============================================================
        ' LAYER (criado sob demanda pela subclasse)
        ' ============================================================

        Private _childLayer As ControlsLayer

        Friend ReadOnly Property ChildLayerInternal As ControlsLayer
            Get
                ' Created on first access using the current invalidate callback, host and focus
                ' callback; if that happens before Attach, these are Nothing until Attach pushes
                ' real values.
                If _childLayer Is Nothing Then
                    _childLayer = New ControlsLayer(_invalidate, Me)
                    _childLayer.SetFocusForwarder(_requestFocus)
                    _childLayer.SetHost(_host)
                End If
                Return _childLayer
            End Get
        End Property

        Friend Function HasChildLayerInternal() As Boolean
            ' Unlike reading ChildLayerInternal, this never creates a layer; it is True only when
            ' a layer exists and holds at least one item.
            Return _childLayer IsNot Nothing AndAlso _childLayer.Count > 0
        End Function

    End Class
End Namespace
