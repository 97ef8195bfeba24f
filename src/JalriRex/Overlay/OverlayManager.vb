' Manages three groups of overlay layers drawn over a host control. The first group is a single
' interactive overlay plus an optional child popup, both delegated to an OverlayHost. The other
' two groups are keyed adorners and keyed passive overlays, each kept in a dictionary with a
' separate list that records stacking order. Every open call checks the key, the content kind and
' that the content is not already mounted anywhere, and it is refused while input is dispatching
' or a frame is rendering; owner-aware content then receives a reference to the manager. Passive
' overlays get pointer input through top-first hit testing, with a hot key that tracks hover and a
' captured key that lasts from a press to its release, while all other input goes to the host.
' After Dispose, public members return early or report False.
Imports JalriRex.General
Imports SkiaSharp

Namespace JalriRex.Overlay
Friend NotInheritable Class OverlayManager
    Implements OverlayService, IDisposable

    ''' <summary>
    ''' Pairs a key with its layer so routing loops can look the key up in the dictionary again
    ''' after calling into content, which may have closed or replaced that layer in the meantime.
    ''' </summary>
    Private NotInheritable Class OverlayStackEntry
        Public Sub New(key As String, layer As OverlayLayer)
            _Key = key
            _Layer = layer
        End Sub

        Private ReadOnly _Key As String
        Public ReadOnly Property Key As String
            Get
                Return _Key
            End Get
        End Property

        Private ReadOnly _Layer As OverlayLayer
        Public ReadOnly Property Layer As OverlayLayer
            Get
                Return _Layer
            End Get
        End Property
    End Class

    '============================================================
    '  Fields
    '============================================================

    Private ReadOnly _host As OverlayHost

    ''' <summary>
    ''' Keys are compared ordinally, so keys that differ only in case are separate adorners.
    ''' </summary>
    Private ReadOnly _adorners As New Dictionary(Of String, OverlayLayer)(StringComparer.Ordinal)
    ''' <summary>
    ''' The last key is the topmost adorner. ShowAdorner removes a key before appending it, so each
    ''' key appears at most once.
    ''' </summary>
    Private ReadOnly _adornerOrder As New List(Of String)()

    ''' <summary>
    ''' Passive overlays use the same ordinal keys as adorners, but only they take part in pointer
    ''' routing and hover/capture tracking.
    ''' </summary>
    Private ReadOnly _passiveOverlays As New Dictionary(Of String, OverlayLayer)(StringComparer.Ordinal)
    ''' <summary>
    ''' The last key is the topmost passive overlay, the first one hit-tested and the last one
    ''' painted.
    ''' </summary>
    Private ReadOnly _passiveOrder As New List(Of String)()

    ''' <summary>
    ''' Key of the passive overlay that last received a pointer move. It gets MouseLeave when the
    ''' pointer moves off it, leaves the host or the host loses focus.
    ''' </summary>
    Private _hotPassiveKey As String
    ''' <summary>
    ''' Set only when passive content consumes a mouse down. The matching MouseUp goes to this layer
    ''' wherever the pointer is, and the key is then cleared.
    ''' </summary>
    Private _capturedPassiveKey As String

    ''' <summary>
    ''' Depth counters rather than flags, so nested dispatch or render stays marked until the
    ''' outermost call exits. The Exit methods stop at zero, so an unmatched exit never makes the
    ''' count negative.
    ''' </summary>
    Private _dispatchDepth As Integer
    Private _renderDepth As Integer
    Private _disposed As Boolean

    ''' <summary>
    ''' Also counts the host's own dispatch, so an open call made from inside an interactive
    ''' overlay's handler is seen as dispatching too.
    ''' </summary>
    Private ReadOnly Property IsDispatching As Boolean
        Get
            Return _dispatchDepth > 0 OrElse _host.IsDispatching
        End Get
    End Property

    Private ReadOnly Property IsRendering As Boolean
        Get
            Return _renderDepth > 0 OrElse _host.IsRendering
        End Get
    End Property

    ''' <summary>
    ''' Passes the current dispatch and render state to OverlaySystemConstitution, which decides
    ''' whether opening is allowed. The caller name identifies the entry point if that check fails.
    ''' </summary>
    Private Sub AssertCanOpenOrReplace(callerName As String)
        OverlaySystemConstitution.AssertCanOpenOverlay(IsDispatching, IsRendering, callerName)
    End Sub

    Private Sub EnterDispatch()
        _dispatchDepth += 1
    End Sub

    Private Sub ExitDispatch()
        If _dispatchDepth > 0 Then _dispatchDepth -= 1
    End Sub

    Private Sub EnterRender()
        _renderDepth += 1
    End Sub

    Private Sub ExitRender()
        If _renderDepth > 0 Then _renderDepth -= 1
    End Sub

    '============================================================
    '  Construction
    '============================================================

    Public Sub New(hostControl As Control)
        If hostControl Is Nothing Then Throw New ArgumentNullException(NameOf(hostControl))
        ' The host wraps the control and owns the interactive overlay and child popup. This
        ' manager keeps adorners and passive overlays itself.
        _host = New OverlayHost(hostControl)
    End Sub

    '============================================================
    '  External read model
    '============================================================

    Public ReadOnly Property HasChildPopupOverlay As Boolean Implements OverlayService.HasChildPopupOverlay
        Get
            Return If(_disposed, False, _host.HasChildPopupOverlay)
        End Get
    End Property

    Public ReadOnly Property HasAnyOverlayVisual As Boolean Implements OverlayService.HasAnyOverlayVisual
        Get
            ' True if any adorner or passive overlay exists, even when no interactive overlay is
            ' shown.
            Return If(_disposed, False, _host.HasInteractiveOverlay OrElse _adorners.Count > 0 OrElse _passiveOverlays.Count > 0)
        End Get
    End Property

    Public ReadOnly Property HasInteractiveOverlay As Boolean Implements OverlayService.HasInteractiveOverlay
        Get
            Return If(_disposed, False, _host.HasInteractiveOverlay)
        End Get
    End Property

    Public ReadOnly Property HasBlockingOverlay As Boolean Implements OverlayService.HasBlockingOverlay
        Get
            Return If(_disposed, False, _host.HasBlockingOverlay)
        End Get
    End Property

    ''' <summary>
    ''' Uses the same hit test as pointer routing, so a passive overlay that ignores pointer input
    ''' or fails its precise hit test does not count as present at the point.
    ''' </summary>
    Public Function HasPassiveOverlayAt(pt As SKPoint) As Boolean Implements OverlayService.HasPassiveOverlayAt
        If _disposed Then Return False

        For Each layer In GetPassiveSnapshotTopFirst()
            If PassiveHitTest(layer, pt) Then Return True
        Next

        Return False
    End Function

    '============================================================
    '  Interactive overlay API
    '============================================================

    Public Sub ShowInteractiveOverlay(content As OverlayContent, bounds As SKRect, Optional transition As OverlayTransitionOptions = Nothing) Implements OverlayService.ShowInteractiveOverlay
        ' The disposed check comes before the null check, so after Dispose even a null content is
        ' ignored without an exception.
        If _disposed Then Return
        If content Is Nothing Then Throw New ArgumentNullException(NameOf(content))
        AssertCanOpenOrReplace("OverlayManager.ShowInteractiveOverlay")

        ' The mounted check runs before passive interactions are cancelled, so rejected content
        ' leaves existing hover and capture state as it was.
        AssertContentNotMounted(content, "OverlayManager.ShowInteractiveOverlay")
        ' Passive hover and capture are ended because the passive routing methods ignore input
        ' while an interactive overlay is shown. Without this, a passive layer could stay hot or
        ' keep waiting for a MouseUp.
        CancelPassiveOverlayInteractions()

        ' The layer is built first so its Policy.Kind can be checked. The owner is assigned only
        ' after every assertion passes, so rejected content never receives a back-reference to the
        ' manager.
        Dim layer As New OverlayLayer(content, bounds, transition)
        OverlaySystemConstitution.AssertInteractiveKind(layer.Policy.Kind, "OverlayManager.ShowInteractiveOverlay")
        AssignOverlayOwnerAfterValidation(content)
        _host.Show(layer)
        Invalidate()
    End Sub

    Public Sub CloseInteractiveOverlay() Implements OverlayService.CloseInteractiveOverlay
        If _disposed Then Return
        ' Closing and the bounds and transition updates below go straight to the host and then ask
        ' for a repaint.
        _host.CloseOverlay()
        Invalidate()
    End Sub

    Public Sub SetInteractiveOverlayBounds(bounds As SKRect) Implements OverlayService.SetInteractiveOverlayBounds
        If _disposed Then Return
        _host.SetBounds(bounds)
        Invalidate()
    End Sub

    Public Sub ReplayInteractiveOverlayOpenTransition(Optional transition As OverlayTransitionOptions = Nothing) Implements OverlayService.ReplayInteractiveOverlayOpenTransition
        If _disposed Then Return
        _host.ReplayOpenTransition(transition)
        Invalidate()
    End Sub

    '============================================================
    '  Child popup API
    '============================================================

    Public Sub ShowChildPopupOverlay(content As OverlayContent, bounds As SKRect, Optional transition As OverlayTransitionOptions = Nothing) Implements OverlayService.ShowChildPopupOverlay
        ' Unlike ShowInteractiveOverlay, this does not cancel passive interactions, and the kind
        ' must pass the child-popup check instead.
        If _disposed Then Return
        If content Is Nothing Then Throw New ArgumentNullException(NameOf(content))
        AssertCanOpenOrReplace("OverlayManager.ShowChildPopupOverlay")

        AssertContentNotMounted(content, "OverlayManager.ShowChildPopupOverlay")

        Dim layer As New OverlayLayer(content, bounds, transition)
        OverlaySystemConstitution.AssertChildPopupKind(layer.Policy.Kind, "OverlayManager.ShowChildPopupOverlay")
        AssignOverlayOwnerAfterValidation(content)
        _host.ShowChildPopup(layer)
        Invalidate()
    End Sub

    Public Sub CloseChildPopupOverlay() Implements OverlayService.CloseChildPopupOverlay
        If _disposed Then Return
        _host.CloseChildPopup()
        Invalidate()
    End Sub

    Public Sub SetChildPopupOverlayBounds(bounds As SKRect) Implements OverlayService.SetChildPopupOverlayBounds
        If _disposed Then Return
        _host.SetChildPopupBounds(bounds)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Only content that implements IOverlayOwnerAware is told its owner. Other content is mounted
    ''' without a reference to the manager.
    ''' </summary>
    Private Sub AssignOverlayOwnerAfterValidation(content As OverlayContent)
        If content Is Nothing Then Throw New ArgumentNullException(NameOf(content))

        Dim ownerAware = TryCast(content, IOverlayOwnerAware)
        If ownerAware IsNot Nothing Then ownerAware.SetOverlayOwner(Me)
    End Sub

    ''' <summary>
    ''' Runs over a snapshot so that content callbacks that close overlays do not change the
    ''' collection being walked. Each callback has its own Try, so a failing MouseLeave still lets
    ''' CancelInteraction run.
    ''' </summary>
    Private Sub CancelPassiveOverlayInteractions()
        If _passiveOverlays.Count = 0 Then Return

        For Each layer In GetPassiveSnapshotTopFirst()
            If layer Is Nothing OrElse layer.Content Is Nothing Then Continue For
            Try
                layer.Content.MouseLeave()
            Catch ex As Exception
            End Try

            Try
                layer.Content.CancelInteraction()
            Catch ex As Exception
            End Try
        Next

        _hotPassiveKey = Nothing
        _capturedPassiveKey = Nothing
        Invalidate()
    End Sub

    '============================================================
    '  Adorners
    '============================================================

    Public Sub ShowAdorner(key As String, content As OverlayContent, bounds As SKRect) Implements OverlayService.ShowAdorner
        If _disposed Then Return
        ' The key is checked before content, so an illegal key fails even when content is also
        ' null.
        OverlaySystemConstitution.AssertLegalOverlayKey(key, "OverlayManager.ShowAdorner")
        If content Is Nothing Then Throw New ArgumentNullException(NameOf(content))
        AssertCanOpenOrReplace("OverlayManager.ShowAdorner")

        ' Closing any adorner under the same key first makes Show a replacement. It also removes
        ' the old content from the mounted check, so showing the same content again under the same
        ' key succeeds, while showing it under a different key does not.
        CloseAdornerCore(key)
        AssertContentNotMounted(content, "OverlayManager.ShowAdorner")

        Dim layer As New OverlayLayer(content, bounds, Nothing)
        OverlaySystemConstitution.AssertAdornerKind(layer.Policy.Kind, "OverlayManager.ShowAdorner")
        ' A newly built layer must be neither opened nor closed before it is registered.
        OverlaySystemConstitution.AssertLayerCanBeMounted(layer.IsOpened, layer.IsClosed, "OverlayManager.ShowAdorner")
        AssignOverlayOwnerAfterValidation(content)
        ' Add cannot hit a duplicate here because CloseAdornerCore already removed the key.
        ' Removing and then appending the order entry moves the key to the top.
        _adorners.Add(key, layer)
        _adornerOrder.Remove(key)
        _adornerOrder.Add(key)
        ' The layer is told it is open only after it is registered, so anything it does in
        ' response already finds it in the dictionary.
        layer.NotifyOpened()
        Invalidate()
    End Sub

    Public Sub SetAdornerBounds(key As String, bounds As SKRect) Implements OverlayService.SetAdornerBounds
        If _disposed Then Return
        OverlaySystemConstitution.AssertLegalOverlayKey(key, "OverlayManager.SetAdornerBounds")
        Dim layer As OverlayLayer = Nothing
        ' An unknown key is ignored and no repaint is requested.
        If _adorners.TryGetValue(key, layer) AndAlso layer IsNot Nothing Then
            layer.SetBounds(bounds)
            Invalidate()
        End If
    End Sub

    Public Sub CloseAdorner(key As String) Implements OverlayService.CloseAdorner
        If _disposed Then Return
        ' Unlike ShowAdorner and SetAdornerBounds, a blank key returns quietly here instead of
        ' going to the key assertion.
        If String.IsNullOrWhiteSpace(key) Then Return
        CloseAdornerCore(key)
    End Sub

    Private Sub CloseAdornerCore(key As String)
        If String.IsNullOrWhiteSpace(key) Then Return

        Dim layer As OverlayLayer = Nothing
        ' The layer is removed from both collections before CloseLayer, so if closing calls back
        ' into the manager the adorner is already gone. A failure while closing is swallowed, and
        ' a repaint is requested only when the key was found.
        If _adorners.TryGetValue(key, layer) Then
            _adorners.Remove(key)
            _adornerOrder.Remove(key)
            Try
                layer.CloseLayer()
            Catch ex As Exception
            End Try
            Invalidate()
        End If
    End Sub

    Public Sub CloseAllAdorners() Implements OverlayService.CloseAllAdorners
        If _disposed Then Return
        CloseAllAdornersCore()
    End Sub

    Private Sub CloseAllAdornersCore()
        If _adorners.Count = 0 Then Return

        ' The snapshot is taken before clearing because it reads layers from the dictionary.
        ' Layers are then closed top-first, with both collections already empty.
        Dim closing = GetAdornerSnapshotTopFirst()
        _adorners.Clear()
        _adornerOrder.Clear()

        For Each layer In closing
            If layer Is Nothing Then Continue For
            Try
                layer.CloseLayer()
            Catch ex As Exception
            End Try
        Next

        Invalidate()
    End Sub

    '============================================================
    '  Passive overlays
    '============================================================

    Public Sub ShowPassiveOverlay(key As String, content As OverlayContent, bounds As SKRect) Implements OverlayService.ShowPassiveOverlay
        If _disposed Then Return
        OverlaySystemConstitution.AssertLegalOverlayKey(key, "OverlayManager.ShowPassiveOverlay")
        If content Is Nothing Then Throw New ArgumentNullException(NameOf(content))
        AssertCanOpenOrReplace("OverlayManager.ShowPassiveOverlay")

        ' Same replace-then-check order as ShowAdorner. Closing also clears hot or captured state
        ' held under this key, so the new layer does not receive a MouseLeave or MouseUp meant for
        ' the old one.
        ClosePassiveOverlayCore(key)
        AssertContentNotMounted(content, "OverlayManager.ShowPassiveOverlay")

        Dim layer As New OverlayLayer(content, bounds, Nothing)
        OverlaySystemConstitution.AssertPassiveKind(layer.Policy.Kind, "OverlayManager.ShowPassiveOverlay")
        OverlaySystemConstitution.AssertLayerCanBeMounted(layer.IsOpened, layer.IsClosed, "OverlayManager.ShowPassiveOverlay")
        AssignOverlayOwnerAfterValidation(content)
        _passiveOverlays.Add(key, layer)
        _passiveOrder.Remove(key)
        _passiveOrder.Add(key)
        layer.NotifyOpened()
        Invalidate()
    End Sub

    Public Sub SetPassiveOverlayBounds(key As String, bounds As SKRect) Implements OverlayService.SetPassiveOverlayBounds
        If _disposed Then Return
        OverlaySystemConstitution.AssertLegalOverlayKey(key, "OverlayManager.SetPassiveOverlayBounds")
        Dim layer As OverlayLayer = Nothing
        If _passiveOverlays.TryGetValue(key, layer) AndAlso layer IsNot Nothing Then
            layer.SetBounds(bounds)
            Invalidate()
        End If
    End Sub

    Public Sub ClosePassiveOverlay(key As String) Implements OverlayService.ClosePassiveOverlay
        If _disposed Then Return
        If String.IsNullOrWhiteSpace(key) Then Return
        ClosePassiveOverlayCore(key)
    End Sub

    Private Sub ClosePassiveOverlayCore(key As String)
        If String.IsNullOrWhiteSpace(key) Then Return

        Dim layer As OverlayLayer = Nothing
        If _passiveOverlays.TryGetValue(key, layer) Then
            _passiveOverlays.Remove(key)
            _passiveOrder.Remove(key)
            ' Stale hot or captured keys are dropped so that a layer later shown under the same
            ' key is not treated as already hovered or pressed.
            If String.Equals(_hotPassiveKey, key, StringComparison.Ordinal) Then _hotPassiveKey = Nothing
            If String.Equals(_capturedPassiveKey, key, StringComparison.Ordinal) Then _capturedPassiveKey = Nothing
            Try
                layer.CloseLayer()
            Catch ex As Exception
            End Try
            Invalidate()
        End If
    End Sub

    Public Sub CloseAllPassiveOverlays() Implements OverlayService.CloseAllPassiveOverlays
        If _disposed Then Return
        CloseAllPassiveOverlaysCore()
    End Sub

    Private Sub CloseAllPassiveOverlaysCore()
        If _passiveOverlays.Count = 0 Then Return

        ' The snapshot comes before clearing, and hot and capture are reset together with the
        ' collections so no routing state points at a closed layer.
        Dim closing = GetPassiveSnapshotTopFirst()
        _passiveOverlays.Clear()
        _passiveOrder.Clear()
        _hotPassiveKey = Nothing
        _capturedPassiveKey = Nothing

        For Each layer In closing
            If layer Is Nothing Then Continue For
            Try
                layer.CloseLayer()
            Catch ex As Exception
            End Try
        Next

        Invalidate()
    End Sub

    Public Function RoutePassivePointerMove(pt As SKPoint) As Boolean Implements OverlayService.RoutePassivePointerMove
        If _disposed Then Return False
        ' Passive routing is switched off completely while the host shows an interactive overlay.
        If _host.HasInteractiveOverlay Then Return False
        If _passiveOverlays.Count = 0 Then Return False

        EnterDispatch()
        Try
            Dim newKey As String = Nothing
            Dim newLayer As OverlayLayer = Nothing

            ' Walks top-first, and the first layer that accepts pointer input and passes the hit
            ' test becomes the target.
            For Each entry In GetPassiveEntrySnapshotTopFirst()
                If entry Is Nothing Then Continue For
                Dim key = entry.Key
                Dim layer = entry.Layer
                If layer Is Nothing OrElse layer.Content Is Nothing Then Continue For
                If Not layer.Policy.AcceptsPointerInput Then Continue For
                ' The hit test can call into content that closes overlays, so the key is checked
                ' against the live dictionary before it is used.
                If Not _passiveOverlays.ContainsKey(key) Then Continue For
                If PassiveHitTest(layer, pt) Then
                    newKey = key
                    newLayer = layer
                    Exit For
                End If
            Next

            ' When the target changes, the old layer gets MouseLeave. For example, moving from A
            ' to B sends MouseLeave to A, then MouseMove to B, while moving from A to empty space
            ' only sends MouseLeave to A and leaves the hot key as Nothing. No enter notification
            ' exists, so the new layer's first MouseMove stands in for one.
            If Not String.Equals(_hotPassiveKey, newKey, StringComparison.Ordinal) Then
                If Not String.IsNullOrEmpty(_hotPassiveKey) Then
                    Dim oldLayer As OverlayLayer = Nothing
                    If _passiveOverlays.TryGetValue(_hotPassiveKey, oldLayer) AndAlso oldLayer IsNot Nothing AndAlso oldLayer.Content IsNot Nothing Then
                        Try
                            oldLayer.Content.MouseLeave()
                        Catch ex As Exception
                        End Try
                    End If
                End If
                _hotPassiveKey = newKey
            End If

            ' The key is checked again because the old layer's MouseLeave may have closed the new
            ' one. A repaint is requested only when a layer actually received the move.
            If newLayer IsNot Nothing AndAlso
               Not String.IsNullOrEmpty(newKey) AndAlso
               _passiveOverlays.ContainsKey(newKey) Then
                Try
                    newLayer.Content.MouseMove(pt)
                Catch ex As Exception
                End Try
                Invalidate()
            End If

            ' Moves are never reported as consumed, so the caller always goes on with its own move
            ' handling.
            Return False
        Finally
            ExitDispatch()
        End Try
    End Function

    Public Function RoutePassivePointerDown(pt As SKPoint, button As MouseButtons) As Boolean Implements OverlayService.RoutePassivePointerDown
        If _disposed Then Return False
        If _host.HasInteractiveOverlay Then Return False
        If _passiveOverlays.Count = 0 Then Return False

        EnterDispatch()
        Try
            ' Only the topmost hit layer gets the press. If it does not consume it, the method
            ' returns False without trying the layers beneath.
            For Each entry In GetPassiveEntrySnapshotTopFirst()
                If entry Is Nothing Then Continue For
                Dim key = entry.Key
                Dim layer = entry.Layer
                If layer Is Nothing OrElse layer.Content Is Nothing Then Continue For
                If Not layer.Policy.AcceptsPointerInput Then Continue For
                If Not _passiveOverlays.ContainsKey(key) Then Continue For
                If PassiveHitTest(layer, pt) Then
                    Dim consumed = False
                    Try
                        ' A throwing MouseDown counts as not consumed, so it neither captures nor
                        ' blocks the caller.
                        consumed = layer.Content.MouseDown(pt, button)
                    Catch ex As Exception
                        consumed = False
                    End Try
                    If consumed Then
                        ' Capture is recorded only if the layer is still registered after its
                        ' MouseDown, which may have closed it.
                        If _passiveOverlays.ContainsKey(key) Then _capturedPassiveKey = key
                        Invalidate()
                        Return True
                    End If
                    Return False
                End If
            Next

            Return False
        Finally
            ExitDispatch()
        End Try
    End Function

    Public Sub RoutePassivePointerUp(pt As SKPoint, button As MouseButtons) Implements OverlayService.RoutePassivePointerUp
        If _disposed Then Return
        If _host.HasInteractiveOverlay Then Return
        ' Without a capture there is nothing to release, so an up event with no consumed passive
        ' press is ignored.
        If String.IsNullOrEmpty(_capturedPassiveKey) Then Return

        EnterDispatch()
        Try
            Dim layer As OverlayLayer = Nothing
            ' The release goes to the captured layer whatever the pointer position is, as long as
            ' that layer still exists and accepts pointer input.
            If _passiveOverlays.TryGetValue(_capturedPassiveKey, layer) AndAlso layer IsNot Nothing AndAlso layer.Content IsNot Nothing AndAlso layer.Policy.AcceptsPointerInput Then
                Try
                    layer.Content.MouseUp(pt, button)
                Catch ex As Exception
                End Try
            End If
        Finally
            ' Capture is cleared in Finally, so a missing layer or a throwing MouseUp still ends
            ' the press.
            _capturedPassiveKey = Nothing
            ExitDispatch()
        End Try
        Invalidate()
    End Sub

    '============================================================
    '  Render
    '============================================================

    Public Sub Render(canvas As SKCanvas, dpi As Single) Implements OverlayService.Render
        If _disposed OrElse canvas Is Nothing Then Return

        ' DPI is passed through PixelSnap.SafeDpi and stored on the host, so passive overlays,
        ' adorners and the host all draw at the same value.
        _host.Dpi = PixelSnap.SafeDpi(dpi)

        ' While the render depth is raised, open calls made from content Render methods are
        ' rejected. Passive overlays are painted first and the host last, so interactive content
        ' ends up on top.
        EnterRender()
        Try
            RenderPassiveOverlays(canvas, _host.Dpi)
            RenderAdorners(canvas, _host.Dpi)
            _host.Render(canvas)
        Finally
            ExitRender()
        End Try
    End Sub

    Private Sub RenderPassiveOverlays(canvas As SKCanvas, dpi As Single)
        If _passiveOverlays.Count = 0 Then Return

        ' Bottom-first order makes later-shown overlays paint over earlier ones. An exception from
        ' one content is swallowed so the rest still draw.
        For Each layer In GetPassiveSnapshotBottomFirst()
            If layer Is Nothing OrElse layer.Content Is Nothing Then Continue For
            Try
                layer.Content.Render(canvas, layer.Bounds, dpi)
            Catch ex As Exception
            End Try
        Next
    End Sub

    Private Sub RenderAdorners(canvas As SKCanvas, dpi As Single)
        If _adorners.Count = 0 Then Return

        ' Adorners are painted above every passive overlay, in the order they were shown.
        For Each layer In GetAdornerSnapshotBottomFirst()
            If layer Is Nothing OrElse layer.Content Is Nothing Then Continue For
            Try
                layer.Content.Render(canvas, layer.Bounds, dpi)
            Catch ex As Exception
            End Try
        Next
    End Sub

    '============================================================
    '  Input routing
    '============================================================

    Public Sub MouseMove(ptPx As SKPoint) Implements OverlayService.MouseMove
        If _disposed Then Return
        ' Only the host sees this move. Passive layers receive moves through
        ' RoutePassivePointerMove.
        _host.MouseMove(ptPx)
    End Sub

    Public Function MouseDown(ptPx As SKPoint, button As MouseButtons) As Boolean Implements OverlayService.MouseDown
        If _disposed Then Return False
        ' If the host does not consume the press but an interactive overlay is open, a blocking
        ' overlay still reports it as consumed so the click does not reach the control beneath.
        If _host.MouseDown(ptPx, button) Then Return True

        If _host.HasInteractiveOverlay Then
            Return _host.HasBlockingOverlay
        End If

        Return False
    End Function

    Public Sub MouseUp(ptPx As SKPoint, button As MouseButtons) Implements OverlayService.MouseUp
        If _disposed Then Return
        _host.MouseUp(ptPx, button)
    End Sub

    Public Sub MouseWheel(delta As Integer) Implements OverlayService.MouseWheel
        If _disposed Then Return
        _host.MouseWheel(delta)
    End Sub

    Public Sub MouseLeave() Implements OverlayService.MouseLeave
        If _disposed Then Return
        ' The host is notified first, then the hot passive layer. Both keys are cleared, so a
        ' pending passive capture is dropped without a MouseUp.
        _host.MouseLeave()
        If Not String.IsNullOrEmpty(_hotPassiveKey) Then
            Dim layer As OverlayLayer = Nothing
            If _passiveOverlays.TryGetValue(_hotPassiveKey, layer) AndAlso layer IsNot Nothing AndAlso layer.Content IsNot Nothing Then
                Try
                    layer.Content.MouseLeave()
                Catch ex As Exception
                End Try
            End If
        End If
        _hotPassiveKey = Nothing
        _capturedPassiveKey = Nothing
        Invalidate()
    End Sub

    Public Function PointerDownOutside(ptPx As SKPoint, button As MouseButtons) As Boolean Implements OverlayService.PointerDownOutside
        If _disposed Then Return False
        ' Pointer-down-outside, key and text input have no passive or adorner path, so the result
        ' comes only from the host.
        Return _host.PointerDownOutside(ptPx, button)
    End Function

    Public Function KeyDown(keyCode As Keys) As Boolean Implements OverlayService.KeyDown
        If _disposed Then Return False
        Return _host.KeyDown(keyCode)
    End Function

    Public Function KeyUp(keyCode As Keys) As Boolean Implements OverlayService.KeyUp
        If _disposed Then Return False
        Return _host.KeyUp(keyCode)
    End Function

    Public Function TextInput(text As String) As Boolean Implements OverlayService.TextInput
        If _disposed Then Return False
        Return _host.TextInput(text)
    End Function

    Public Sub HostLostFocus() Implements OverlayService.HostLostFocus
        If _disposed Then Return
        ' Does the same passive cleanup as MouseLeave, but here the host is notified after the
        ' passive layers rather than before.
        If Not String.IsNullOrEmpty(_hotPassiveKey) Then
            Dim layer As OverlayLayer = Nothing
            If _passiveOverlays.TryGetValue(_hotPassiveKey, layer) AndAlso layer IsNot Nothing AndAlso layer.Content IsNot Nothing Then
                Try
                    layer.Content.MouseLeave()
                Catch ex As Exception
                End Try
            End If
        End If
        _hotPassiveKey = Nothing
        _capturedPassiveKey = Nothing
        _host.HostLostFocus()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Every change made through this manager ends here. Once disposed, no repaint reaches the
    ''' host.
    ''' </summary>
    Public Sub Invalidate() Implements OverlayService.Invalidate
        If _disposed Then Return
        _host.Invalidate()
    End Sub

    '============================================================
    '  Snapshots
    '============================================================

    Private Sub AssertContentNotMounted(content As OverlayContent, callerName As String)
        ' Searches the host, then passive overlays, then adorners by reference identity, so the
        ' same object cannot sit in two layers while distinct but equal objects can. The
        ' constitution receives the combined result and decides whether to fail.
        If content Is Nothing Then Throw New ArgumentNullException(NameOf(content))

        Dim mounted As Boolean = _host.ContainsContent(content)

        If Not mounted Then
            For Each entry In GetPassiveEntrySnapshotBottomFirst()
                If entry IsNot Nothing AndAlso entry.Layer IsNot Nothing AndAlso ReferenceEquals(entry.Layer.Content, content) Then
                    mounted = True
                    Exit For
                End If
            Next
        End If

        If Not mounted Then
            For Each entry In GetAdornerEntrySnapshotBottomFirst()
                If entry IsNot Nothing AndAlso entry.Layer IsNot Nothing AndAlso ReferenceEquals(entry.Layer.Content, content) Then
                    mounted = True
                    Exit For
                End If
            Next
        End If

        OverlaySystemConstitution.AssertContentNotMounted(mounted, callerName)
    End Sub

    ''' <summary>
    ''' Every snapshot is a new list, so callers can keep iterating while content callbacks change
    ''' the dictionaries. Keys in an order list that have no dictionary entry are skipped.
    ''' </summary>
    Private Function GetPassiveEntrySnapshotTopFirst() As List(Of OverlayStackEntry)
        Dim list As New List(Of OverlayStackEntry)()
        ' Top-first order walks backwards because the most recently shown key is at the end.
        For i As Integer = _passiveOrder.Count - 1 To 0 Step -1
            Dim key = _passiveOrder(i)
            Dim layer As OverlayLayer = Nothing
            If _passiveOverlays.TryGetValue(key, layer) AndAlso layer IsNot Nothing Then
                list.Add(New OverlayStackEntry(key, layer))
            End If
        Next
        Return list
    End Function

    Private Function GetPassiveEntrySnapshotBottomFirst() As List(Of OverlayStackEntry)
        Dim list As New List(Of OverlayStackEntry)()
        For Each key In _passiveOrder
            Dim layer As OverlayLayer = Nothing
            If _passiveOverlays.TryGetValue(key, layer) AndAlso layer IsNot Nothing Then
                list.Add(New OverlayStackEntry(key, layer))
            End If
        Next
        Return list
    End Function

    ''' <summary>
    ''' Used only by the mounted check, which does not depend on order.
    ''' </summary>
    Private Function GetAdornerEntrySnapshotBottomFirst() As List(Of OverlayStackEntry)
        Dim list As New List(Of OverlayStackEntry)()
        For Each key In _adornerOrder
            Dim layer As OverlayLayer = Nothing
            If _adorners.TryGetValue(key, layer) AndAlso layer IsNot Nothing Then
                list.Add(New OverlayStackEntry(key, layer))
            End If
        Next
        Return list
    End Function

    ''' <summary>
    ''' Layer-only snapshots serve loops that never need the key again after calling into content.
    ''' </summary>
    Private Function GetPassiveSnapshotTopFirst() As List(Of OverlayLayer)
        Dim list As New List(Of OverlayLayer)()
        For i As Integer = _passiveOrder.Count - 1 To 0 Step -1
            Dim key = _passiveOrder(i)
            Dim layer As OverlayLayer = Nothing
            If _passiveOverlays.TryGetValue(key, layer) AndAlso layer IsNot Nothing Then list.Add(layer)
        Next
        Return list
    End Function

    Private Function GetPassiveSnapshotBottomFirst() As List(Of OverlayLayer)
        Dim list As New List(Of OverlayLayer)()
        For Each key In _passiveOrder
            Dim layer As OverlayLayer = Nothing
            If _passiveOverlays.TryGetValue(key, layer) AndAlso layer IsNot Nothing Then list.Add(layer)
        Next
        Return list
    End Function

    ''' <summary>
    ''' Used when closing all adorners, so the topmost adorner is closed first.
    ''' </summary>
    Private Function GetAdornerSnapshotTopFirst() As List(Of OverlayLayer)
        Dim list As New List(Of OverlayLayer)()
        For i As Integer = _adornerOrder.Count - 1 To 0 Step -1
            Dim key = _adornerOrder(i)
            Dim layer As OverlayLayer = Nothing
            If _adorners.TryGetValue(key, layer) AndAlso layer IsNot Nothing Then list.Add(layer)
        Next
        Return list
    End Function

    Private Function GetAdornerSnapshotBottomFirst() As List(Of OverlayLayer)
        Dim list As New List(Of OverlayLayer)()
        For Each key In _adornerOrder
            Dim layer As OverlayLayer = Nothing
            If _adorners.TryGetValue(key, layer) AndAlso layer IsNot Nothing Then list.Add(layer)
        Next
        Return list
    End Function

    ''' <summary>
    ''' The checks run from cheapest to most specific. Kind, pointer acceptance and the bounds
    ''' rectangle must all pass first. If precise hit testing is required but the content does not
    ''' implement IOverlayPointerHitTest, the layer is never hit even when the point is inside its
    ''' bounds. A throwing HitTest also counts as a miss.
    ''' </summary>
    Private Shared Function PassiveHitTest(layer As OverlayLayer, ptPx As SKPoint) As Boolean
        If layer Is Nothing OrElse layer.Content Is Nothing Then Return False
        If layer.Policy.Kind <> OverlayKind.Passive Then Return False
        If Not layer.Policy.AcceptsPointerInput Then Return False
        If Not layer.Bounds.Contains(ptPx.X, ptPx.Y) Then Return False

        If Not layer.Policy.RequiresPreciseHitTest Then Return True

        Dim hitTest = TryCast(layer.Content, IOverlayPointerHitTest)
        If hitTest Is Nothing Then Return False

        Try
            Return hitTest.HitTest(ptPx)
        Catch ex As Exception
            Return False
        End Try
    End Function

    '============================================================
    '  Disposal
    '============================================================

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Adorners, passive overlays and the host are torn down in that order, each in its own Try
        ' so one failure does not skip the rest. _disposed is set last because the Invalidate
        ' calls made while closing check it. After that, repeated calls return at once.
        If _disposed Then Return

        Try : CloseAllAdornersCore() : Catch ex As Exception : End Try
        Try : CloseAllPassiveOverlaysCore() : Catch ex As Exception : End Try
        Try : _host.Dispose() : Catch ex As Exception : End Try

        _hotPassiveKey = Nothing
        _capturedPassiveKey = Nothing
        _disposed = True
    End Sub
End Class
End Namespace
