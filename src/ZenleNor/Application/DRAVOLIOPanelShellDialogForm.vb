' A borderless dialog that draws its own panel chrome and hosted content through a layered scene
' host, and re-renders when options, margin, size or close-button state change. Each draw clears
' to transparent, works out the shell bounds from the margin and DPI, and draws the chrome. It
' then caches a measured shell result that later mouse events use to hit-test the close button and
' the header. Pointer input the shell does not consume goes to composition routing first, then to
' the host's plain mouse handlers. Escape and the close button share one guarded close path, after
' which the host is treated as unusable.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports ZenleNor.Application
Imports ZenleNor.Rendering
Imports ZenleNor.Composition
Imports ZenleNor.Diagnostics
Imports SkiaSharp

Namespace ZenleNor.Application
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Class DRAVOLIOPanelShellDialogForm
        Inherits Form

        Private ReadOnly _app As DRAVOLIOApplication
        ''' <summary>
        ''' Bound to this form in the constructor, with DrawLayeredScene as the draw callback.
        ''' </summary>
        Private ReadOnly _sceneHost As DRAVOLIOApplicationLayeredSceneHost

        Private _shellOptions As DRAVOLIOPanelShellDialogOptions
        Private _contentLayout As IMASLayoutNode
        ''' <summary>
        ''' Filled by each draw and null until the first one, so hit tests return None before
        ''' anything has been painted.
        ''' </summary>
        Private _lastShellResult As DRAVOLIOPanelShellResult

        ''' <summary>
        ''' Set only at the end of the constructor, so renders triggered during construction are
        ''' skipped.
        ''' </summary>
        Private _uiReady As Boolean
        Private _isClosingDialog As Boolean
        Private _isHostDisposed As Boolean

        Private _closeHover As Boolean
        Private _closePressed As Boolean
        Private _dragging As Boolean
        ''' <summary>
        ''' Distance from the form's top-left corner to the cursor in screen pixels, captured when a
        ''' header drag starts.
        ''' </summary>
        Private _dragOffsetScreen As Point
        ''' <summary>
        ''' Logical units; ResolveShellBoundsPx multiplies this by the DPI scale.
        ''' </summary>
        Private _shellMarginLogical As Single = DRAVOLIOApplicationSurfaceSizeTokens.PanelShellDialogShellMarginDip

        Friend Sub New()
            FormBorderStyle = FormBorderStyle.None
            StartPosition = FormStartPosition.CenterParent
            ShowInTaskbar = False
            KeyPreview = True
            DoubleBuffered = False

            BackColor = Color.Black
            ' Setting ClientSize raises OnSizeChanged before _sceneHost exists; the null check in
            ' InvalidateContentLayoutGeometry and the _uiReady guard keep that call harmless.
            ClientSize = New Size(760, 520)
            MinimumSize = New Size(420, 280)

            _shellOptions = DRAVOLIOPanelShellDialogOptions.SelectionDialog("DRAVOLIO")
            _app = DRAVOLIOApplication.Create()
            _sceneHost = _app.CreateLayeredSceneHost(Me, AddressOf DrawLayeredScene, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellDialogRenderPaddingPx, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellDialogSupersampleScale)

            ' From here on SafeRenderLayeredWindow actually renders.
            _uiReady = True
        End Sub

        Friend Property ShellOptions As DRAVOLIOPanelShellDialogOptions
            Get
                Return _shellOptions
            End Get
            Set(value As DRAVOLIOPanelShellDialogOptions)
                ' Stored through SafeClone rather than as the caller's instance, then re-laid-out
                ' and re-rendered because the options feed both the chrome spec and the measured
                ' hit geometry.
                _shellOptions = DRAVOLIOPanelShellDialogOptions.SafeClone(value)
                InvalidateContentLayoutGeometry()
                SafeRenderLayeredWindow()
            End Set
        End Property

        Friend Property ShellMarginLogical As Single
            Get
                Return _shellMarginLogical
            End Get
            Set(value As Single)
                ' NaN or infinity falls back to the default token, and negatives clamp to 0, so -4
                ' becomes 0.
                If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then value = DRAVOLIOApplicationSurfaceSizeTokens.PanelShellDialogShellMarginDip
                _shellMarginLogical = Math.Max(0.0F, value)
                InvalidateContentLayoutGeometry()
                SafeRenderLayeredWindow()
            End Set
        End Property

        ''' <summary>
        ''' The layout is applied to the chrome's content rect on the next draw; null skips content
        ''' layout entirely.
        ''' </summary>
        Friend Sub SetContentLayout(layout As IMASLayoutNode)
            _contentLayout = layout
            InvalidateContentLayoutGeometry()
            SafeRenderLayeredWindow()
        End Sub

        Protected Overrides Sub OnShown(e As EventArgs)
            MyBase.OnShown(e)
            SafeRenderLayeredWindow()
        End Sub

        Protected Overrides Sub OnSizeChanged(e As EventArgs)
            MyBase.OnSizeChanged(e)
            InvalidateContentLayoutGeometry()
            SafeRenderLayeredWindow()
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If Not IsSceneHostUsable() OrElse e Is Nothing Then Return

            ' While dragging, the form moves so the cursor keeps its original offset from the
            ' top-left corner; hover and routing are skipped.
            If _dragging Then
                Dim screen As Point = PointToScreen(New Point(e.X, e.Y))
                Location = New Point(screen.X - _dragOffsetScreen.X, screen.Y - _dragOffsetScreen.Y)
                Return
            End If

            Dim pPx As New SKPoint(e.X, e.Y)
            ' Hover is updated before routing, and it re-renders only when the close-button state
            ' flips.
            UpdateCloseHover(pPx)
            If Not _sceneHost.RouteCompositionPointerMove(pPx) Then
                _sceneHost.MouseMove(e)
            End If
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            MyBase.OnMouseLeave(e)
            ' Leave is ignored mid-drag because Capture keeps the mouse events flowing to the
            ' form.
            If Not IsSceneHostUsable() OrElse _dragging Then Return

            Dim hadHover As Boolean = _closeHover OrElse _closePressed
            _closeHover = False
            _closePressed = False
            _sceneHost.RouteCompositionPointerLeave()
            _sceneHost.MouseLeave()

            ' Re-renders only if a highlighted or pressed close button has to be cleared.
            If hadHover Then
                SafeRenderLayeredWindow()
            End If
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            If Not IsSceneHostUsable() OrElse e Is Nothing Then Return

            Dim pPx As New SKPoint(e.X, e.Y)
            ' The hit test uses the geometry from the last draw, so it matches what is on screen.
            Dim hit As DRAVOLIOPanelShellHitTarget = HitTestShell(pPx)
            ' A press on the close button is consumed here; the dialog closes only on release over
            ' the button.
            If e.Button = MouseButtons.Left AndAlso hit = DRAVOLIOPanelShellHitTarget.CloseButton Then
                _closePressed = True
                SafeRenderLayeredWindow()
                Return
            End If

            If e.Button = MouseButtons.Left AndAlso hit = DRAVOLIOPanelShellHitTarget.Header Then
                _dragging = True
                Dim screen As Point = PointToScreen(New Point(e.X, e.Y))
                ' For example, with the cursor at screen (500,300) and the form at (400,250), the
                ' offset is (100,50); moving the cursor to (520,310) puts the form at (420,260).
                _dragOffsetScreen = New Point(screen.X - Left, screen.Y - Top)
                ' Capture keeps mouse moves coming while the cursor outruns the form during a
                ' drag.
                Capture = True
                Return
            End If

            If Not _sceneHost.RouteCompositionPointerDown(pPx) Then
                _sceneHost.MouseDown(e)
            End If
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            If Not IsSceneHostUsable() OrElse e Is Nothing Then Return

            Dim pPx As New SKPoint(e.X, e.Y)
            ' Ending a drag consumes the release, so it never reaches the content.
            If _dragging Then
                _dragging = False
                Capture = False
                Return
            End If

            If _closePressed Then
                ' Releasing anywhere but the close button cancels the press and falls through to
                ' normal routing.
                Dim shouldClose As Boolean = HitTestShell(pPx) = DRAVOLIOPanelShellHitTarget.CloseButton
                _closePressed = False
                SafeRenderLayeredWindow()
                If shouldClose Then
                    CloseFromShell()
                    Return
                End If
            End If

            If Not _sceneHost.RouteCompositionPointerUp(pPx) Then
                _sceneHost.MouseUp(e)
            End If
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            If Not IsSceneHostUsable() OrElse e Is Nothing Then Return

            Dim pPx As New SKPoint(e.X, e.Y)
            If Not _sceneHost.RouteCompositionPointerWheel(pPx, e.Delta) Then
                _sceneHost.MouseWheel(e)
            End If
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e Is Nothing Then Return

            ' Escape closes the dialog even when the scene host is unusable.
            If e.KeyCode = Keys.Escape Then
                e.Handled = True
                CloseFromShell()
                Return
            End If

            If IsSceneHostUsable() AndAlso _sceneHost.KeyDown(e) Then
                e.Handled = True
            End If
        End Sub

        Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
            MyBase.OnKeyUp(e)
            If e IsNot Nothing AndAlso IsSceneHostUsable() AndAlso _sceneHost.KeyUp(e) Then
                e.Handled = True
            End If
        End Sub

        ''' <summary>
        ''' Default close behaviour is a Cancel result; subclasses can override it.
        ''' </summary>
        Protected Overridable Sub OnShellCloseRequested()
            DialogResult = DialogResult.Cancel
            Close()
        End Sub

        ''' <summary>
        ''' The margin scales with DPI, with DPI floored at 0.75. Right and bottom never drop below
        ''' the margin, so the rect never inverts. For example, a 12 margin at 1.5 on 760x520 gives
        ''' (18,18,742,502), while a width of 20 collapses the rect to zero width at 18.
        ''' </summary>
        Protected Overridable Function ResolveShellBoundsPx(width As Integer, height As Integer, dpi As Single) As SKRect
            Dim margin As Single = Math.Max(0.0F, _shellMarginLogical * Math.Max(0.75F, dpi))
            Return New SKRect(margin, margin, Math.Max(margin, width - margin), Math.Max(margin, height - margin))
        End Function

        Private Sub DrawLayeredScene(canvas As SKCanvas,
                                     width As Integer,
                                     height As Integer,
                                     context As DRAVOLIOApplicationLayeredSceneContext)
            ' Invalid input skips the frame silently, leaving whatever the host already has.
            If canvas Is Nothing OrElse context Is Nothing OrElse width <= 0 OrElse height <= 0 Then Return

            canvas.Clear(SKColors.Transparent)
            Dim dpi As Single = Math.Max(0.75F, context.Dpi)
            Dim shellBoundsPx As SKRect = ResolveShellBoundsPx(width, height, dpi)
            Dim spec As DRAVOLIOPanelShellSpec = DRAVOLIOPanelShellDialogHost.CreateSpec(shellBoundsPx, _shellOptions, _closeHover, _closePressed)
            Dim chrome As DRAVOLIOApplicationPanelShellChromeResult = DRAVOLIOApplicationPanelShellChrome.Draw(canvas, context, spec)
            ' Measured with the same inputs as the drawn spec, so mouse hit tests agree with the
            ' painted chrome.
            _lastShellResult = DRAVOLIOPanelShellDialogHost.Measure(dpi, shellBoundsPx, _shellOptions, _closeHover, _closePressed)

            If _contentLayout IsNot Nothing AndAlso chrome IsNot Nothing AndAlso chrome.HasContent Then
                ' The content rect is converted back to logical units, because composition layout
                ' works in DIPs.
                _sceneHost.ApplyCompositionLayout(_contentLayout, ToLogicalRect(chrome.ContentRectPx, dpi))
            End If
        End Sub

        Private Function HitTestShell(pointPx As SKPoint) As DRAVOLIOPanelShellHitTarget
            Return If(_lastShellResult Is Nothing, DRAVOLIOPanelShellHitTarget.None, _lastShellResult.HitTest(pointPx))
        End Function

        Private Sub UpdateCloseHover(pointPx As SKPoint)
            Dim nextHover As Boolean = HitTestShell(pointPx) = DRAVOLIOPanelShellHitTarget.CloseButton
            If nextHover <> _closeHover Then
                _closeHover = nextHover
                SafeRenderLayeredWindow()
            End If
        End Sub

        Private Sub CloseFromShell()
            ' A re-entrancy guard; once it is set, IsSceneHostUsable stays False, so no further
            ' renders or input routing occur.
            If _isClosingDialog Then Return
            _isClosingDialog = True
            Try
                OnShellCloseRequested()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowLifecycleBreaking(ex,
                                                              "DRAVOLIOPanelShellDialogForm.CloseFromShell",
                                                              NameOf(CloseFromShell))
                Try
                    Close()
                Catch closeEx As Exception
                    DRAVOLIOExceptionSilencer.SwallowLifecycleBreaking(closeEx,
                                                                  "DRAVOLIOPanelShellDialogForm.CloseFallback",
                                                                  NameOf(CloseFromShell))
                End Try
            End Try
        End Sub

        Private Sub InvalidateContentLayoutGeometry()
            ' Can run from OnSizeChanged during construction, before _sceneHost is assigned.
            If _sceneHost Is Nothing OrElse _sceneHost.IsDisposed Then Return
            Try
                _sceneHost.InvalidateCompositionLayout()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     Nothing,
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        Private Sub SafeRenderLayeredWindow()
            If Not _uiReady OrElse Not IsSceneHostUsable() Then Return
            Try
                _sceneHost.Render()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex,
                                                           "DRAVOLIOPanelShellDialogForm.SafeRenderLayeredWindow",
                                                           NameOf(SafeRenderLayeredWindow))
            End Try
        End Sub

        Private Function IsSceneHostUsable() As Boolean
            If _isClosingDialog OrElse _isHostDisposed Then Return False
            ' Rendering and routing also require a live window handle.
            If _sceneHost Is Nothing OrElse _sceneHost.IsDisposed OrElse Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return False
            Return True
        End Function

        Private Shared Function ToLogicalRect(rectPx As SKRect, dpi As Single) As SKRect
            ' An invalid DPI falls back to 1; for example, (30,60,630,450) at 1.5 becomes
            ' (20,40,420,300).
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F
            Return New SKRect(rectPx.Left / dpi, rectPx.Top / dpi, rectPx.Right / dpi, rectPx.Bottom / dpi)
        End Function

    End Class
End Namespace
