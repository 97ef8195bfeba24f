' Drives a custom-drawn top bar without being a control itself. A host feeds it pointer events and
' a canvas, and it responds with hit-test answers, drag requests through ITopBarHostActions, a
' click event for the menu button, and repaint requests through an optional invalidator. Each
' Render call recomputes the menu button rectangle from the bar rectangle and DPI, lays out the
' shared TopBarItem through TopBarController, paints the bar with TopBarPainter, then paints the
' menu button on top. Pointer handlers use the rectangle stored by the most recent Render, so hit
' testing only works once a frame has been drawn. The nested painter draws the button either as a
' Lottie animation moved between closed (0.0) and open (0.5) progress by a motion timeline runner,
' or, when nothing is loaded, as themed chrome with a three-line fallback icon.
Option Explicit On
Option Strict On

Imports System.Reflection
Imports ZenleNor.Animation.Lottie
Imports ZenleNor.Architecture
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Motion
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Components

    ''' <summary>
    ''' TopBar 內部引擎（對齊 TaskbarEngine 哲學）：
    ''' - 不 Inherits Control
    ''' - 不訂閱 ThemeManager
    ''' - 不直接 CreateGraphics / Invalidate
    ''' - 不負責視窗移動 / RearrangeTaskbar
    ''' - 只做：Layout / Hover-Pressed / MenuButton lottie bridge / Render / BeginDrag bridge
    ''' </summary>
    Friend NotInheritable Class TopBarEngine
        Implements IDisposable

        ' =====================================================================
        ' 私有欄位
        ' =====================================================================
        Private ReadOnly _painter As TopBarPainter
        Private ReadOnly _controller As New TopBarController()
        ''' <summary>
        ''' Shared model. The properties write title, logo and material into it, Render writes the
        ''' bar rectangle and Enabled, the controller fills in layout and drag-zone hover, and the
        ''' bar painter reads the result.
        ''' </summary>
        Private ReadOnly _item As New TopBarItem()
        ''' <summary>
        ''' Owned by the engine and disposed in Dispose. It keeps the Lottie progress that the
        ''' motion runner drives.
        ''' </summary>
        Private ReadOnly _menuButtonPainter As New TopBarMenuButtonPainter()
        ''' <summary>
        ''' Runner for the morph in progress, or Nothing when idle. Each open/closed change disposes
        ''' it and replaces it.
        ''' </summary>
        Private _menuButtonMotionRunner As DRAVOLIOMotionTimelineRunner

        ''' <summary>
        ''' Kept non-null by the constructor check and the HostActions setter, because the drag
        ''' calls below use it without a null test.
        ''' </summary>
        Private _host As ITopBarHostActions
        Private ReadOnly _invalidator As ITopBarInvalidator  ' 可為 Nothing

        ''' <summary>
        ''' DPI from the last Render, normalized. It stays 1.0 until the first frame.
        ''' </summary>
        Private _dpi As Single = 1.0F
        Private _disposed As Boolean
        ''' <summary>
        ''' Shared ReadOnly, so it is resolved once for all instances when the class is first used.
        ''' The bar painter receives it on every frame.
        ''' </summary>
        Private Shared ReadOnly _topBarContract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTopBarComponent))

        ' MenuButton 命中區（螢幕座標 px）與互動狀態
        Private _dragging As Boolean
        ''' <summary>
        ''' Set by each Render. While it is SKRect.Empty (before the first frame), HitTestMenuButton
        ''' returns False for every point.
        ''' </summary>
        Private _menuButtonRectPx As SKRect = SKRect.Empty
        Private _menuButtonHover As Boolean
        Private _menuButtonPressed As Boolean
        ''' <summary>
        ''' Open/closed visual state pushed by the host through SetMenuButtonOpenVisual. It picks
        ''' the Lottie target progress and makes the fallback chrome look pressed.
        ''' </summary>
        Private _menuButtonOpen As Boolean

        ''' <summary>使用者在 MenuButton 命中區按下又放開（click）事件</summary>
        Friend Event MenuButtonClicked As EventHandler(Of TopBarMenuButtonClickEventArgs)

        ''' <summary>
        ''' primitives and host are required, while invalidator may be omitted, in which case
        ''' repaint requests are dropped.
        ''' </summary>
        Friend Sub New(primitives As DRAVOLIOVisualPrimitivesPainter, host As ITopBarHostActions, Optional invalidator As ITopBarInvalidator = Nothing)
            If primitives Is Nothing Then Throw New ArgumentNullException(NameOf(primitives))
            If host Is Nothing Then Throw New ArgumentNullException(NameOf(host))

            _painter = New TopBarPainter(primitives)
            _host = host
            _invalidator = invalidator

            Try
                ' Tries the default animation embedded in this assembly. Any failure is swallowed,
                ' and the button then renders with the chrome fallback.
                _menuButtonPainter.TryLoadMenuLottieFromResource(GetType(TopBarEngine).Assembly, "menubutton.json")
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, ".ctor", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarEngine.vb", 73)
            End Try
        End Sub

        ' =====================================================================
        ' Host / invalidator 可更換（常見於 embedded / test / 宿主切換）
        ' =====================================================================
        Friend Property HostActions As ITopBarHostActions
            Get
                Return _host
            End Get
            Set(value As ITopBarHostActions)
                ' Passing Nothing keeps the current host instead of clearing it.
                If value IsNot Nothing Then _host = value
            End Set
        End Property

        ' =====================================================================
        ' 顯示狀態 / Logo
        ' =====================================================================
        Friend Property ShowLogo As Boolean
            Get
                Return _item.ShowLogo
            End Get
            Set(value As Boolean)
                ' Repaints only when the value actually changes.
                If _item.ShowLogo <> value Then
                    _item.ShowLogo = value
                    SafeInvalidate()
                End If
            End Set
        End Property

        ' =====================================================================
        ' MenuButton Lottie config
        ' =====================================================================
        ''' <summary>
        ''' 設定 TopBar MenuButton 所使用的 Lottie 來源。
        ''' </summary>
        Friend Sub ConfigureMenuLottie(asm As Assembly, resourceName As String)
            If _disposed Then Return

            Try
                ' Loading resets the painter's initialized flag and progress, so the next line can
                ' seed progress from the current open state without animating.
                _menuButtonPainter.TryLoadMenuLottieFromResource(asm, resourceName)
                _menuButtonPainter.InitializeMenuLottieState(_menuButtonOpen)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, NameOf(ConfigureMenuLottie), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarEngine.vb", 105)
            End Try

            ' Invalidates even when loading failed, so the next frame shows whichever visual
            ' (Lottie or fallback) is now active.
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' 同步 MenuButton 的 Open / Closed 視覺狀態。
        ''' </summary>
        Friend Sub SetMenuButtonOpenVisual(isOpen As Boolean)
            If _disposed Then Return
            ' Repeating the current state is a no-op, so a running morph is not restarted.
            If _menuButtonOpen = isOpen Then Return

            ' The old state is passed along so that a never-initialized animation is first placed
            ' at where it was, and then animates toward the new state.
            Dim previousOpen As Boolean = _menuButtonOpen
            _menuButtonOpen = isOpen
            StartMenuButtonMotion(previousOpen)
            SafeInvalidate()
        End Sub

        ' =====================================================================
        ' Title
        ' =====================================================================
        Friend Property Title As String
            Get
                Return _item.Title
            End Get
            Set(value As String)
                ' Unlike the other setters, this always invalidates, even when the normalized
                ' title is unchanged.
                _item.Title = DRAVOLIOTopBarChromePolicy.NormalizeTitle(value)
                SafeInvalidate()
            End Set
        End Property

        Friend Property SurfaceMaterialKey As String
            Get
                Return _item.SurfaceMaterialKey
            End Get
            Set(value As String)
                Dim normalized As String = DRAVOLIOTopBarChromePolicy.NormalizeSurfaceMaterial(value)
                ' The comparison is made after normalization and ignores case, so "Glass" and
                ' "glass" count as the same key and cause no repaint.
                If Not String.Equals(_item.SurfaceMaterialKey, normalized, StringComparison.OrdinalIgnoreCase) Then
                    _item.SurfaceMaterialKey = normalized
                    SafeInvalidate()
                End If
            End Set
        End Property

        ' =====================================================================
        ' Dpi helper
        ' =====================================================================
        Private Shared Function NormalizeDpi(dpi As Single) As Single
            ' Shared so that the nested painter applies the same DPI rule as the engine.
            Return DRAVOLIOTopBarChromePolicy.NormalizeDpi(dpi)
        End Function

        ' =====================================================================
        ' Render / layout
        ' =====================================================================

        Friend Sub Render(canvas As SKCanvas, ctx As JalriRexContext, barRectPx As SKRect, timeSeconds As Single)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Bars of 1 px or less skip the whole frame, including the button rectangle update, so
            ' hit tests keep using the previous rectangle.
            If barRectPx.IsEmpty OrElse barRectPx.Width <= 1.0F OrElse barRectPx.Height <= 1.0F Then Return

            _dpi = NormalizeDpi(ctx.Dpi)

            _item.BarRectPx = barRectPx
            ' Forced True on every frame; the engine has no disabled mode.
            _item.Enabled = True

            ' Recomputed every frame so that resizes and DPI changes move the hit area along with
            ' the drawing.
            _menuButtonRectPx = ResolveMenuButtonRect(barRectPx, _dpi)

            Dim logoReservedW As Single = 0.0F
            If Not _menuButtonRectPx.IsEmpty Then
                ' Reserves space from the bar's left edge to just past the button, with a 3 px ×
                ' DPI gap. For example, a bar left of 0, a button right of 40 and DPI 1.5 give 40
                ' + 4.5 = 44.5.
                logoReservedW = _menuButtonRectPx.Right - barRectPx.Left + 3.0F * _dpi
            End If

            ' Layout must come before painting because the painter reads the positions that the
            ' controller writes into _item.
            _controller.UpdateLayout(_item, barRectPx, _dpi, logoReservedW)
            _painter.Render(canvas, ctx, _topBarContract, _item, _dpi, timeSeconds)

            ' Painted last so the button sits above the bar surface. isEnabled is always True
            ' here.
            _menuButtonPainter.Render(
                canvas,
                ctx,
                _dpi,
                _menuButtonRectPx,
                _menuButtonHover,
                _menuButtonPressed,
                _menuButtonOpen,
                True
            )
        End Sub


        ' =====================================================================
        ' Hover / Pressed
        ' =====================================================================

        Friend Sub PointerMove(ptPx As SKPoint)
            If _disposed Then Return

            ' Collects every visual change so that one pointer move causes at most one invalidate.
            Dim needRender As Boolean = False

            Dim prevMenuButtonHover As Boolean = _menuButtonHover
            _menuButtonHover = HitTestMenuButton(ptPx)
            If prevMenuButtonHover <> _menuButtonHover Then needRender = True

            ' While the pointer is over the button, the drag-zone hover is not updated and keeps
            ' its previous value.
            If _menuButtonHover Then
                If needRender Then SafeInvalidate()
                Return
            End If

            ' During a drag the drag-zone hover is left frozen.
            If _dragging Then Return

            Dim prevDz As Boolean = _item.IsHoveringDragZone
            ' The controller updates _item.IsHoveringDragZone, and the before/after comparison
            ' detects the change.
            _controller.UpdateHover(_item, ptPx)
            If _item.IsHoveringDragZone <> prevDz Then needRender = True

            If needRender Then SafeInvalidate()
        End Sub

        ''' <summary>
        ''' screenPt：建議傳入螢幕座標，才能讓 engine 呼叫 BeginDrag(startScreen)
        ''' 不傳也能運作（但此時不可能有實際拖曳）
        ''' </summary>
        'true：表示「我（TopBar）要搶這個事件」
        'false：表示「我不處理，讓事件繼續交給別的 control（例如 Taskbar）」
        Friend Function PointerDown(ptPx As SKPoint, Optional screenPt As SKPoint? = Nothing) As Boolean
            If _disposed Then Return False

            ' A press anywhere overwrites the flag, so a press outside the button clears any stale
            ' pressed state.
            _menuButtonPressed = HitTestMenuButton(ptPx)
            If _menuButtonPressed Then
                SafeInvalidate()
                Return True
            End If

            ' Checked against the layout the controller produced in the last Render.
            Dim hitDz As Boolean = _item.HitTestDragZone(ptPx)

            If hitDz Then
                ' Takeover 行為：在 Engine 層把 Captured 交給窗口層，讓 OS 正常拖曳
                _dragging = False
                ' Without a screen point, no BeginDrag is issued, and the press only repaints.
                If screenPt.HasValue Then
                    _host.BeginDrag(screenPt.Value)
                End If
            End If

            SafeInvalidate()
            ' Drag-zone presses also return False. The host has already been told to begin the
            ' drag, and the event is still passed on.
            Return False

        End Function

        Friend Sub PointerUp(ptPx As SKPoint, Optional screenPt As SKPoint? = Nothing)
            If _disposed Then Return

            Dim wasPressed As Boolean = _menuButtonPressed
            ' Pressed is cleared before the check, so a release outside the button cancels the
            ' click and removes the pressed look.
            _menuButtonPressed = False

            If wasPressed AndAlso HitTestMenuButton(ptPx) Then
                ' A click needs both the press and the release inside the button rectangle. The
                ' event carries the bar and button rectangles, for example to anchor a menu.
                RaiseEvent MenuButtonClicked(Me, New TopBarMenuButtonClickEventArgs(_item.BarRectPx, _menuButtonRectPx))
                SafeInvalidate()
                Return
            End If

            ' Ends a drag only if one is marked as active, so EndDrag is not sent for plain
            ' presses.
            If _dragging Then
                _dragging = False
                _host.EndDrag()
            End If

            SafeInvalidate()
        End Sub

        Friend Sub PointerLeave()
            If _disposed Then Return

            ' Leaving the bar resets all transient hover and press state, so nothing stays
            ' highlighted.
            _menuButtonHover = False
            _menuButtonPressed = False

            _item.IsHoveringDragZone = False

            If _dragging Then
                _dragging = False
                _host.EndDrag()
            End If

            SafeInvalidate()
        End Sub

        Friend Sub PointerMoveScreen(screenPt As SKPoint)
            If _disposed Then Return
            ' Only forwards movement while a drag is marked as active; otherwise screen moves are
            ' ignored.
            If _dragging Then _host.DragTo(screenPt)
        End Sub

        Friend Function WantsCaptureAt(ptPx As SKPoint) As Boolean
            If _disposed Then Return False
            ' Only the menu button asks for capture. The drag zone is handed off through BeginDrag
            ' instead.
            Return HitTestMenuButton(ptPx)
        End Function

        ''' <summary>
        ''' 啟動 MenuButton 狀態切換動畫。
        ''' TopBar 這裡直接宣告最終 progress 起訖與 duration，
        ''' 由 Motion layer 建 plan 與 runner。
        ''' TopBar engine 只負責把 motion sample apply 成 lottie progress。
        ''' </summary>
        Private Sub StartMenuButtonMotion(previousOpen As Boolean)
            If _disposed Then Return

            ' Any earlier morph is stopped first, so two runners never write progress at the same
            ' time.
            StopMenuButtonMotion()

            ' Without a loaded animation there is no progress to drive. The fallback chrome
            ' reflects the state on the next repaint.
            If Not _menuButtonPainter.IsLottieLoaded Then Return

            ' Seeds progress from the old state so the morph starts from the right icon the first
            ' time.
            If Not _menuButtonPainter.IsMenuLottieStateInitialized Then
                _menuButtonPainter.InitializeMenuLottieState(previousOpen)
            End If

            Dim currentProgress As Single = _menuButtonPainter.CurrentMenuLottieProgress
            ' Open maps to 0.5 and closed maps to 0.0.
            Dim targetProgress As Single = TopBarMenuButtonPainter.ResolveMenuLottieTarget(_menuButtonOpen)

            ' Already at the target within 0.0001, for example after an interrupted morph that had
            ' finished, so it snaps without creating a runner.
            If Math.Abs(currentProgress - targetProgress) <= 0.0001F Then
                _menuButtonPainter.SetMenuLottieProgress(targetProgress)
                SafeInvalidate()
                Return
            End If

            ' Receives the real start and end plus the full 0.5 closed-to-open span as the
            ' reference distance. A morph from 0.25 to 0.5 therefore covers half of that span.
            Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateDistanceScaledTransitionPlan(
                DRAVOLIOMotionTokenId.MenuButtonMorph,
                currentProgress,
                targetProgress,
                TopBarMenuButtonPainter.MenuLottieMorphDistance
            )

            ' When the motion system declines to animate, the icon jumps to the target so the
            ' visual still matches _menuButtonOpen.
            If Not plan.ShouldAnimate Then
                _menuButtonPainter.SetMenuLottieProgress(targetProgress)
                SafeInvalidate()
                Return
            End If

            ' The runner calls back into this engine: invalidate on ticks, apply each frame's
            ' value, and finalize on completion.
            _menuButtonMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                "TopBar.MenuButtonMorph",
                plan,
                AddressOf SafeInvalidate,
                AddressOf ApplyMenuButtonMotionFrame,
                AddressOf CompleteMenuButtonMotionFrame
            )

            _menuButtonMotionRunner.Start()
        End Sub

        Private Sub ApplyMenuButtonMotionFrame(frame As DRAVOLIOMotionFrame)
            If _disposed Then Return
            If frame Is Nothing Then Return

            ' The frame value goes through SetMenuLottieProgress, which clamps it to the 0.0–0.5
            ' range.
            _menuButtonPainter.SetMenuLottieProgress(frame.Value)
            SafeInvalidate()
        End Sub

        Private Sub CompleteMenuButtonMotionFrame(frame As DRAVOLIOMotionFrame)
            If _disposed Then Return

            ' Snaps to the target computed from the current open state rather than the last frame
            ' value, so the rest position is exact.
            _menuButtonPainter.SetMenuLottieProgress(TopBarMenuButtonPainter.ResolveMenuLottieTarget(_menuButtonOpen))
            ' Cleared so that StopMenuButtonMotion has nothing to dispose for a finished morph.
            _menuButtonMotionRunner = Nothing
            SafeInvalidate()
        End Sub

        Private Sub StopMenuButtonMotion()
            ' Has no _disposed check, so Dispose can call it to stop the runner.
            If _menuButtonMotionRunner IsNot Nothing Then
                _menuButtonMotionRunner.Dispose()
                _menuButtonMotionRunner = Nothing
            End If
        End Sub

        Private Function HitTestMenuButton(ptPx As SKPoint) As Boolean
            ' An empty rectangle means no frame has been laid out yet, so nothing can be hit.
            If _menuButtonRectPx.IsEmpty Then Return False
            Return _menuButtonRectPx.Contains(ptPx.X, ptPx.Y)
        End Function

        Private Shared Function ResolveMenuButtonRect(barRectPx As SKRect, dpi As Single) As SKRect
            dpi = NormalizeDpi(dpi)

            ' The side is the bar height minus the vertical inset, at least 1 and at most the
            ' DPI-scaled maximum size.
            Dim side As Single = Math.Min(TopBarTokens.MenuButtonMaxSize * dpi, Math.Max(1.0F, barRectPx.Height - TopBarTokens.MenuButtonVerticalInset * dpi))
            Dim x As Single = barRectPx.Left + TopBarTokens.MenuButtonLeftInset * dpi
            ' Centers the square vertically. For example, a bar at top 0 with height 40 and a side
            ' of 28 gives y = (40 − 28) × 0.5 = 6.
            Dim y As Single = barRectPx.Top + (barRectPx.Height - side) * 0.5F

            ' Snapped to half-pixel positions so that the hit area matches the crisp drawn edges.
            Return PixelSnap.SnapRectHalf(New SKRect(x, y, x + side, y + side))
        End Function

        ' =====================================================================
        ' Invalidate（安全包裝）
        ' =====================================================================
        Private Sub SafeInvalidate()
            Try
                ' Exceptions from the host's invalidate are swallowed, so callers such as the
                ' motion runner and pointer handlers are not interrupted by a repaint failure.
                _invalidator?.Invalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, NameOf(SafeInvalidate), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarEngine.vb", 384)
            End Try
        End Sub

        ' =====================================================================
        ' MenuButton painter
        ' =====================================================================
        Private NotInheritable Class TopBarMenuButtonPainter
            Implements IDisposable


            ''' <summary>
            ''' The paints are reused across frames. Per-draw settings such as shader, color and
            ''' width are reassigned before each use.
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

            ''' <summary>
            ''' Round caps and joins give the fallback icon's lines rounded ends.
            ''' </summary>
            Private ReadOnly _icon As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeJoin = SKStrokeJoin.Round
            }

            Private ReadOnly _lottie As New DRAVOLIOLottiePlayer()
            ''' <summary>
            ''' Mirrors _lottie.IsLoaded after each load attempt. It gates every progress write and
            ''' picks Lottie or fallback rendering.
            ''' </summary>
            Private _lottieLoaded As Boolean
            ''' <summary>
            ''' False after each load, so the first Initialize call or first Render places the
            ''' animation at the current open state without animating.
            ''' </summary>
            Private _stateInitialized As Boolean
            Private _currentProgress As Single = 0.0F

            Friend Const MenuLottieClosedProgress As Single = 0.0F
            ''' <summary>
            ''' Only the first half of the animation's timeline is used: 0.0 is the closed icon and
            ''' 0.5 is the open icon.
            ''' </summary>
            Friend Const MenuLottieOpenProgress As Single = 0.5F
            ''' <summary>
            ''' Equal to the distance between the closed and open progress; the engine passes it to
            ''' the motion plan as the reference distance.
            ''' </summary>
            Friend Const MenuLottieMorphDistance As Single = 0.5F
            Private Shared ReadOnly _buttonContract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(GlyphButton))
            Private _disposed As Boolean

            Friend Sub TryLoadMenuLottieFromResource(asm As Assembly, resourceName As String)
                If _disposed Then Return
                ' A missing assembly or a blank name leaves the current animation and flags
                ' unchanged.
                If asm Is Nothing Then Return
                If String.IsNullOrWhiteSpace(resourceName) Then Return

                Try
                    _lottie.LoadFromEmbeddedResource(asm, resourceName)
                    _lottieLoaded = _lottie.IsLoaded

                    _stateInitialized = False
                    ' A new animation starts in the closed position until
                    ' InitializeMenuLottieState or a morph moves it.
                    _currentProgress = MenuLottieClosedProgress
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, NameOf(TryLoadMenuLottieFromResource), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarEngine.vb", 451)
                    ' On failure the painter marks itself unloaded, so Render switches to the
                    ' chrome fallback.
                    _lottieLoaded = False
                    _stateInitialized = False
                End Try
            End Sub

            Friend ReadOnly Property IsLottieLoaded As Boolean
                Get
                    Return _lottieLoaded
                End Get
            End Property

            Friend ReadOnly Property IsMenuLottieStateInitialized As Boolean
                Get
                    Return _stateInitialized
                End Get
            End Property

            Friend ReadOnly Property CurrentMenuLottieProgress As Single
                Get
                    Return _currentProgress
                End Get
            End Property

            Friend Shared Function ResolveMenuLottieTarget(isOpen As Boolean) As Single
                Return If(isOpen, MenuLottieOpenProgress, MenuLottieClosedProgress)
            End Function

            Friend Sub InitializeMenuLottieState(isOpen As Boolean)
                If _disposed Then Return
                If Not _lottieLoaded Then Return
                ' Runs once per load. Later changes go through the motion runner or
                ' SetMenuLottieProgress.
                If _stateInitialized Then Return

                _stateInitialized = True
                SetMenuLottieProgress(ResolveMenuLottieTarget(isOpen))
            End Sub

            Friend Sub SetMenuLottieProgress(progress As Single)
                If _disposed Then Return
                If Not _lottieLoaded Then Return

                ' Non-finite input becomes closed, and the rest is clamped to 0.0–0.5. For
                ' example, 0.7 becomes 0.5, −0.1 becomes 0.0, and NaN becomes 0.0.
                If Single.IsNaN(progress) OrElse Single.IsInfinity(progress) Then progress = MenuLottieClosedProgress
                If progress < MenuLottieClosedProgress Then progress = MenuLottieClosedProgress
                If progress > MenuLottieOpenProgress Then progress = MenuLottieOpenProgress

                _currentProgress = progress
                ' The stored progress is also what StartMenuButtonMotion reads as the morph's
                ' starting point.
                _lottie.SeekNormalized(_currentProgress)
            End Sub
            ''' <summary>
            ''' 附著在 TopBar 上的 MenuButton 繪製器。
            ''' Open / Closed 使用單一 Lottie 媒體，只用 progress 區間 0.0~0.5 表示兩段圖示。
            ''' 未載入 Lottie 時，Normal / Hover / Pressed 視覺使用 chrome fallback。
            ''' </summary>
            Friend Sub Render(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            dpi As Single,
            boundsPx As SKRect,
            isHovered As Boolean,
            isPressed As Boolean,
            isOpen As Boolean,
            isEnabled As Boolean)

                If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
                If boundsPx.IsEmpty OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

                dpi = NormalizeDpi(dpi)

                ' Snapped again so the drawing aligns even when callers pass unsnapped bounds.
                Dim r As SKRect = PixelSnap.SnapRectHalf(boundsPx)
                Dim radius As Single = PixelSnap.SafeRadius(TopBarTokens.MenuButtonRadius * dpi)

                ' When an animation is loaded, the hover, pressed and open inputs are not drawn.
                ' Only the animation's own progress shows the state.
                If _lottieLoaded Then
                    RenderLottie(canvas, r, dpi, isOpen)
                    Return
                End If

                DrawButtonChrome(canvas, ctx, dpi, r, radius, isHovered, isPressed, isOpen, isEnabled)
                DrawFallbackHamburger(canvas, ctx, dpi, r, isEnabled)
            End Sub

            ''' <summary>
            ''' Lottie progress 0.0~0.5 是 Icon 播放進度。
            ''' progress 0.25 等於播放到一半，不是兩段圖示。
            ''' 這裡只播放 Lottie 本體，不疊 fallback hamburger icon。
            ''' </summary>
            Private Sub RenderLottie(canvas As SKCanvas, boundsPx As SKRect, dpi As Single, isOpen As Boolean)
                ' On the first frame after a load, this places the animation at the current open
                ' state.
                InitializeMenuLottieState(isOpen)

                ' Save and Restore in Finally keep the rounded clip from leaking into later
                ' drawing, even if the animation render throws.
                canvas.Save()

                Try
                    ' Lottie 資源常帶有白色整框 / 白色底圓，不能直接播放。
                    ' 這裡在 TopBar composite 層先把 Button 外框 clip 回圓角 rect，
                    ' 確保圖標只呈現在 Button 的圓內圖形，不帶白色大扇形。
                    Using clip As New SKRoundRect()
                    dpi = NormalizeDpi(dpi)
                    Dim radius As Single = PixelSnap.SafeRadius(TopBarTokens.MenuButtonRadius * dpi)
                    clip.SetRectRadii(
                    boundsPx,
                    {New SKPoint(radius, radius),
                     New SKPoint(radius, radius),
                     New SKPoint(radius, radius),
                     New SKPoint(radius, radius)}
                    )
                    ' The clip is not antialiased (the last argument is False), so its edge
                    ' follows the pixel-snapped bounds.
                    canvas.ClipRoundRect(clip, SKClipOperation.Intersect, False)

                    _lottie.Render(canvas, boundsPx)
                    End Using
                Finally
                    canvas.Restore()
                End Try
            End Sub


            Private Sub DrawButtonChrome(
    canvas As SKCanvas,
    ctx As JalriRexContext,
    dpi As Single,
    r As SKRect,
    radius As Single,
    isHovered As Boolean,
    isPressed As Boolean,
    isOpen As Boolean,
    isEnabled As Boolean)

                ' Without a theme or a menu family there are no colors, so the chrome is skipped
                ' entirely.
                Dim menuTheme As IMASMenuTheme = If(ctx.Theme Is Nothing, Nothing, DRAVOLIOAppThemeContracts.Families(ctx.Theme).Menu)
                If menuTheme Is Nothing Then Return

                Dim itemTokens As DRAVOLIOMenuItemSurfaceTheme = menuTheme.ItemSurface
                Dim interaction As DRAVOLIOVisualInteractionState = DRAVOLIOVisualInteractionState.Normal

                ' Precedence is Disabled, then Pressed, then Open (shown as Pressed), then Hover,
                ' then Normal. An open menu therefore looks pressed even when the pointer is not
                ' over the button.
                If Not isEnabled Then
                    interaction = DRAVOLIOVisualInteractionState.Disabled
                ElseIf isPressed Then
                    interaction = DRAVOLIOVisualInteractionState.Pressed
                ElseIf isOpen Then
                    interaction = DRAVOLIOVisualInteractionState.Pressed
                ElseIf isHovered Then
                    interaction = DRAVOLIOVisualInteractionState.Hover
                End If

                ' The gradient is drawn only when at least one end is visible. Its midpoint at
                ' 0.52 is a mix of the top and bottom colors.
                If itemTokens.FillTop.Alpha > 0 OrElse itemTokens.FillBottom.Alpha > 0 Then
                    Using shader = SKShader.CreateLinearGradient(
                        New SKPoint(r.Left, r.Top),
                        New SKPoint(r.Left, r.Bottom),
                        New SKColor() {
                            itemTokens.FillTop,
                            ColorMath.Mix(itemTokens.FillTop, itemTokens.FillBottom, 0.52F),
                            itemTokens.FillBottom
                        },
                        New Single() {0.0F, 0.52F, 1.0F},
                        SKShaderTileMode.Clamp)

                        _fill.Shader = shader
                        ' White color with a shader lets the gradient's colors show through.
                        _fill.Color = SKColors.White
                        _fill.BlendMode = SKBlendMode.SrcOver

                        canvas.DrawRoundRect(r, radius, radius, _fill)
                        ' The shader is detached before the Using disposes it, so the reused paint
                        ' never holds a disposed shader.
                        _fill.Shader = Nothing
                    End Using
                End If

                If itemTokens.Border.Alpha > 0 Then
                    _stroke.Shader = Nothing
                    _stroke.Color = itemTokens.Border
                    ' At least 1 px. For example, DPI 2 gives a width of 2, and the rectangle is
                    ' inset by 1 so the stroke stays inside r.
                    _stroke.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)

                    Dim strokeRect As SKRect = PixelSnap.InsetAll(r, _stroke.StrokeWidth * 0.5F)
                    canvas.DrawRoundRect(strokeRect, radius, radius, _stroke)
                End If

                ' Normal state draws no overlay; other states get the overlay resolved from the
                ' GlyphButton contract and the theme.
                If interaction <> DRAVOLIOVisualInteractionState.Normal Then
                    Dim visualState As MelneZaState = ToMelneZaState(interaction)
                    Dim overlay As DRAVOLIOVisualInteractionOverlaySpec = MelneZaResolver.Build(
                    _buttonContract,
                    visualState,
                    ctx.Theme,
                    DRAVOLIOVisualInteractionIntent.Normal
                )

                    If overlay.FillEnabled OrElse overlay.RingEnabled Then
                        DRAVOLIOSurfaceInteractionRing.DrawOverlay(
                        canvas,
                        r,
                        radius,
                        overlay,
                        dpi
                    )
                    End If
                End If

            End Sub

            Private Shared Function ToMelneZaState(state As DRAVOLIOVisualInteractionState) As MelneZaState
                ' Hover becomes Hovered, and Normal or any unlisted value falls back to Enabled.
                Select Case state
                    Case DRAVOLIOVisualInteractionState.Hover
                        Return MelneZaState.Hovered
                    Case DRAVOLIOVisualInteractionState.Pressed
                        Return MelneZaState.Pressed
                    Case DRAVOLIOVisualInteractionState.Selected
                        Return MelneZaState.Selected
                    Case DRAVOLIOVisualInteractionState.Focused
                        Return MelneZaState.Focused
                    Case DRAVOLIOVisualInteractionState.Disabled
                        Return MelneZaState.Disabled
                    Case Else
                        Return MelneZaState.Enabled
                End Select
            End Function

            Private Sub DrawFallbackHamburger(
    canvas As SKCanvas,
    ctx As JalriRexContext,
    dpi As Single,
    r As SKRect,
    isEnabled As Boolean)

                Dim menuTheme As IMASMenuTheme = If(ctx.Theme Is Nothing, Nothing, DRAVOLIOAppThemeContracts.Families(ctx.Theme).Menu)
                If menuTheme Is Nothing Then Return

                Dim itemText As DRAVOLIOMenuItemTextTheme = menuTheme.ItemText
                ' The center is snapped to half pixels so the one-pixel lines render sharply.
                Dim cx As Single = PixelSnap.SnapHalf(r.MidX)
                Dim cy As Single = PixelSnap.SnapHalf(r.MidY)
                Dim halfW As Single = r.Width * TopBarTokens.MenuButtonHamburgerWidthRatio
                ' Both the gap and the stroke have minimums, so the icon stays legible at low DPI.
                Dim gap As Single = Math.Max(TopBarTokens.MenuButtonHamburgerGapMin, TopBarTokens.MenuButtonHamburgerGap * dpi)

                _icon.StrokeWidth = Math.Max(TopBarTokens.MenuButtonHamburgerStrokeMin, TopBarTokens.MenuButtonHamburgerStroke * dpi)
                _icon.Color = If(isEnabled, itemText.Icon, itemText.IconMuted)
                _icon.Shader = Nothing

                ' Three horizontal lines, each 2 × halfW wide, at cy − gap, cy and cy + gap.
                canvas.DrawLine(PixelSnap.SnapHalf(cx - halfW), PixelSnap.SnapHalf(cy - gap), PixelSnap.SnapHalf(cx + halfW), PixelSnap.SnapHalf(cy - gap), _icon)
                canvas.DrawLine(PixelSnap.SnapHalf(cx - halfW), PixelSnap.SnapHalf(cy), PixelSnap.SnapHalf(cx + halfW), PixelSnap.SnapHalf(cy), _icon)
                canvas.DrawLine(PixelSnap.SnapHalf(cx - halfW), PixelSnap.SnapHalf(cy + gap), PixelSnap.SnapHalf(cx + halfW), PixelSnap.SnapHalf(cy + gap), _icon)
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                ' Repeated Dispose calls return early. Each resource has its own Try, so a failure
                ' in one does not skip the others.
                If _disposed Then Return
                _disposed = True

                Try
                    _fill.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarEngine.vb", 690)
                End Try

                Try
                    _stroke.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarEngine.vb", 695)
                End Try

                Try
                    _icon.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarEngine.vb", 700)
                End Try

                Try
                    _lottie.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarEngine.vb", 705)
                End Try
            End Sub

        End Class

        ' =====================================================================
        ' Dispose
        ' =====================================================================
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' Stops the runner before _disposed is set. After that, any late frame callbacks
            ' return early because they check _disposed.
            StopMenuButtonMotion()
            _disposed = True

            Try
                ' Each owned painter is disposed in its own Try, so one failure does not block the
                ' other.
                _menuButtonPainter.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarEngine.vb", 396)
            End Try

            Try
                _painter.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarEngine.vb", 401)
            End Try
        End Sub


    End Class

End Namespace
