' Hosts an ordinary controls layer inside a blocking overlay, for modal content built from regular
' controls. The overlay service opens, renders, closes and disposes it, and routes pointer,
' keyboard and text input to it; each call gets the current theme context from the host and
' forwards it to the layer. Every entry point is guarded: a disposed instance or a missing context
' turns the call into a no-op or a False result, and exceptions from the layer are swallowed. The
' last rendered bounds are kept because wheel events carry no position.
Imports SkiaSharp
Imports System.Windows.Forms
Imports JalriRex.Architecture
Imports JalriRex.Controls
Imports JalriRex.Theming

Namespace JalriRex.Overlay
    Public NotInheritable Class BlockingControlsOverlayContent
        Implements OverlayContent
        Implements IOverlayInputPolicy
        Implements IOverlayKeyboardHandler
        Implements IOverlayTextInputHandler
        Implements IOverlayOwnerAware
        Implements IDisposable

        ''' <summary>
        ''' Resolved once, when the type is first used; if the resolver throws, the exception
        ''' surfaces as a type-initialization failure rather than at a later call.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(BlockingControlsOverlayContent))

        Private ReadOnly _host As ThemeHost
        Private ReadOnly _layer As ControlsLayer
        Private ReadOnly _invalidate As Action

        Private _ownerOverlay As OverlayService
        Private _boundsPx As SKRect
        Private _disposed As Boolean

        Public Sub New(host As ThemeHost, invalidate As Action)
            If host Is Nothing Then
                Throw New ArgumentNullException(NameOf(host))
            End If

            _host = host
            ' A null callback becomes an empty lambda, so RequestInvalidate can always call
            ' _invalidate without checking for null.
            _invalidate = If(invalidate, Sub()
                                         End Sub)
            ' The layer's repaints go through this class's RequestInvalidate, so they stop after
            ' disposal and any exception from the callback is swallowed.
            _layer = New ControlsLayer(AddressOf RequestInvalidate)
            _layer.SetHost(_host)
        End Sub

        Public ReadOnly Property Layer As ControlsLayer
            Get
                Return _layer
            End Get
        End Property

        ''' <summary>
        ''' Keeps the owner so that OnOpen can apply it again, and also sets it on the layer at
        ''' once.
        ''' </summary>
        Public Sub SetOverlayOwner(owner As OverlayService) Implements IOverlayOwnerAware.SetOverlayOwner
            If _disposed Then
                Return
            End If

            _ownerOverlay = owner
            _layer.Overlay = owner
        End Sub

        ''' <summary>
        ''' Null is rejected only while the instance is live; after disposal the call returns before
        ''' that check.
        ''' </summary>
        Public Sub Add(control As ControlsBase)
            If _disposed Then
                Return
            End If

            If control Is Nothing Then
                Throw New ArgumentNullException(NameOf(control))
            End If

            _layer.Add(control)
        End Sub

        Public Sub Remove(control As ControlsBase)
            If _disposed OrElse control Is Nothing Then
                Return
            End If

            _layer.Remove(control)
        End Sub

        Public Sub Clear()
            If _disposed Then
                Return
            End If

            _layer.Clear()
        End Sub

        Public Sub OnOpen() Implements OverlayContent.OnOpen
            If _disposed Then
                Return
            End If

            ' Applying the host and owner again at each open makes the layer current, even if
            ' SetOverlayOwner ran after construction or the content is reopened.
            _layer.SetHost(_host)
            _layer.Overlay = _ownerOverlay
            RequestInvalidate()
        End Sub

        Public Sub OnClose() Implements OverlayContent.OnClose
            If _disposed Then
                Return
            End If

            ' Telling the layer that the host lost focus on close lets the controls drop any focus
            ' or pressed state they held while the overlay was open.
            Dim ctx As ThemeContext = TryGetContext()
            If ctx IsNot Nothing Then
                Try
                    _layer.HostLostFocus(ctx)
                Catch
                End Try
            End If

            RequestInvalidate()
        End Sub

        Public Sub Render(canvas As SKCanvas, bounds As SKRect, dpi As Single) Implements OverlayContent.Render
            If _disposed OrElse canvas Is Nothing Then
                Return
            End If

            ' The bounds are stored before the context check, so a later wheel event uses them
            ' even when the render itself is skipped.
            _boundsPx = bounds

            Dim ctx As ThemeContext = TryGetContext()
            If ctx Is Nothing Then
                Return
            End If

            ' RestoreToCount in Finally undoes the clip even if the layer throws, so later
            ' overlays are not drawn clipped to these bounds.
            Dim save As Integer = canvas.Save()
            Try
                canvas.ClipRect(bounds, SKClipOperation.Intersect, True)
                _layer.Render(canvas, ctx)
            Finally
                canvas.RestoreToCount(save)
            End Try
        End Sub

        Public Sub MouseMove(pt As SKPoint) Implements OverlayContent.MouseMove
            If _disposed Then
                Return
            End If

            Dim ctx As ThemeContext = TryGetContext()
            If ctx Is Nothing Then
                Return
            End If

            Try
                _layer.MouseMoveSurface(ctx, pt)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Reports False to the caller in every case, even after the layer has handled the press.
        ''' </summary>
        Public Function MouseDown(pt As SKPoint, button As Windows.Forms.MouseButtons) As Boolean Implements OverlayContent.MouseDown
            If _disposed Then
                Return False
            End If

            Dim ctx As ThemeContext = TryGetContext()
            If ctx Is Nothing Then
                Return False
            End If

            Try
                _layer.MouseDownSurface(ctx, pt, CInt(button))
            Catch
            End Try

            RequestInvalidate()
            Return False
        End Function

        Public Sub MouseUp(pt As SKPoint, button As Windows.Forms.MouseButtons) Implements OverlayContent.MouseUp
            If _disposed Then
                Return
            End If

            Dim ctx As ThemeContext = TryGetContext()
            If ctx Is Nothing Then
                Return
            End If

            Try
                _layer.MouseUpSurface(ctx, pt, CInt(button))
            Catch
            End Try

            RequestInvalidate()
        End Sub

        Public Sub MouseWheel(delta As Integer) Implements OverlayContent.MouseWheel
            If _disposed Then
                Return
            End If

            Dim ctx As ThemeContext = TryGetContext()
            If ctx Is Nothing Then
                Return
            End If

            ' The wheel event has no position, so it is aimed at the centre of the last rendered
            ' bounds; for bounds 100,50 to 300,250 that is 200,150. Before the first render the
            ' bounds are an empty default rect, so the point is 0,0.
            Dim pt As New SKPoint(_boundsPx.MidX, _boundsPx.MidY)

            Try
                _layer.MouseWheelSurface(ctx, pt, delta)
            Catch
            End Try

            RequestInvalidate()
        End Sub

        Public Sub MouseLeave() Implements OverlayContent.MouseLeave
            If _disposed Then
                Return
            End If

            Dim ctx As ThemeContext = TryGetContext()
            If ctx Is Nothing Then
                Return
            End If

            Try
                _layer.MouseLeave(ctx)
            Catch
            End Try

            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Cancelling uses the same focus-loss path as OnClose, so any interaction in progress is
        ''' ended in the same way.
        ''' </summary>
        Public Sub CancelInteraction() Implements OverlayContent.CancelInteraction
            If _disposed Then
                Return
            End If

            Dim ctx As ThemeContext = TryGetContext()
            If ctx Is Nothing Then
                Return
            End If

            Try
                _layer.HostLostFocus(ctx)
            Catch
            End Try

            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Together these flags make the overlay modal: it blocks and swallows pointer input
        ''' outside its bounds, takes pointer and keyboard input itself, and does not close when the
        ''' user clicks outside it.
        ''' </summary>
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
                Return False
            End Get
        End Property

        Public ReadOnly Property RequiresPreciseHitTest As Boolean Implements IOverlayInputPolicy.RequiresPreciseHitTest
            Get
                Return False
            End Get
        End Property

        Public Function KeyDown(keyCode As Windows.Forms.Keys) As Boolean Implements IOverlayKeyboardHandler.KeyDown
            If _disposed Then
                Return False
            End If

            Dim ctx As ThemeContext = TryGetContext()
            If ctx Is Nothing Then
                Return False
            End If

            ' An exception from the layer counts as not handled, so the key can still reach other
            ' handlers and no repaint is requested.
            Dim handled As Boolean = False
            Try
                handled = _layer.KeyDown(ctx, keyCode)
            Catch
                handled = False
            End Try

            If handled Then
                RequestInvalidate()
            End If

            Return handled
        End Function

        Public Function KeyUp(keyCode As Windows.Forms.Keys) As Boolean Implements IOverlayKeyboardHandler.KeyUp
            If _disposed Then
                Return False
            End If

            Dim ctx As ThemeContext = TryGetContext()
            If ctx Is Nothing Then
                Return False
            End If

            Dim handled As Boolean = False
            Try
                handled = _layer.KeyUp(ctx, keyCode)
            Catch
                handled = False
            End Try

            If handled Then
                RequestInvalidate()
            End If

            Return handled
        End Function

        Public Function TextInput(text As String) As Boolean Implements IOverlayTextInputHandler.TextInput
            ' Null or empty text returns False before the layer or the theme context is touched.
            If _disposed OrElse String.IsNullOrEmpty(text) Then
                Return False
            End If

            Dim ctx As ThemeContext = TryGetContext()
            If ctx Is Nothing Then
                Return False
            End If

            Dim handled As Boolean = False
            Try
                handled = _layer.TextInput(ctx, text)
            Catch
                handled = False
            End Try

            If handled Then
                RequestInvalidate()
            End If

            Return handled
        End Function

        ''' <summary>
        ''' Returns Nothing when the instance is disposed or the host throws; each caller then does
        ''' nothing, so input that arrives before a theme context exists is ignored.
        ''' </summary>
        Private Function TryGetContext() As ThemeContext
            If _disposed Then
                Return Nothing
            End If

            Try
                Return _host.TryGetContext()
            Catch
                Return Nothing
            End Try
        End Function

        Private Sub RequestInvalidate()
            If _disposed Then
                Return
            End If

            Try
                _invalidate()
            Catch
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            ' The flag is set first, so every other member becomes a no-op even if disposing the
            ' layer throws.
            _disposed = True

            Try
                _layer.Dispose()
            Catch
            End Try

            ' Dropping the owner reference is the last step; the layer field is read-only and
            ' stays set, but the disposed flag keeps it from being used again.
            _ownerOverlay = Nothing
        End Sub
    End Class
End Namespace
