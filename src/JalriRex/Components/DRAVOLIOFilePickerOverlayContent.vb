' Hosts a file picker control inside a blocking overlay by adding it to a
' BlockingControlsOverlayContent that shares this class's ThemeHost and repaints through
' InvalidateOwnerOverlay. Pointer, wheel, keyboard and text input go to that inner content, except
' that a press inside the picker rectangle may start a panel drag, which then takes over moves and
' the release until it ends. The picker rectangle is kept in pixels and converted to logical units
' on each Render, so a drag shows only once the owner repaints. When the picker accepts or
' cancels, the matching event is raised first and the owner is then asked to close the overlay.
' Until SetOverlayOwner supplies an owner, those close and repaint requests do nothing.
Imports JalriRex.Architecture
Imports JalriRex.FileSystem
Imports JalriRex.General
Imports JalriRex.Overlay
Imports JalriRex.Rendering
Imports JalriRex.Theming

Imports SkiaSharp

Namespace JalriRex.Components

    ''' <summary>
    ''' Overlay content rohost pro DRAVOLIOFilePickerControl.
    ''' Pouziva BlockingControlsOverlayContent.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFilePickerOverlayContent
        Implements OverlayContent,
                   IOverlayInputPolicy,
                   IOverlayKeyboardHandler,
                   IOverlayTextInputHandler,
                   IOverlayOutsidePointerHandler,
                   IOverlayOwnerAware,
                   IDisposable

        ''' <summary>
        ''' Shared by all instances and resolved once, when the type is first initialized.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOFilePickerOverlayContent))

        ''' <summary>
        ''' Owned by this instance: passed to the inner content, brought up to the current DPI on
        ''' every Render and disposed in Dispose.
        ''' </summary>
        Private ReadOnly _themeHost As New ThemeHost

        Private ReadOnly _controlsContent As BlockingControlsOverlayContent
        Private ReadOnly _picker As DRAVOLIOFilePickerControl

        ''' <summary>
        ''' Set by SetOverlayOwner and cleared by Dispose; every use goes through ?. so a missing
        ''' owner is skipped.
        ''' </summary>
        Private _owner As OverlayService
        Private _disposed As Boolean
        ''' <summary>
        ''' Cached by Render because MouseMove gets no overlay bounds, yet the drag needs them as
        ''' its limits.
        ''' </summary>
        Private _lastOverlayBoundsPx As SKRect = SKRect.Empty
        Private _lastDpi As Single = 1.0F

        Public Event Accepted As EventHandler(Of FilePickerResultEventArgs)
        Public Event Cancelled As EventHandler
        Public Event Closed As EventHandler

        ''' <summary>
        ''' Throws ArgumentNullException for missing options; the two handlers attached here are
        ''' detached again in Dispose.
        ''' </summary>
        Public Sub New(options As FilePickerOptions)
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))

            ' The callback routes the inner content's repaint requests to the owner, so they take
            ' effect only after SetOverlayOwner.
            _controlsContent = New BlockingControlsOverlayContent(_themeHost, AddressOf InvalidateOwnerOverlay)

            _picker = New DRAVOLIOFilePickerControl(options) With {
                .Name = "DRAVOLIOFilePickerOverlay"
            }

            _controlsContent.Add(_picker)

            AddHandler _picker.Accepted, AddressOf OnPickerAccepted
            AddHandler _picker.Cancelled, AddressOf OnPickerCancelled
        End Sub

        Public ReadOnly Property Picker As DRAVOLIOFilePickerControl
            Get
                Return _picker
            End Get
        End Property

        ''' <summary>
        ''' The inner content gets the same owner so both request repaints and closing from one
        ''' place; ignored after Dispose.
        ''' </summary>
        Public Sub SetOverlayOwner(owner As OverlayService) Implements IOverlayOwnerAware.SetOverlayOwner
            If _disposed Then Return
            _owner = owner
            _controlsContent.SetOverlayOwner(owner)
        End Sub

        Public Sub OnOpen() Implements OverlayContent.OnOpen
            If _disposed Then Return
            _controlsContent.OnOpen()

            ' A failure to focus the default input is swallowed so opening still completes.
            Try
                _picker.FocusDefaultInput()
            Catch ex As Exception
            End Try
        End Sub

        Public Sub OnClose() Implements OverlayContent.OnClose
            If _disposed Then Return

            Try
                ' Closed is raised even when the inner content fails to close, but never after
                ' Dispose.
                _controlsContent.OnClose()
            Catch ex As Exception
            End Try

            RaiseEvent Closed(Me, EventArgs.Empty)
        End Sub

        ' -----------------------------------------------------------------------
        ' DRAG STAV
        ' -----------------------------------------------------------------------

        Private _pickerBoundsPx As SKRect = SKRect.Empty
        Private ReadOnly _drag As New DRAVOLIOPanelShellDragController()

        ' -----------------------------------------------------------------------
        ' RENDER
        ' -----------------------------------------------------------------------

        Public Sub SetPickerBoundsPx(boundsPx As SKRect)
            ' The stored bounds take effect on the next Render; an empty rect makes Render fall
            ' back to the whole overlay.
            If _disposed Then Return
            _pickerBoundsPx = boundsPx
        End Sub

        Public Sub Render(canvas As SKCanvas, overlayBoundsPx As SKRect, dpi As Single) Implements OverlayContent.Render
            If _disposed OrElse canvas Is Nothing Then Return
            ' Overlays of one pixel or less in either direction are skipped without updating the
            ' cached bounds or DPI.
            If overlayBoundsPx.Width <= 1.0F OrElse overlayBoundsPx.Height <= 1.0F Then Return

            _lastDpi = PixelSnap.SafeDpi(dpi)
            _lastOverlayBoundsPx = overlayBoundsPx

            _themeHost.Ensure(_lastDpi)

            ' On the first render with no bounds set, the picker fills the pixel-snapped overlay
            ' area.
            If _pickerBoundsPx.IsEmpty Then
                _pickerBoundsPx = PixelSnap.SnapRectHalf(overlayBoundsPx)
            End If

            ' Applied on every render so that positions changed by dragging or SetPickerBoundsPx
            ' reach the picker.
            ApplyPickerBounds(_pickerBoundsPx, _lastDpi)

            _controlsContent.Render(canvas, overlayBoundsPx, _lastDpi)
        End Sub

        Public Sub MouseMove(pointPx As SKPoint) Implements OverlayContent.MouseMove
            If _disposed Then Return

            ' While dragging, a move only repositions the picker inside the last overlay bounds;
            ' the inner content sees no move.
            If _drag.IsDragging Then
                _pickerBoundsPx = _drag.DragTo(pointPx, _lastOverlayBoundsPx)
                InvalidateOwnerOverlay()
                Return
            End If

            _controlsContent.MouseMove(pointPx)
        End Sub

        Public Function MouseDown(pointPx As SKPoint, button As MouseButtons) As Boolean Implements OverlayContent.MouseDown
            If _disposed Then Return False

            ' Hit test na oblast pickeru - ne na pozadi
            If Not _pickerBoundsPx.IsEmpty AndAlso _pickerBoundsPx.Contains(pointPx.X, pointPx.Y) Then
                ' The drag controller decides from the picker's last shell result whether this
                ' press starts a drag; if it declines, the press goes to the inner content as
                ' usual.
                If _drag.BeginDrag(pointPx, _picker.LastShellResult, _pickerBoundsPx, button) Then
                    Return True
                End If
            End If

            Return _controlsContent.MouseDown(pointPx, button)
        End Function

        Public Sub MouseUp(pointPx As SKPoint, button As MouseButtons) Implements OverlayContent.MouseUp
            If _disposed Then Return

            ' The release that ends a drag is consumed and not passed on.
            If _drag.IsDragging Then
                _drag.EndDrag()
                InvalidateOwnerOverlay()
                Return
            End If

            _controlsContent.MouseUp(pointPx, button)
        End Sub

        Public Sub MouseWheel(delta As Integer) Implements OverlayContent.MouseWheel
            If _disposed Then Return
            _controlsContent.MouseWheel(delta)
        End Sub

        Public Sub MouseLeave() Implements OverlayContent.MouseLeave
            ' Ignored while dragging so the pointer leaving the overlay does not disturb an active
            ' drag.
            If _disposed OrElse _drag.IsDragging Then Return
            _controlsContent.MouseLeave()
        End Sub

        Public Sub CancelInteraction() Implements OverlayContent.CancelInteraction
            If _disposed Then Return
            ' Any drag is dropped first, leaving the picker at its last dragged position.
            _drag.Cancel()
            _controlsContent.CancelInteraction()
        End Sub

        Public ReadOnly Property Kind As OverlayKind Implements IOverlayInputPolicy.Kind
            Get
                Return OverlayKind.Blocking
            End Get
        End Property

        Public ReadOnly Property BlocksInputBehind As Boolean Implements IOverlayInputPolicy.BlocksInputBehind
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property AcceptsPointerInput As Boolean Implements IOverlayInputPolicy.AcceptsPointerInput
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property AcceptsKeyboardInput As Boolean Implements IOverlayInputPolicy.AcceptsKeyboardInput
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Presses outside do not close the picker; SwallowOutsidePointer keeps them from the
        ''' content behind.
        ''' </summary>
        Public ReadOnly Property CloseOnOutsidePointer As Boolean Implements IOverlayInputPolicy.CloseOnOutsidePointer
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property SwallowOutsidePointer As Boolean Implements IOverlayInputPolicy.SwallowOutsidePointer
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property WantsPointerCaptureOutside As Boolean Implements IOverlayInputPolicy.WantsPointerCaptureOutside
            Get
                If _disposed Then Return False
                ' Capture is requested during a drag; otherwise the picker's browser decides.
                If _drag IsNot Nothing AndAlso _drag.IsDragging Then Return True
                If _picker Is Nothing OrElse _picker.Browser Is Nothing Then Return False
                Return _picker.Browser.WantsMouseCaptureOutside
            End Get
        End Property

        Public ReadOnly Property RequiresPreciseHitTest As Boolean Implements IOverlayInputPolicy.RequiresPreciseHitTest
            Get
                Return False
            End Get
        End Property

        Public Function KeyDown(keyCode As Keys) As Boolean Implements IOverlayKeyboardHandler.KeyDown
            If _disposed Then Return False

            ' The inner content gets each key first; Enter and Escape act here only when it did
            ' not consume them.
            If _controlsContent.KeyDown(keyCode) Then Return True

            Select Case keyCode
                Case Keys.Enter
                    If _picker.CanAccept Then
                        _picker.AcceptSelection()
                    End If
                    ' Enter is consumed even when nothing can be accepted.
                    Return True

                Case Keys.Escape
                    _picker.CancelSelection()
                    Return True
            End Select

            Return False
        End Function

        Public Function KeyUp(keyCode As Keys) As Boolean Implements IOverlayKeyboardHandler.KeyUp
            If _disposed Then Return False
            Return _controlsContent.KeyUp(keyCode)
        End Function

        Public Function TextInput(text As String) As Boolean Implements IOverlayTextInputHandler.TextInput
            If _disposed Then Return False
            Return _controlsContent.TextInput(text)
        End Function

        ''' <summary>
        ''' Outside presses take no action here.
        ''' </summary>
        Public Sub PointerDownOutside(
    pointPx As SKPoint,
    button As MouseButtons) Implements IOverlayOutsidePointerHandler.PointerDownOutside
        End Sub

        ''' <summary>
        ''' Accepted is raised before closing, so handlers run while the overlay is still open; a
        ''' failure to close is swallowed.
        ''' </summary>
        Private Sub OnPickerAccepted(sender As Object, e As FilePickerResultEventArgs)
            If _disposed Then Return

            RaiseEvent Accepted(Me, e)

            Try
                _owner?.CloseInteractiveOverlay()
            Catch ex As Exception
            End Try
        End Sub

        Private Sub OnPickerCancelled(sender As Object, e As EventArgs)
            If _disposed Then Return
            RaiseEvent Cancelled(Me, EventArgs.Empty)

            Try
                _owner?.CloseInteractiveOverlay()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Receives the picker rectangle in pixels and divides each edge by the DPI; when SafeDpi
        ''' yields 1.5, pixels (150, 75, 1050, 975) become logical (100, 50, 700, 650).
        ''' </summary>
        Private Sub ApplyPickerBounds(overlayBoundsPx As SKRect, dpi As Single)
            Dim safe As Single = PixelSnap.SafeDpi(dpi)

            _picker.BoundsLogical = New SKRect(
            overlayBoundsPx.Left / safe,
            overlayBoundsPx.Top / safe,
            overlayBoundsPx.Right / safe,
            overlayBoundsPx.Bottom / safe
        )
        End Sub

        ''' <summary>
        ''' Repaint failures are swallowed so input handling and drag updates continue.
        ''' </summary>
        Private Sub InvalidateOwnerOverlay()
            Try
                _owner?.Invalidate()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' _disposed is set first so every other member returns early from here on; handlers are
        ''' removed before the picker is disposed, and each step's failure is swallowed so the rest
        ''' still run.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                RemoveHandler _picker.Accepted, AddressOf OnPickerAccepted
            Catch ex As Exception
            End Try

            Try
                RemoveHandler _picker.Cancelled, AddressOf OnPickerCancelled
            Catch ex As Exception
            End Try

            _drag.Cancel()

            Try
                _controlsContent.Dispose()
            Catch ex As Exception
            End Try

            Try
                _picker.Dispose()
            Catch ex As Exception
            End Try

            Try
                _themeHost.Dispose()
            Catch ex As Exception
            End Try

            _owner = Nothing
        End Sub

    End Class

End Namespace
