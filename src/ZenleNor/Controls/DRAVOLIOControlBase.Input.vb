' Routes host input into a control. Each Friend entry point checks disposal, a non-null context
' and, for most kinds of input, visibility and enablement; keyboard input also needs focus. It
' then calls the matching overridable hook and requests a repaint when the hook reports the input
' handled. Hit testing turns logical bounds into pixels using the context DPI, rejects points
' outside the optional clip, and then tests the layout slot's hit bounds. Text changes and
' size-affecting changes invalidate the cached layout slot and ask the runtime services for a
' layout refresh.
Imports ZenleNor.Diagnostics
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports System.Windows.Forms
Imports SkiaSharp

Namespace ZenleNor.Controls
    Partial Public MustInherit Class DRAVOLIOControlBase

        ''' <summary>
        ''' Reached only through RenderInternal, which first filters out disposed, hidden, tiny and
        ''' clipped-out controls.
        ''' </summary>
        Protected MustOverride Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)

#Region "=== Internal Dispatch ==="
        '==============================================================
        '================ Internal input entry points =================
        '==============================================================
        Friend Sub MouseMoveInternal(ctx As JalriRexContext, ptPx As SKPoint)
            ' Moves return nothing and cause no repaint; a hook that changes hover state has to
            ' call InvalidateVisual itself.
            If _disposed OrElse Not _visible OrElse Not _enabled OrElse ctx Is Nothing Then Return
            OnMouseMove(ctx, ptPx)
        End Sub

        Friend Function MouseDownInternal(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If _disposed OrElse Not _visible OrElse Not _enabled OrElse ctx Is Nothing Then Return False
            Dim handled As Boolean = OnMouseDown(ctx, ptPx, button)
            ' A repaint is requested only for handled input.
            If handled Then InvalidateVisual()
            Return handled
        End Function

        Friend Function MouseUpInternal(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If _disposed OrElse Not _visible OrElse Not _enabled OrElse ctx Is Nothing Then Return False
            Dim handled As Boolean = OnMouseUp(ctx, ptPx, button)
            If handled Then InvalidateVisual()
            Return handled
        End Function

        Friend Function MouseWheelInternal(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint) As Boolean
            ' A zero delta is rejected before the control is asked. WantsPointerWheel declares
            ' interest at the point, and CanHandlePointerWheel then decides for this delta. Once
            ' both agree, the wheel counts as handled whatever OnMouseWheel does.
            If _disposed OrElse Not _visible OrElse Not _enabled OrElse ctx Is Nothing OrElse delta = 0 Then Return False
            If Not WantsPointerWheel(ctx, ptPx) Then Return False
            If Not CanHandlePointerWheel(ctx, delta, ptPx) Then Return False
            OnMouseWheel(ctx, delta, ptPx)
            Return True
        End Function

        Friend Sub MouseLeaveInternal(ctx As JalriRexContext)
            ' Leave, cancel and host focus loss skip the visibility and enablement checks, so they
            ' also reach controls that are hidden or disabled.
            If _disposed OrElse ctx Is Nothing Then Return
            OnMouseLeave(ctx)
        End Sub

        Friend Sub MouseCancelInternal(ctx As JalriRexContext)
            If _disposed OrElse ctx Is Nothing Then Return
            ' Cancel requests a repaint whether or not the hook changed anything.
            OnMouseCancel(ctx)
            InvalidateVisual()
        End Sub

        Friend Sub HostLostFocusInternal(ctx As JalriRexContext)
            If _disposed OrElse ctx Is Nothing Then Return
            OnHostLostFocus(ctx)
            InvalidateVisual()
        End Sub

        Friend Function KeyDownInternal(ctx As JalriRexContext, keyCode As Keys) As Boolean
            ' Keyboard input also needs _hasKeyboardFocus, on top of the visibility and enablement
            ' checks.
            If _disposed OrElse Not _visible OrElse Not _enabled OrElse ctx Is Nothing OrElse Not _hasKeyboardFocus Then Return False
            Dim handled As Boolean = OnKeyDown(ctx, keyCode)
            If handled Then InvalidateVisual()
            Return handled
        End Function

        Friend Function KeyUpInternal(ctx As JalriRexContext, keyCode As Keys) As Boolean
            If _disposed OrElse Not _visible OrElse Not _enabled OrElse ctx Is Nothing OrElse Not _hasKeyboardFocus Then Return False
            Dim handled As Boolean = OnKeyUp(ctx, keyCode)
            If handled Then InvalidateVisual()
            Return handled
        End Function

        Friend Function TextInputInternal(ctx As JalriRexContext, text As String) As Boolean
            If _disposed OrElse Not _visible OrElse Not _enabled OrElse ctx Is Nothing OrElse Not _hasKeyboardFocus Then Return False
            ' Null or empty text returns False without calling the hook.
            If String.IsNullOrEmpty(text) Then Return False
            Dim handled As Boolean = OnTextInput(ctx, text)
            If handled Then InvalidateVisual()
            Return handled
        End Function
#End Region

#Region "=== Internal Public State Facade ==="
        '==============================================================
        '====== Internal public-state facade for same-assembly route =
        '==============================================================
        Friend Function WantsKeyboardFocusInternal() As Boolean
            ' Hidden or disabled controls report False whatever the override returns.
            If _disposed OrElse Not _visible OrElse Not _enabled Then Return False
            Return WantsKeyboardFocus()
        End Function

        ''' <summary>
        ''' Returns when the value is unchanged, so the hooks and events fire only on a real
        ''' transition. The hook runs before the event, so subscribers see the control already
        ''' updated.
        ''' </summary>
        Protected Friend Sub SetKeyboardFocusInternal(value As Boolean)
            If _disposed OrElse _hasKeyboardFocus = value Then Return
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
#End Region

#Region "=== Input Topology Gates ==="
        '==============================================================
        '================ Input topology and policy gates =============
        '==============================================================
        Friend Function ExcludeFromPointerRoutingInternal() As Boolean
            ' Hidden or disposed controls are left out of pointer routing whatever the override
            ' returns.
            If _disposed OrElse Not _visible Then Return True
            Return ExcludeFromPointerRouting()
        End Function

        Protected Function GetPixelBounds(ctx As JalriRexContext) As SKRect
            ' The DPI falls back to 1 for a missing context or for a zero, negative, NaN or
            ' infinite value. Example: bounds (10,20,110,50) at DPI 1.5 give (15,30,165,75).
            Dim dpi As Single = 1.0F
            If ctx IsNot Nothing Then
                dpi = ctx.Dpi
                If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F
            End If

            Return New SKRect(
            _boundsL.Left * dpi,
            _boundsL.Top * dpi,
            _boundsL.Right * dpi,
            _boundsL.Bottom * dpi)
        End Function

        Protected Overridable Function HitTest(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            Return GetPixelHitBounds(ctx).Contains(ptPx.X, ptPx.Y)
        End Function

        Friend Function HitTestPx(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            If _disposed OrElse Not _visible OrElse ctx Is Nothing Then Return False
            ' The clip is tested first, so an overridden HitTest only sees points inside the
            ' visible region.
            If _clipBoundsL.HasValue Then
                Dim clipPx As SKRect = LogicalToPixelRect(_clipBoundsL.Value, ctx)
                If Not clipPx.Contains(ptPx.X, ptPx.Y) Then Return False
            End If

            Return HitTest(ctx, ptPx)
        End Function

        Protected Function GetPixelHitBounds(ctx As JalriRexContext) As SKRect
            ' Hit bounds come from the layout slot; plain pixel bounds are used only when no slot
            ' is available.
            Dim slot As DRAVOLIOLayoutSlot = LastLayoutSlotInternal
            If slot Is Nothing Then Return GetPixelBounds(ctx)
            Return LogicalToPixelRect(slot.HitBounds, ctx)
        End Function
#End Region

#Region "=== Raw Input Policy Hooks ==="
        '==============================================================
        '================ Raw input policy hooks ======================
        '==============================================================
        Protected Overridable Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
        End Sub

        Protected Overridable Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            Return False
        End Function

        Protected Overridable Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            Return False
        End Function

        Friend Overridable Function WantsPointerWheel(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            Return False
        End Function

        Friend Overridable Function CanHandlePointerWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint) As Boolean
            ' By default a control can handle every wheel delta at any point where it wants the
            ' wheel.
            Return WantsPointerWheel(ctx, ptPx)
        End Function

        Protected Overridable Sub OnMouseWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint)
        End Sub

        Protected Overridable Sub OnMouseLeave(ctx As JalriRexContext)
        End Sub

        Protected Overridable Sub OnMouseCancel(ctx As JalriRexContext)
        End Sub

        Protected Overridable Sub OnHostLostFocus(ctx As JalriRexContext)
        End Sub

        Protected Overridable Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            Return False
        End Function

        Protected Overridable Function OnKeyUp(ctx As JalriRexContext, keyCode As Keys) As Boolean
            Return False
        End Function

        Protected Overridable Function OnTextInput(ctx As JalriRexContext, text As String) As Boolean
            Return False
        End Function


        Protected Overridable Function WantsKeyboardFocus() As Boolean
            Return False
        End Function

        Friend Function WantsPointerFocusInternal() As Boolean
            If _disposed OrElse Not _visible OrElse Not _enabled Then Return False
            Return WantsPointerFocus()
        End Function

        Protected Overridable Function WantsPointerFocus() As Boolean
            ' By default, pointer focus follows keyboard focus interest.
            Return WantsKeyboardFocus()
        End Function

        Protected Overridable Function ExcludeFromPointerRouting() As Boolean
            Return False
        End Function

        Protected Overridable Sub OnGotKeyboardFocus()
        End Sub

        Protected Overridable Sub OnLostKeyboardFocus()
        End Sub

        Protected Sub RaiseTextChanged()
            ' The slot is invalidated before the event, so handlers that read it get a rebuilt
            ' slot. The layout refresh is requested after the handlers have run.
            InvalidateLayoutSlotInternal()
            RaiseTextChangedSafe()
            RequestSizeLayoutRefreshInternal("DRAVOLIOControlBase.TextChanged")
        End Sub

        Protected Sub RequestSizeLayoutRefreshForSizeAffectingChange(reason As String)
            InvalidateLayoutSlotInternal()
            RequestSizeLayoutRefreshInternal(reason)
        End Sub

        Friend Sub InvalidateLayoutSlotInternal()
            If _disposed Then Return
            ' Example: with generation 4 and a cached slot at 4, the generation becomes 5 and the
            ' cache becomes Nothing at -1. TryGetCurrentLayoutSlotInternal then returns False
            ' until LastLayoutSlotInternal rebuilds the slot.
            _layoutSlotGeneration += 1
            _lastLayoutSlot = Nothing
            _lastLayoutSlotGeneration = -1
        End Sub

        Private Sub RequestSizeLayoutRefreshInternal(reason As String)
            ' Without runtime services, no layout refresh is requested.
            If _disposed OrElse _runtimeServices Is Nothing Then Return
            _runtimeServices.RequestSizeLayoutRefresh(reason)
        End Sub

#End Region

    End Class
End Namespace
