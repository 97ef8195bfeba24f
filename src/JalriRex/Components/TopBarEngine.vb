' Runs the window top bar. Each Render call places a menu button at the bar's left edge, reserves
' its width, has TopBarController lay out the title, logo and drag zone, then paints the bar and
' the button. Pointer methods hit-test against the geometry from the latest Render. A press on the
' button is tracked until release and raises MenuButtonClicked, while a press in the drag zone
' starts a window drag through the host actions, which later move and end it. Repaints go through
' an optional invalidator whose errors are swallowed. The nested painter draws the button either
' from a Lottie animation or from theme colors with a fallback glyph.
Option Strict On
Option Explicit On

Imports System
Imports System.Reflection
Imports JalriRex.Animation.Lottie
Imports JalriRex.Architecture
Imports SkiaSharp
Imports JalriRex.Controls
Imports JalriRex.Diagnostics
Imports JalriRex.General
Imports JalriRex.Rendering
Imports JalriRex.Theming
Imports JalriRex.Values

Namespace JalriRex.Components
    Friend NotInheritable Class TopBarEngine
        Implements IDisposable

#Region "Content contract"

        ''' <summary>
        ''' This is resolved once, when the type is first used; if the resolution throws, it
        ''' surfaces as a type initialization failure.
        ''' </summary>
        Private Shared ReadOnly _topBarContract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(TopBarComponent))

#End Region
        Private ReadOnly _painter As TopBarPainter
        Private ReadOnly _controller As New TopBarController()
        ''' <summary>
        ''' _item is the one layout and state record shared by the controller, the painter and the
        ''' hit tests below.
        ''' </summary>
        Private ReadOnly _item As New TopBarItem()

        ' ------------------------------------------------------------
        ' MenuButton (GlyphButton-like) - UI only (Engine responsibility)
        ' ------------------------------------------------------------

        Private ReadOnly _menuButtonPainter As New TopBarMenuButtonPainter()
        ''' <summary>
        ''' Never Nothing: the constructor rejects null and the HostActions setter ignores it, so
        ''' the drag calls need no null check.
        ''' </summary>
        Private _host As ITopBarHostActions
        ''' <summary>
        ''' May be Nothing, in which case SafeInvalidate does nothing.
        ''' </summary>
        Private ReadOnly _inv As ITopBarInvalidator
        Private _dpi As Single = 1.0F
        Private _disposed As Boolean
        ''' <summary>
        ''' True from a press in the drag zone until PointerUp or PointerLeave. While set, drag-zone
        ''' hover is frozen and screen moves are forwarded to the host.
        ''' </summary>
        Private _dragging As Boolean
        ' ------------------------------------------------------------
        ' MenuButton (GlyphButton-like) - UI only (Engine responsibility)
        ' Lives in Component (Engine) because it is a UI control; not animation logic.
        ' ------------------------------------------------------------

        Private _menuButtonRectPx As SKRect = SKRect.Empty
        Private _menuButtonHover As Boolean
        Private _menuButtonPressed As Boolean
        ''' <summary>
        ''' Changed only through SetMenuButtonOpenVisual. It picks the Lottie state the button
        ''' animates toward, and the pressed look in fallback drawing.
        ''' </summary>
        Private _menuButtonOpen As Boolean

        ''' <summary>
        ''' Raised from PointerUp only when a press that began on the button is released over it.
        ''' </summary>
        Public Event MenuButtonClicked As EventHandler(Of TopBarMenuButtonClickEventArgs)

        Public Sub New(primitives As SurfacePrimitivesPainter, host As ITopBarHostActions, Optional invalidator As ITopBarInvalidator = Nothing)
            If primitives Is Nothing Then Throw New ArgumentNullException(NameOf(primitives))
            If host Is Nothing Then Throw New ArgumentNullException(NameOf(host))
            _painter = New TopBarPainter(primitives)
            _host = host
            _inv = invalidator

            ' A failed load of the default animation is swallowed, which leaves the painter
            ' drawing its fallback glyph.
            Try
                _menuButtonPainter.TryLoadMenuLottieFromResource(GetType(TopBarEngine).Assembly, "menubutton.json")
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, ".ctor", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarEngine.vb", 71)
            End Try
        End Sub

        ''' <summary>
        ''' Updates the action provider without replacing the engine instance.
        ''' </summary>
        Friend Property HostActions As ITopBarHostActions
            Get
                Return _host
            End Get
            Set(value As ITopBarHostActions)
                ' Nothing is ignored so that _host stays non-null.
                If value Is Nothing Then Return
                _host = value
            End Set
        End Property

        ''' <summary>
        ''' Switches the top bar between logo-only and title-only display modes.
        ''' </summary>
        Friend Property ShowLogo As Boolean
            Get
                Return _item.ShowLogo
            End Get
            Set(value As Boolean)
                ' Only a real change triggers a repaint.
                If _item.ShowLogo = value Then Return
                _item.ShowLogo = value
                SafeInvalidate()
            End Set
        End Property

        ''' <summary>
        ''' The painter resets playback on load, so the new animation starts at the current open or
        ''' closed state on the next render.
        ''' </summary>
        Friend Sub ConfigureMenuLottie(asm As Assembly, resourceName As String)
            If _disposed Then Return

            Try
                _menuButtonPainter.TryLoadMenuLottieFromResource(asm, resourceName)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(ConfigureMenuLottie), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarEngine.vb", 102)
            End Try

            SafeInvalidate()
        End Sub

        Friend Sub SetMenuButtonOpenVisual(isOpen As Boolean)
            If _disposed Then Return
            If _menuButtonOpen = isOpen Then Return

            _menuButtonOpen = isOpen
            SafeInvalidate()
        End Sub

        Public Property Title As String
            Get
                Return _item.Title
            End Get
            Set(value As String)
                ' Nothing is stored as an empty string, and every set repaints, even an unchanged
                ' value.
                _item.Title = If(value, String.Empty)
                SafeInvalidate()
            End Set
        End Property
        ''' <summary>
        ''' Zero, negative, NaN or infinite DPI becomes 1, the same rule the controller applies.
        ''' </summary>
        Private Shared Function NormalizeDpi(dpi As Single) As Single
            Return If(dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi), 1.0F, dpi)
        End Function
        ''' <summary>
        ''' This is the only method that updates geometry. It returns before touching any state when
        ''' the bar is 1 pixel or less, so the earlier rectangles stay in use for hit tests.
        ''' </summary>
        Friend Sub Render(canvas As SKCanvas, ctx As ThemeContext, barRectPx As SKRect, timeSeconds As Single)
            If _disposed Then Return
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If barRectPx.IsEmpty OrElse barRectPx.Width <= 1.0F OrElse barRectPx.Height <= 1.0F Then Return

            _dpi = NormalizeDpi(ctx.Dpi)

            _item.BarRectPx = barRectPx
            _item.Enabled = True

            ' Compute menubutton layout (Engine UI state) before TopBar layout,
            ' so DragRect and center Title can avoid the menu button.
            _menuButtonRectPx = ResolveMenuButtonRect(barRectPx, _dpi)

            Dim reservedLeftPx As Single = 0.0F
            ' Example at dpi 1, bar 0,0-800,56: the button is 38 wide at x 4 to 42, so about 45
            ' pixels are reserved (pixel snapping can shift the edge slightly).
            If Not _menuButtonRectPx.IsEmpty Then
                ' menu button + a small safety gap
                reservedLeftPx = _menuButtonRectPx.Right - barRectPx.Left + 3.0F * _dpi
            End If

            ' This must follow the button layout because the reservation comes from it. The
            ' controller also overwrites BarRectPx set above with a version whose height is
            ' clamped.
            _controller.UpdateLayout(_item, barRectPx, _dpi, reservedLeftPx)

            _painter.Render(canvas, ctx, _topBarContract, _item, _dpi, timeSeconds)

            ' The button is drawn after the bar so it sits on top. SafeInvalidate is passed so an
            ' unfinished Lottie transition can request the next frame.
            _menuButtonPainter.Render(
                canvas,
                ctx,
                _dpi,
                _menuButtonRectPx,
                _menuButtonHover,
                _menuButtonPressed,
                _menuButtonOpen,
                True,
                timeSeconds,
                AddressOf SafeInvalidate
            )
        End Sub

        ''' <summary>
        ''' Menu button hover is resolved first and takes precedence over the drag zone.
        ''' </summary>
        Public Sub PointerMove(ptPx As SKPoint)
            If _disposed Then Return

            Dim needsInvalidate As Boolean
            needsInvalidate = False

            Dim wasOverMenuBtn As Boolean = _menuButtonHover
            _menuButtonHover = HitTestMenuButton(ptPx)
            If wasOverMenuBtn <> _menuButtonHover Then
                needsInvalidate = True
            End If

            ' While over the button, the drag-zone hover flag is left as it was.
            If _menuButtonHover Then
                If needsInvalidate Then SafeInvalidate()
                Return
            End If

            If _dragging Then
                Return
            End If

            Dim wasHoveringDragZone As Boolean = _item.IsHoveringDragZone
            _controller.UpdateHover(_item, ptPx)

            If _item.IsHoveringDragZone <> wasHoveringDragZone Then
                needsInvalidate = True
            End If

            If needsInvalidate Then SafeInvalidate()
        End Sub

        Public Sub PointerDown(ptPx As SKPoint, Optional screenPt As SKPoint? = Nothing)
            If _disposed Then Return

            ' A press on the menu button never starts a drag.
            _menuButtonPressed = HitTestMenuButton(ptPx)
            If _menuButtonPressed Then
                SafeInvalidate()
                Return
            End If

            ' _dragging is set even without a screen point, but BeginDrag is called only when one
            ' is given.
            If _item.HitTestDragZone(ptPx) Then
                _dragging = True
                If screenPt.HasValue Then
                    _host.BeginDrag(screenPt.Value)
                End If
            End If

            SafeInvalidate()
        End Sub

        Public Sub PointerUp(ptPx As SKPoint, Optional screenPt As SKPoint? = Nothing)
            If _disposed Then Return

            ' The pressed state is cleared on every release. The click fires only if the pointer
            ' is still over the button, so pressing and sliding off cancels it.
            Dim wasPressed As Boolean = _menuButtonPressed
            _menuButtonPressed = False

            If wasPressed AndAlso HitTestMenuButton(ptPx) Then
                ' The event arguments carry the current bar and button rectangles, for example to
                ' place a menu under the button.
                RaiseEvent MenuButtonClicked(Me, New TopBarMenuButtonClickEventArgs(_item.BarRectPx, _menuButtonRectPx))
                SafeInvalidate()
                Return
            End If

            If _dragging Then
                _dragging = False
                _host.EndDrag()
            End If

            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' All pointer state is reset and any drag is ended, so losing the pointer cannot leave the
        ''' window in drag mode.
        ''' </summary>
        Public Sub PointerLeave()
            If _disposed Then Return

            _menuButtonHover = False
            _menuButtonPressed = False
            _item.IsHoveringDragZone = False

            If _dragging Then
                _dragging = False
                _host.EndDrag()
            End If

            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Screen positions are forwarded to the host only while a drag is active; no engine state
        ''' changes here.
        ''' </summary>
        Public Sub PointerMoveScreen(screenPt As SKPoint)
            If _disposed Then Return
            If Not _dragging Then Return
            _host.DragTo(screenPt)
        End Sub

        ''' <summary>
        ''' Indicates whether the pointer is currently over a top-bar child control that must be
        ''' routed to the engine during active window drag capture.
        ''' </summary>
        Public Function WantsCaptureAt(ptPx As SKPoint) As Boolean
            If _disposed Then Return False
            Return HitTestMenuButton(ptPx)
        End Function

        ' ------------------------------
        ' MenuButton helpers (Engine UI)
        ' ------------------------------
        Private Function HitTestMenuButton(ptPx As SKPoint) As Boolean
            ' The rectangle stays empty until the first Render that gets past its size checks, so
            ' nothing matches before then.
            If _menuButtonRectPx.IsEmpty Then Return False
            Return _menuButtonRectPx.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' The button is square: at most 38 units, shrinking to the bar height minus 8 units, and
        ''' never under 1 pixel. It sits 4 units from the left and is vertically centered. Example
        ''' at dpi 2 with a 112-pixel bar: size min(76, 96) = 76, left 8, top 18.
        ''' </summary>
        Private Shared Function ResolveMenuButtonRect(barRectPx As SKRect, dpi As Single) As SKRect
            dpi = NormalizeDpi(dpi)

            Dim size As Single = Math.Min(38.0F * dpi, Math.Max(1.0F, barRectPx.Height - 8.0F * dpi))
            Dim left As Single = barRectPx.Left + 4.0F * dpi
            Dim top As Single = barRectPx.Top + (barRectPx.Height - size) * 0.5F

            Return PixelSnap.SnapRectHalf(New SKRect(left, top, left + size, top + size))
        End Function

#Region "Invalidation"

        ''' <summary>
        ''' Every repaint request goes through here, so a missing or failing invalidator never
        ''' throws into the input or render paths.
        ''' </summary>
        Private Sub SafeInvalidate()
            Try
                _inv?.Invalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(SafeInvalidate), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarEngine.vb", 304)
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Calling this twice does nothing. Each painter is disposed in its own Try so one failure
        ''' does not skip the other.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                _menuButtonPainter.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarEngine.vb", 315)
            End Try

            Try
                _painter.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarEngine.vb", 320)
            End Try
        End Sub


        ''' <summary>
        ''' MenuButton painter/engine with optional Lottie state playback.
        ''' - Click toggles open/close using two fixed states:
        '''   - Closed -> Open: 0% -> 50%
        '''   - Open   -> Closed: 50% -> 0%
        ''' - While transitioning, target updates from 50% to 0% continue mid-flight.
        ''' This class intentionally does NOT listen to other components.
        ''' </summary>
        Private NotInheritable Class TopBarMenuButtonPainter
            Implements IDisposable

            ''' <summary>
            ''' The GlyphButton contract is used to build the hover and pressed overlays for this
            ''' button.
            ''' </summary>
            Private Shared ReadOnly _buttonContract As DRAVOLIOResolvedComponentContract =
                DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(GlyphButton))

            Private _disposed As Boolean

            ''' <summary>
            ''' These paints are reused across frames and disposed with the painter; shader, color
            ''' and width are set before each draw.
            ''' </summary>
            Private ReadOnly _fill As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill
            }

            Private ReadOnly _stroke As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke
            }

            Private ReadOnly _icon As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeJoin = SKStrokeJoin.Round
            }
            ' Optional Lottie player (loaded from embedded resources)
            Private ReadOnly _lottie As New DRAVOLIOLottiePlayer()
            ''' <summary>
            ''' Mirrors the player's IsLoaded after the last load attempt; when true, Render takes
            ''' the Lottie path.
            ''' </summary>
            Private _lottieLoaded As Boolean

            ' State playback control
            Private _stateInitialized As Boolean
            ''' <summary>
            ''' Progress is normalized animation position: 0 is the closed state and 0.5 the open
            ''' state.
            ''' </summary>
            Private _currentProgress As Single = 0.0F
            Private _targetProgress As Single = 0.0F
            ''' <summary>
            ''' A negative value means no previous frame time, so the next Lottie frame uses a zero
            ''' step.
            ''' </summary>
            Private _lastNowSec As Single = -1.0F

            ''' <summary>
            ''' A missing assembly or a blank name leaves the current animation and its playback
            ''' state untouched. A failed load switches to fallback drawing.
            ''' </summary>
            Friend Sub TryLoadMenuLottieFromResource(asm As Assembly, resourceName As String)
                If _disposed Then Return
                If asm Is Nothing Then Return
                If String.IsNullOrWhiteSpace(resourceName) Then Return

                Try
                    _lottie.LoadFromEmbeddedResource(asm, resourceName)
                    _lottieLoaded = _lottie.IsLoaded

                    ' Reset state playback so new resource starts from its own current state.
                    _stateInitialized = False
                    _currentProgress = 0.0F
                    _targetProgress = 0.0F
                    _lastNowSec = -1.0F
                Catch
                    ' Keep fallback drawing mode; do not throw from UI layer.
                    _lottieLoaded = False
                    _stateInitialized = False
                    _lastNowSec = -1.0F
                End Try
            End Sub

            ''' <summary>
            ''' Renders the MenuButton using the plugged theme MenuItem surface/text mapping.
            ''' Lottie remains an overlay/icon source only; the visible button surface follows
            ''' the same MenuItem theme used by project/list menus.
            ''' Disabled MenuButton is intentionally not supported.
            ''' </summary>
            Public Sub Render(
                canvas As SKCanvas,
                ctx As ThemeContext,
                dpi As Single,
                boundsPx As SKRect,
                isHovered As Boolean,
                isPressed As Boolean,
                isOpen As Boolean,
                isEnabled As Boolean,
                nowSec As Single,
                invalidate As Action
            )
                ' With a Lottie loaded, the animation replaces both the surface and the glyph, so
                ' hover and pressed states are not drawn in that mode.
                If _disposed Then Return
                If canvas Is Nothing OrElse ctx Is Nothing Then Return
                If boundsPx.IsEmpty OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

                dpi = TopBarEngine.NormalizeDpi(dpi)

                Dim r As SKRect = PixelSnap.SnapRectHalf(boundsPx)
                Dim radius As Single = PixelSnap.SafeRadius(7.0F * dpi)

                Dim wantLottie As Boolean = _lottieLoaded

                If wantLottie Then
                    RenderLottie(canvas, r, isOpen, nowSec, invalidate)
                    Return
                End If

                DrawButtonSurface(canvas, ctx, dpi, r, radius, isHovered, isPressed, isOpen, isEnabled)
                DrawFallbackHamburger(canvas, ctx, dpi, r, isEnabled)
            End Sub


            Private Sub RenderLottie(canvas As SKCanvas, boundsPx As SKRect, isOpen As Boolean, nowSec As Single, invalidate As Action)
                ' The first frame jumps straight to the state, so a button that starts open does
                ' not play the opening transition.
                If Not _stateInitialized Then
                    _stateInitialized = True
                    _currentProgress = If(isOpen, 0.5F, 0.0F)
                    _targetProgress = _currentProgress
                    _lottie.SeekNormalized(_currentProgress)
                    _lastNowSec = nowSec
                Else
                    ' The target is re-read every frame, so toggling mid-transition reverses from
                    ' the current position.
                    _targetProgress = If(isOpen, 0.5F, 0.0F)

                    If _lastNowSec < 0.0F Then
                        _lastNowSec = nowSec
                    End If

                    ' If time goes backward, the step is zero.
                    Dim dt As Single = CSng(Math.Max(0.0, CDbl(nowSec - _lastNowSec)))
                    _lastNowSec = nowSec

                    ' Progress moves 0.9 per second: 0 to 0.5 takes about 0.56 s, and at 60 fps
                    ' each frame moves about 0.015.
                    Dim speed As Single = 0.9F
                    Dim delta As Single = speed * dt

                    ' Each step is clamped at the target so it never overshoots.
                    If _currentProgress < _targetProgress Then
                        _currentProgress += delta
                        If _currentProgress > _targetProgress Then _currentProgress = _targetProgress
                    ElseIf _currentProgress > _targetProgress Then
                        _currentProgress -= delta
                        If _currentProgress < _targetProgress Then _currentProgress = _targetProgress
                    End If

                    _lottie.SeekNormalized(_currentProgress)

                    ' Another frame is requested only while the target is not yet reached;
                    ' animation stops once it is.
                    If Math.Abs(_currentProgress - _targetProgress) > 0.0001F Then
                        Try
                            invalidate?.Invoke()
                        Catch ex As Exception
                            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(RenderLottie), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarEngine.vb", 445)
                        End Try
                    End If
                End If

                ' A rounded clip keeps the animation inside the button. Restore in Finally removes
                ' the clip even if rendering throws.
                canvas.Save()
                Try
                    Using rr As New SKRoundRect()
                        Dim rad As Single = PixelSnap.SafeRadius(7.0F)
                        rr.SetRectRadii(boundsPx, {New SKPoint(rad, rad), New SKPoint(rad, rad), New SKPoint(rad, rad), New SKPoint(rad, rad)})
                        canvas.ClipRoundRect(rr, SKClipOperation.Intersect, antialias:=False)
                        _lottie.Render(canvas, boundsPx)
                    End Using
                Finally
                    canvas.Restore()
                End Try
            End Sub

            ''' <summary>
            ''' Uses the plugged theme MenuItem surface/text mapping. MenuButton does not
            ''' support disabled state.
            ''' </summary>
            Private Sub DrawButtonSurface(
                canvas As SKCanvas,
                ctx As ThemeContext,
                dpi As Single,
                r As SKRect,
                radius As Single,
                isHovered As Boolean,
                isPressed As Boolean,
                isOpen As Boolean,
                isEnabled As Boolean
            )
                ' Without a menu theme, neither the surface nor the overlay is drawn.
                Dim menu As IMenuTheme = ctx.Theme?.Menu
                If menu Is Nothing Then Return

                Dim surface As MenuItemSurfaceTheme = menu.ItemSurface

                ' The fill is a vertical three-stop gradient: top color, a 52% blend at 52%
                ' height, then bottom color. It is skipped when both ends are fully transparent.
                If surface.FillTop.Alpha > 0 OrElse surface.FillBottom.Alpha > 0 Then
                    Using fillShader As SKShader = SKShader.CreateLinearGradient(
                        New SKPoint(r.Left, r.Top),
                        New SKPoint(r.Left, r.Bottom),
                        New SKColor() {
                            surface.FillTop,
                            ColorMath.Mix(surface.FillTop, surface.FillBottom, 0.52F),
                            surface.FillBottom
                        },
                        New Single() {0.0F, 0.52F, 1.0F},
                        SKShaderTileMode.Clamp
                    )
                        ' White lets the shader alone set the fill; the shader is detached before
                        ' the Using disposes it.
                        _fill.Shader = fillShader
                        _fill.Color = SKColors.White
                        _fill.BlendMode = SKBlendMode.SrcOver
                        canvas.DrawRoundRect(r, radius, radius, _fill)
                        _fill.Shader = Nothing
                    End Using
                End If

                If surface.Border.Alpha > 0 Then
                    _stroke.Shader = Nothing
                    _stroke.Color = surface.Border
                    _stroke.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)

                    ' The stroke is at least 1 pixel and inset by half its width so the border
                    ' stays inside r.
                    Dim br As SKRect = PixelSnap.InsetAll(r, _stroke.StrokeWidth * 0.5F)
                    canvas.DrawRoundRect(br, radius, radius, _stroke)
                End If

                ' States are checked in priority order: disabled, pressed, open (drawn as
                ' pressed), then hover.
                Dim state As InteractionState = InteractionState.Normal
                If Not isEnabled Then
                    state = InteractionState.Disabled
                ElseIf isPressed Then
                    state = InteractionState.Pressed
                ElseIf isOpen Then
                    state = InteractionState.Pressed
                ElseIf isHovered Then
                    state = InteractionState.Hover
                End If

                ' The Normal state draws no overlay; other states get one built from the
                ' GlyphButton contract and the theme.
                If state <> InteractionState.Normal Then
                    Dim maState As MelneZaState = ToMelneZaState(state)

                    If maState <> MelneZaState.Enabled Then
                        Dim itemOverlay As InteractionOverlaySpec = MelneZaResolver.Build(
                            _buttonContract,
                            maState,
                            ctx.Theme,
                            InteractionIntent.Normal
                        )

                        If itemOverlay.FillEnabled OrElse itemOverlay.RingEnabled Then
                            SurfaceRing.DrawOverlay(canvas, r, radius, itemOverlay, dpi, -1.0F, -1.0F, -1.0F, -1.0F)
                        End If
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Any state not listed maps to Enabled, which the caller treats as no overlay.
            ''' </summary>
            Private Shared Function ToMelneZaState(state As InteractionState) As MelneZaState
                Select Case state
                    Case InteractionState.Hover
                        Return MelneZaState.Hovered
                    Case InteractionState.Pressed
                        Return MelneZaState.Pressed
                    Case InteractionState.Selected
                        Return MelneZaState.Selected
                    Case InteractionState.Focused
                        Return MelneZaState.Focused
                    Case InteractionState.Disabled
                        Return MelneZaState.Disabled
                    Case Else
                        Return MelneZaState.Enabled
                End Select
            End Function
            ''' <summary>
            ''' Draws three horizontal lines centered in r, each 56% of its width and gap apart.
            ''' Example at dpi 1 with a 38-pixel button: half-width 10.64, gap 2.6, stroke 1.9.
            ''' </summary>
            Private Sub DrawFallbackHamburger(canvas As SKCanvas, ctx As ThemeContext, dpi As Single, r As SKRect, isEnabled As Boolean)
                ' Only used when no Lottie is loaded.
                ' Uses MenuItem IconNormal/IconMuted tokens, consistent with normal
                ' MenuItem icons and Lottie open-icon rendering.
                Dim menu As IMenuTheme = ctx.Theme?.Menu
                If menu Is Nothing Then Return

                Dim text As MenuItemTextTheme = menu.ItemText

                Dim cx As Single = PixelSnap.SnapHalf(r.MidX)
                Dim cy As Single = PixelSnap.SnapHalf(r.MidY)

                ' Fallback bar geometry: width proportional to button size, spacing fixed in DPs.
                Dim halfW As Single = r.Width * 0.28F
                Dim gap As Single = Math.Max(2.0F, 2.6F * dpi)

                _icon.StrokeWidth = Math.Max(1.6F, 1.9F * dpi)

                ' Closed state: keep the glyph visually quiet. The button surface provides interaction affordance.
                _icon.Color = If(isEnabled, text.Icon, text.IconMuted)
                _icon.Shader = Nothing

                Dim t1 As Single = PixelSnap.SnapHalf(cy - gap)
                Dim t2 As Single = PixelSnap.SnapHalf(cy)
                Dim t3 As Single = PixelSnap.SnapHalf(cy + gap)

                canvas.DrawLine(PixelSnap.SnapHalf(cx - halfW), t1, PixelSnap.SnapHalf(cx + halfW), t1, _icon)
                canvas.DrawLine(PixelSnap.SnapHalf(cx - halfW), t2, PixelSnap.SnapHalf(cx + halfW), t2, _icon)
                canvas.DrawLine(PixelSnap.SnapHalf(cx - halfW), t3, PixelSnap.SnapHalf(cx + halfW), t3, _icon)
            End Sub

            ''' <summary>
            ''' Each resource is disposed in its own Try so one failure does not leave the rest
            ''' undisposed.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                If _disposed Then Return
                _disposed = True

                Try
                    _fill.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarEngine.vb", 604)
                End Try

                Try
                    _stroke.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarEngine.vb", 609)
                End Try

                Try
                    _icon.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarEngine.vb", 614)
                End Try

                Try
                    _lottie.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarEngine.vb", 619)
                End Try
            End Sub

        End Class

    End Class
End Namespace
