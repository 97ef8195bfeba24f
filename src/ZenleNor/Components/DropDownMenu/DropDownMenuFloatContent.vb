' Hosts a cascading drop-down menu as float content. It takes routed pointer and keyboard input
' from a float session, keeps hover and open paths in one shared DropDownMenuState, and has
' DropDownMenuController lay out and hit-test the panels while DropDownMenuRenderer paints them.
' RenderFloat records the surface bounds, and every input handler calls EnsureLayout to rebuild
' layout from those bounds before hit testing, so layout is skipped until RenderFloat or
' HitTestFloat has supplied bounds. Choosing an action item stores its command and asks the
' session to close. The command runs later, from DetachSession, or directly in RequestClose when
' no session is attached.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Diagnostics
Imports ZenleNor.FloatRuntime
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Components.DropDownMenu

    ''' <summary>
    ''' DropDownMenu 자체 FloatContent.
    ''' 소비자는 DRAVOLIODropDownMenu, controller, state, renderer를 몰라야 한다.
    ''' 이 클래스가 FloatRuntime에 붙는 service 내부 구현 엔진이다.
    ''' </summary>
    Friend NotInheritable Class DropDownMenuFloatContent
        Implements IMASFloatContent
        Implements IMASFloatInputPolicy
        Implements IMASFloatRenderableContent
        Implements IMASFloatRoutedInputContent
        Implements IMASFloatPointerMoveChangeAwareContent
        Implements IMASFloatSurfaceSizeContract
        Implements IDisposable

        ''' <summary>
        ''' Used only by ResolveContext when an input handler receives a Nothing context. If the
        ''' provider is missing, throws, or returns Nothing, _fallbackCtx (the constructor's
        ''' context) is used.
        ''' </summary>
        Private ReadOnly _contextProvider As Func(Of JalriRexContext)
        Private ReadOnly _fallbackCtx As JalriRexContext
        Private ReadOnly _model As DRAVOLIODropDownMenuModel
        Private ReadOnly _executeCommand As Action(Of String)
        Private ReadOnly _renderer As DropDownMenuRenderer
        ''' <summary>
        ''' _m is the single state object that this class mutates, the controller lays out and
        ''' hit-tests, and the renderer paints. HoverPath and OpenPath hold one row index per menu
        ''' level, with -1 meaning no row.
        ''' </summary>
        Private ReadOnly _controller As New DropDownMenuController()
        Private ReadOnly _m As New DropDownMenuState()

        Private _session As IMASFloatSession
        ''' <summary>
        ''' Holds the trimmed command id of the chosen action item until CommitPendingCommand runs
        ''' it after close. Dispose clears it, which drops the command.
        ''' </summary>
        Private _pendingCommand As String = String.Empty
        Private _anchorRectPx As SKRect

        ''' <summary>
        ''' Bounds from the last RenderFloat that passed its guards, or seeded by HitTestFloat.
        ''' EnsureLayout relays out against these, and does nothing while they are empty or 1 px or
        ''' smaller.
        ''' </summary>
        Private _lastBoundsPx As SKRect = SKRect.Empty
        ''' <summary>
        ''' Pixel scale from the most recent layout plan. Every controller call for row hit testing,
        ''' bridges, scrolling and visibility reuses it, and the wheel step is scaled by it.
        ''' </summary>
        Private _dpi As Single = 1.0F

        Private _disposed As Boolean
        ''' <summary>
        ''' _closed is cleared again by AttachSession, so it only covers the current session;
        ''' _disposed never resets.
        ''' </summary>
        Private _closed As Boolean

        ''' <summary>
        ''' <paramref name="ctx"/>는 생성 시점 fallback context이다.
        ''' 생성 후 테마가 Dark/Light로 변경되면 <paramref name="contextProvider"/>가 동일 세션의
        ''' 최신 JalriRexContext를 반환해야 하며, controller/renderer는 provider 결과 ctx만 사용한다.
        ''' </summary>
        Friend Sub New(
            ctx As JalriRexContext,
            model As DRAVOLIODropDownMenuModel,
            anchorRectPx As SKRect,
            executeCommand As Action(Of String),
            Optional contextProvider As Func(Of JalriRexContext) = Nothing)

            ' The context, model and command callback are required, while the provider is
            ' optional. The state is marked enabled and open at once, so the menu is live before
            ' any session attaches.
            If ctx Is Nothing Then Throw New ArgumentNullException(NameOf(ctx))
            If model Is Nothing Then Throw New ArgumentNullException(NameOf(model))
            If executeCommand Is Nothing Then Throw New ArgumentNullException(NameOf(executeCommand))

            _fallbackCtx = ctx
            _contextProvider = contextProvider
            _model = model
            _anchorRectPx = anchorRectPx
            _executeCommand = executeCommand

            _renderer = New DropDownMenuRenderer()
            ' Initial scale only; RenderFloat and EnsureLayout replace it with the layout plan's
            ' metric DPI.
            _dpi = PixelSnap.SafeDpi(ctx.Dpi)

            _m.Enabled = True
            _m.IsOpen = True
            _m.Model = _model
            _m.AnchorRectPx = _anchorRectPx
        End Sub

        Friend ReadOnly Property Name As String
            Get
                Return "DropDownMenuFloatContent"
            End Get
        End Property

        ''' <summary>
        ''' Reattaching reopens the content and clears hover and open paths, so the same instance
        ''' can be shown again with no submenu open.
        ''' </summary>
        Friend Sub AttachSession(session As IMASFloatSession) Implements IMASFloatContent.AttachSession
            If session Is Nothing Then Throw New ArgumentNullException(NameOf(session))
            _session = session
            _closed = False
            _m.IsOpen = True
            _m.ResetInteractionState()
        End Sub

        Friend Sub DetachSession() Implements IMASFloatContent.DetachSession
            If _disposed Then
                _session = Nothing
                Return
            End If

            ' Paths are cleared and the state closed before _closed is set and the session
            ' dropped. The pending command runs last, so a RequestClose triggered from inside that
            ' command returns early instead of reaching a detached session.
            CancelInteraction()
            _m.IsOpen = False
            _closed = True
            _session = Nothing
            CommitPendingCommand()
        End Sub

        Private Function MeasureFloatSurface(context As DRAVOLIOSizeContext,
                                             availableSize As SKSize,
                                             intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASFloatSurfaceSizeContract.MeasureFloatSurface
            ' Sizing is delegated to the shared float-surface resolver using the drop-down menu
            ' kind, after normalizing the caller's size intent.
            Return DRAVOLIOFloatSurfaceSizeResolver.ResolveStandardSurface(
                DRAVOLIOFloatSurfaceKind.DropDownMenu,
                context,
                availableSize,
                DRAVOLIOSize.Normalize(intent))
        End Function

        ''' <summary>
        ''' Pointer and keyboard input are routed here, but text input is refused, so TextInputFloat
        ''' and the IME hook only report unhandled.
        ''' </summary>
        Friend ReadOnly Property AcceptsPointerInput As Boolean Implements IMASFloatInputPolicy.AcceptsPointerInput
            Get
                Return True
            End Get
        End Property

        Friend ReadOnly Property AcceptsKeyboardInput As Boolean Implements IMASFloatInputPolicy.AcceptsKeyboardInput
            Get
                Return True
            End Get
        End Property

        Friend ReadOnly Property AcceptsTextInput As Boolean Implements IMASFloatInputPolicy.AcceptsTextInput
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' A press outside the surface both closes the menu and is swallowed. PointerDownFloat
        ''' applies the same outside rule for points inside the surface but outside every panel and
        ''' bridge.
        ''' </summary>
        Friend ReadOnly Property CloseOnOutsidePointer As Boolean Implements IMASFloatInputPolicy.CloseOnOutsidePointer
            Get
                Return True
            End Get
        End Property

        Friend ReadOnly Property SwallowOutsidePointer As Boolean Implements IMASFloatInputPolicy.SwallowOutsidePointer
            Get
                Return True
            End Get
        End Property

        Friend ReadOnly Property CloseOnEscape As Boolean Implements IMASFloatInputPolicy.CloseOnEscape
            Get
                Return True
            End Get
        End Property

        Friend Sub RenderFloat(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect) Implements IMASFloatRenderableContent.RenderFloat
            ' Painting stops once closed or disposed and needs a model with a root. Bounds must be
            ' larger than 1 px in each direction.
            If _disposed OrElse _closed Then Return
            If canvas Is Nothing OrElse ctx Is Nothing OrElse _model Is Nothing OrElse _model.Root Is Nothing Then Return
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

            ' Saved so later input events can rebuild the same layout through EnsureLayout without
            ' a canvas.
            _lastBoundsPx = boundsPx

            ' The plan is built here only to read its metric DPI. Rendering uses the ctx passed
            ' in, not ResolveContext.
            Dim planResult As DropDownMenuLayoutPlan = DropDownMenuLayoutPlan.Create(
                ctx,
                boundsPx,
                DRAVOLIOSize.Default)

            _dpi = PixelSnap.SafeDpi(planResult.MetricDpi)
            _m.AnchorRectPx = _anchorRectPx

            NormalizePaths()
            ' Layout is refreshed into _m right before painting, so the renderer always draws
            ' rectangles matching the current paths and DPI.
            _controller.UpdateLayout(_m, boundsPx, _dpi)
            _renderer.Render(canvas, ctx, _dpi, _m)
        End Sub

        ' ══════════════════════════════════════════════════════════════════════
        '  Pointer move — visual change 감지 지원
        '
        '  PointerMoveFloatVisualChanged()는 hover/open path가 실제로
        '  변경되었을 때 true를 반환한다.
        '
        '  - row hover/open path 변경 → true (repaint)
        ' ══════════════════════════════════════════════════════════════════════

        Friend Function HitTestFloat(ctx As JalriRexContext, boundsPx As SKRect, ptPx As SKPoint) As Boolean Implements IMASFloatRoutedInputContent.HitTestFloat
            ' Only points inside the surface bounds can hit, and then only if they fall on a drawn
            ' panel or a submenu bridge.
            If _disposed OrElse _closed Then Return False
            If Not _m.IsOpen Then Return False
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 0.0F OrElse boundsPx.Height <= 0.0F Then Return False
            If Not boundsPx.Contains(ptPx.X, ptPx.Y) Then Return False

            ' If no render has recorded bounds yet, the hit-test bounds are adopted so
            ' EnsureLayout has something to lay out against.
            If _lastBoundsPx.IsEmpty OrElse _lastBoundsPx.Width <= 1.0F OrElse _lastBoundsPx.Height <= 1.0F Then
                _lastBoundsPx = boundsPx
            End If

            EnsureLayout(ctx)

            ' Bridges count as hits, so the pointer crossing the gap between a parent row and its
            ' child panel still belongs to this content.
            If _m.HitTestAnyPanel(ptPx) Then Return True
            If _controller.IsPointInsideAnySubMenuBridge(_m, ptPx, _dpi) Then Return True
            Return False
        End Function

        Friend Sub PointerMoveFloat(ctx As JalriRexContext, ptPx As SKPoint) Implements IMASFloatRoutedInputContent.PointerMoveFloat
            ' FloatRuntime 기본 경로는 PointerMoveFloatVisualChanged를 사용한다.
            ' 인터페이스 계약을 유지하기 위해 단순 호출 래퍼로 둔다.
            PointerMoveFloatVisualChanged(ctx, ptPx)
        End Sub

        ''' <summary>
        ''' visual change 감지용 pointer move.
        ''' HoverPath 또는 OpenPath가 실제로 변경되면 True를 반환한다.
        ''' </summary>
        Friend Function PointerMoveFloatVisualChanged(ctx As JalriRexContext, ptPx As SKPoint) As Boolean Implements IMASFloatPointerMoveChangeAwareContent.PointerMoveFloatVisualChanged
            If _disposed OrElse _closed Then Return False
            If Not _m.IsOpen Then Return False

            ' 변경 전 hover/open path 스냅샷
            Dim beforeHoverPath As Integer() = _m.HoverPath.ToArray()
            Dim beforeOpenPath As Integer() = _m.OpenPath.ToArray()

            EnsureLayout(ctx)
            NormalizePaths()

            ' A non-negative result is a panel level, -2 is handled below without touching the
            ' paths, and any other negative value clears both paths.
            Dim hitLevel As Integer = _controller.HitTestLevelOrBridge(_m, ptPx, _dpi)

            If hitLevel >= 0 Then
                HandlePanelMove(hitLevel, ptPx)

                ' For example, hover [0] becoming [0, 3] changes the count, so True is returned
                ' and a repaint is requested.
                Return Not PathsEqual(beforeHoverPath, _m.HoverPath) _
                    OrElse Not PathsEqual(beforeOpenPath, _m.OpenPath)
            End If

            If hitLevel = -2 Then
                ' MENU_LASTROW_GAP hover 보호:
                ' 아래 열린 컨테이너는 gap/근접 영역을 보호해야 하므로
                ' 여기서 즉시 닫으면 안 된다. 마지막 행은 ParentAnchor로 pinned 되어 있으므로
                ' 열린 컨테이너를 parent의 해당 row에 묶어 유지한다.
                Return False
            End If

            ' bridge/outside: hover reset
            _m.HoverPath.Clear()
            _m.OpenPath.Clear()

            Return Not PathsEqual(beforeHoverPath, _m.HoverPath) _
                OrElse Not PathsEqual(beforeOpenPath, _m.OpenPath)
        End Function

        Friend Function PointerDownFloat(ctx As JalriRexContext, ptPx As SKPoint, button As MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerDownFloat
            ' Once closed or disposed, presses are still reported handled, so they do not fall
            ' through to what lies beneath.
            If _disposed OrElse _closed Then Return True
            If Not _m.IsOpen Then Return True

            EnsureLayout(ctx)
            NormalizePaths()

            Dim inPanel As Boolean = _m.HitTestAnyPanel(ptPx)
            Dim inBridge As Boolean = _controller.IsPointInsideAnySubMenuBridge(_m, ptPx, _dpi)

            ' A press on neither a panel nor a bridge closes the menu with the outside-pointer
            ' reason and is consumed.
            If Not inPanel AndAlso Not inBridge Then
                RequestClose(DRAVOLIOFloatCloseReason.OutsidePointer)
                Return True
            End If

            ' Non-left buttons inside the menu are consumed without selecting anything.
            If button <> MouseButtons.Left Then Return True

            Dim levelHit As Integer = _controller.HitTestLevel(_m, ptPx)
            If levelHit < 0 Then Return True

            ' The row is found within the hit level; presses on padding, missing nodes or disabled
            ' rows fall out below as handled no-ops.
            Dim rowIndex As Integer = _controller.HitTestRowAtLevel(_m, levelHit, ptPx, _dpi)
            If levelHit < 0 OrElse levelHit >= _m.LevelRows.Count Then Return True

            Dim rows As List(Of DRAVOLIODropDownMenuNode) = _m.LevelRows(levelHit)
            If rows Is Nothing OrElse rowIndex < 0 OrElse rowIndex >= rows.Count Then Return True

            Dim node As DRAVOLIODropDownMenuNode = rows(rowIndex)
            If node Is Nothing Then Return True
            If Not node.Enabled Then Return True

            ' The path is padded with -1 up to this level, then cut after it. For example,
            ' HoverPath [1] with levelHit 2 becomes [1, -1, rowIndex].
            EnsureListSize(_m.HoverPath, levelHit + 1, -1)
            _m.HoverPath(levelHit) = rowIndex
            TrimList(_m.HoverPath, levelHit + 1)

            ' Action items act on press rather than release; the command is queued and the menu
            ' closed in one step.
            If node.Kind = DRAVOLIODropDownMenuNodeKind.ActionItem Then
                FireCommandAndClose(node.CommandId)
                Return True
            End If

            If node.Kind = DRAVOLIODropDownMenuNodeKind.SubMenu Then
                OpenSubMenuAt(levelHit, rowIndex)
                Return True
            End If

            Return True
        End Function

        Friend Function PointerUpFloat(ctx As JalriRexContext, ptPx As SKPoint, button As MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerUpFloat
            If _disposed OrElse _closed Then Return True
            If Not _m.IsOpen Then Return True

            EnsureLayout(ctx)

            ' Selection happens entirely on pointer down. Pointer up only refreshes layout and is
            ' always reported handled.
            Dim inPanel As Boolean = _m.HitTestAnyPanel(ptPx)
            Dim inBridge As Boolean = _controller.IsPointInsideAnySubMenuBridge(_m, ptPx, _dpi)

            If Not inPanel Then
            End If

            Return True
        End Function


        Friend Function PointerWheelFloat(ctx As JalriRexContext, ptPx As SKPoint, delta As Integer) As Boolean Implements IMASFloatRoutedInputContent.PointerWheelFloat
            If _disposed OrElse _closed Then Return True
            If Not _m.IsOpen Then Return True

            EnsureLayout(ctx)

            ' Wheel input over a panel scrolls only that level and is always consumed, even when
            ' the step rounds to nothing.
            Dim levelHit As Integer = _controller.HitTestLevel(_m, ptPx)
            If levelHit >= 0 Then
                ' Rows are at least 12 px. With 24 px rows, delta 120 gives 1 notch and rawDelta
                ' -72 (three rows), while delta -240 gives +144.
                Dim rowHeight As Single = Math.Max(12.0F, Values.MenuTokens.DropDownRowHeight * _dpi)
                Dim wheelNotches As Single = If(delta = 0, 0.0F, CSng(delta) / 120.0F)
                Dim rawDelta As Single = -(wheelNotches * rowHeight * 3.0F)

                If Math.Abs(rawDelta) > 0.01F Then
                    _controller.ScrollLevel(_m, levelHit, rawDelta, _dpi)
                End If

                Return True
            End If

            ' Over a bridge the wheel is consumed without scrolling; elsewhere it is reported
            ' unhandled.
            If _controller.IsPointInsideAnySubMenuBridge(_m, ptPx, _dpi) Then Return True
            Return False
        End Function

        Friend Function KeyDownFloat(ctx As JalriRexContext, keyCode As Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyDownFloat
            If _disposed OrElse _closed Then Return False
            If Not _m.IsOpen Then Return False

            EnsureLayout(ctx)

            ' Navigation keys are always reported handled. Left is handled only if a submenu was
            ' actually closed, and Enter or Space reports whatever InvokeHovered decided.
            Select Case keyCode
                Case Keys.Escape
                    RequestClose(DRAVOLIOFloatCloseReason.EscapeKey)
                    Return True
                Case Keys.Down
                    MoveHover(+1)
                    Return True
                Case Keys.Up
                    MoveHover(-1)
                    Return True
                Case Keys.Home
                    MoveHoverToBoundary(True)
                    Return True
                Case Keys.End
                    MoveHoverToBoundary(False)
                    Return True
                Case Keys.Right
                    OpenHoveredSubMenu()
                    Return True
                Case Keys.Left
                    Return CloseCurrentSubMenu()
                Case Keys.Enter, Keys.Space
                    Return InvokeHovered()
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Key-up, text and IME messages are never handled here and always return False.
        ''' </summary>
        Friend Function KeyUpFloat(ctx As JalriRexContext, keyCode As Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyUpFloat
            Return False
        End Function

        Friend Function TextInputFloat(ctx As JalriRexContext, text As String) As Boolean Implements IMASFloatRoutedInputContent.TextInputFloat
            Return False
        End Function

        Friend Function Win32ImeMessageFloat(ctx As JalriRexContext, hwnd As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean Implements IMASFloatRoutedInputContent.Win32ImeMessageFloat
            Return False
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  Layout
        ' ══════════════════════════════════════════════════════════════════════

        Private Sub EnsureLayout(ctx As JalriRexContext)
            ' Recomputes DPI and controller layout from the stored bounds. A Nothing ctx is
            ' replaced via ResolveContext, and the method does nothing until real bounds exist.
            If _disposed OrElse _closed Then Return

            If ctx Is Nothing Then
                ctx = ResolveContext()
            End If

            If ctx Is Nothing Then Return
            If _lastBoundsPx.IsEmpty OrElse _lastBoundsPx.Width <= 1.0F OrElse _lastBoundsPx.Height <= 1.0F Then Return

            Dim layoutPlan As DropDownMenuLayoutPlan = DropDownMenuLayoutPlan.Create(
                ctx,
                _lastBoundsPx,
                DRAVOLIOSize.Default)

            _dpi = PixelSnap.SafeDpi(layoutPlan.MetricDpi)
            _m.AnchorRectPx = _anchorRectPx

            _controller.UpdateLayout(_m, _lastBoundsPx, _dpi)
        End Sub

        ''' <summary>
        ''' Provider exceptions are swallowed as recoverable, so a failing provider degrades to the
        ''' construction-time context rather than breaking input handling.
        ''' </summary>
        Private Function ResolveContext() As JalriRexContext
            If _contextProvider IsNot Nothing Then
                Try
                    Dim ctx As JalriRexContext = _contextProvider.Invoke()
                    If ctx IsNot Nothing Then Return ctx
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
                End Try
            End If

            Return _fallbackCtx
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  Interaction helpers
        ' ══════════════════════════════════════════════════════════════════════

        Private Sub CancelInteraction()
            ' After dispose the state is left untouched.
            If _disposed Then Return
            _m.ResetInteractionState()
        End Sub

        ''' <summary>
        ''' The hovered row is recorded at the hit level, and all deeper hover entries are dropped.
        ''' </summary>
        Private Sub HandlePanelMove(levelHit As Integer, pt As SKPoint)
            Dim rowIndex As Integer = _controller.HitTestRowAtLevel(_m, levelHit, pt, _dpi)

            EnsureListSize(_m.HoverPath, levelHit + 1, -1)
            _m.HoverPath(levelHit) = rowIndex
            TrimList(_m.HoverPath, levelHit + 1)

            Dim rows As List(Of DRAVOLIODropDownMenuNode) = Nothing
            If levelHit >= 0 AndAlso levelHit < _m.LevelRows.Count Then
                rows = _m.LevelRows(levelHit)
            End If

            Dim node As DRAVOLIODropDownMenuNode = Nothing
            If rows IsNot Nothing AndAlso rowIndex >= 0 AndAlso rowIndex < rows.Count Then
                node = rows(rowIndex)
            End If

            ' Hovering an enabled submenu row opens it immediately; this code applies no delay.
            If node IsNot Nothing AndAlso node.Enabled AndAlso node.Kind = DRAVOLIODropDownMenuNodeKind.SubMenu Then
                OpenSubMenuAt(levelHit, rowIndex)
                Return
            End If

            ' Any other row, or no row, closes submenus at and below this level. For example,
            ' OpenPath [2, 1] with levelHit 1 becomes [2].
            If _m.OpenPath.Count > levelHit Then
                TrimList(_m.OpenPath, levelHit)
            End If
        End Sub

        ''' <summary>
        ''' Keyboard movement always works on the deepest laid-out level, Math.Max(0,
        ''' LevelRows.Count - 1), that is, the innermost open panel.
        ''' </summary>
        Private Sub MoveHover(direction As Integer)
            Dim level As Integer = Math.Max(0, _m.LevelRows.Count - 1)

            If level < 0 OrElse level >= _m.LevelRows.Count Then Return

            Dim rows As List(Of DRAVOLIODropDownMenuNode) = _m.LevelRows(level)
            If rows Is Nothing OrElse rows.Count = 0 Then Return

            EnsureListSize(_m.HoverPath, level + 1, -1)

            Dim current As Integer = _m.HoverPath(level)
            Dim nextIndex As Integer = FindNextAction(rows, current, direction)

            ' Wrapping: with four rows, moving down from row 3 finds nothing, so the search
            ' restarts from -1 and lands on the first selectable row.
            If nextIndex < 0 Then
                nextIndex = If(direction >= 0,
                               FindNextAction(rows, -1, 1),
                               FindNextAction(rows, rows.Count, -1))
            End If

            If nextIndex < 0 Then Return

            _m.HoverPath(level) = nextIndex
            TrimList(_m.HoverPath, level + 1)

            ' Moving the hover closes any submenu opened from this level or deeper.
            If _m.OpenPath.Count > level Then
                TrimList(_m.OpenPath, level)
            End If

            ' The controller scrolls the level if needed so the newly hovered row is shown.
            _controller.EnsureRowVisible(_m, level, nextIndex, _dpi)
        End Sub

        Private Sub MoveHoverToBoundary(first As Boolean)
            ' Home and End pick the first or last enabled non-separator row of the deepest level.
            Dim level As Integer = Math.Max(0, _m.LevelRows.Count - 1)

            If level < 0 OrElse level >= _m.LevelRows.Count Then Return

            Dim rows As List(Of DRAVOLIODropDownMenuNode) = _m.LevelRows(level)
            If rows Is Nothing OrElse rows.Count = 0 Then Return

            Dim targetIndex As Integer = If(first,
                                            FindNextAction(rows, -1, 1),
                                            FindNextAction(rows, rows.Count, -1))

            If targetIndex < 0 Then Return

            EnsureListSize(_m.HoverPath, level + 1, -1)
            _m.HoverPath(level) = targetIndex
            TrimList(_m.HoverPath, level + 1)
            _controller.EnsureRowVisible(_m, level, targetIndex, _dpi)
        End Sub

        ''' <summary>
        ''' Right opens a submenu only when the deepest level's hovered row is an enabled submenu;
        ''' otherwise nothing changes, though the key is still handled.
        ''' </summary>
        Private Sub OpenHoveredSubMenu()
            Dim level As Integer = Math.Max(0, _m.LevelRows.Count - 1)

            If level < 0 OrElse level >= _m.LevelRows.Count Then Return
            If level >= _m.HoverPath.Count Then Return

            Dim rowIndex As Integer = _m.HoverPath(level)
            Dim rows As List(Of DRAVOLIODropDownMenuNode) = _m.LevelRows(level)
            If rows Is Nothing OrElse rowIndex < 0 OrElse rowIndex >= rows.Count Then Return

            Dim node As DRAVOLIODropDownMenuNode = rows(rowIndex)
            If node Is Nothing OrElse Not node.Enabled Then Return
            If node.Kind <> DRAVOLIODropDownMenuNodeKind.SubMenu Then Return

            OpenSubMenuAt(level, rowIndex)
        End Sub

        ''' <summary>
        ''' For example, OpenPath [] with level 1 and idx 4 becomes [-1, 4], then the row is
        ''' scrolled into view.
        ''' </summary>
        Private Sub OpenSubMenuAt(level As Integer, idx As Integer)
            EnsureListSize(_m.OpenPath, level + 1, -1)
            _m.OpenPath(level) = idx
            TrimList(_m.OpenPath, level + 1)
            _controller.EnsureRowVisible(_m, level, idx, _dpi)
        End Sub

        ''' <summary>
        ''' Closes the deepest open submenu. For example, OpenPath [2, 1] becomes [2], and HoverPath
        ''' is cut to two entries; HoverPath always keeps at least its first entry.
        ''' </summary>
        Private Function CloseCurrentSubMenu() As Boolean
            If _m.OpenPath.Count <= 0 Then Return False

            Dim currentLevel As Integer = Math.Max(0, _m.OpenPath.Count - 1)
            TrimList(_m.OpenPath, currentLevel)
            TrimList(_m.HoverPath, Math.Max(1, currentLevel + 1))
            Return True
        End Function

        ''' <summary>
        ''' The row acted on is the hovered row at the deepest level; with nothing hovered there,
        ''' False is returned.
        ''' </summary>
        Private Function InvokeHovered() As Boolean
            Dim level As Integer = Math.Max(0, _m.LevelRows.Count - 1)

            If level < 0 OrElse level >= _m.LevelRows.Count Then Return False
            If level >= _m.HoverPath.Count Then Return False

            Dim rowIndex As Integer = _m.HoverPath(level)
            Dim rows As List(Of DRAVOLIODropDownMenuNode) = _m.LevelRows(level)
            If rows Is Nothing OrElse rowIndex < 0 OrElse rowIndex >= rows.Count Then Return False

            Dim node As DRAVOLIODropDownMenuNode = rows(rowIndex)
            If node Is Nothing Then Return False

            ' A disabled row swallows the key without acting.
            If Not node.Enabled Then Return True

            If node.Kind = DRAVOLIODropDownMenuNodeKind.ActionItem Then
                FireCommandAndClose(node.CommandId)
                Return True
            End If

            If node.Kind = DRAVOLIODropDownMenuNodeKind.SubMenu Then
                OpenSubMenuAt(level, rowIndex)
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Steps from startIndex in the given direction, skipping Nothing, separator and disabled
        ''' rows. For example, with rows [action, separator, disabled, action], start 0 and
        ''' direction +1, the search returns 3, and from 3 it returns -1.
        ''' </summary>
        Private Shared Function FindNextAction(
            rows As List(Of DRAVOLIODropDownMenuNode),
            startIndex As Integer,
            direction As Integer) As Integer

            If rows Is Nothing OrElse rows.Count = 0 Then Return -1
            If direction = 0 Then Return -1

            Dim i As Integer = startIndex

            Do
                i += direction

                If i < 0 OrElse i >= rows.Count Then Return -1

                Dim node As DRAVOLIODropDownMenuNode = rows(i)
                If node Is Nothing Then Continue Do
                If node.Kind = DRAVOLIODropDownMenuNodeKind.Separator Then Continue Do
                If Not node.Enabled Then Continue Do

                Return i
            Loop
        End Function

        ''' <summary>
        ''' A blank or whitespace command id leaves the menu open and queues nothing.
        ''' </summary>
        Private Sub FireCommandAndClose(commandId As String)
            Dim commandKey As String = If(commandId, String.Empty).Trim()
            If commandKey.Length = 0 Then Return

            _pendingCommand = commandKey
            RequestClose(DRAVOLIOFloatCloseReason.Programmatic)
        End Sub

        ''' <summary>
        ''' Ignored once closed. With no session, the content closes itself and runs the command at
        ''' once.
        ''' </summary>
        Private Sub RequestClose(reason As DRAVOLIOFloatCloseReason)
            If _closed Then Return

            Dim s As IMASFloatSession = _session
            If s Is Nothing Then
                _closed = True
                CommitPendingCommand()
                Return
            End If

            ' With a session, the close is only requested here and _closed stays False. The queued
            ' command waits for DetachSession to commit it.
            Try
                s.Close(reason)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The field is cleared before invoking, so a re-entrant call cannot run the same command
        ''' twice. Exceptions from the command are swallowed.
        ''' </summary>
        Private Sub CommitPendingCommand()
            Dim commandKey As String = If(_pendingCommand, String.Empty).Trim()
            _pendingCommand = String.Empty

            If commandKey.Length > 0 Then
                Try
                    _executeCommand(commandKey)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Guards against stale paths: a closed state has its hover and open paths reset before
        ''' layout or hit testing uses them.
        ''' </summary>
        Private Sub NormalizePaths()
            If Not _m.IsOpen Then
                _m.ResetInteractionState()
            End If
        End Sub

        ''' <summary>
        ''' Pads only; it never shrinks a list that is already long enough.
        ''' </summary>
        Private Shared Sub EnsureListSize(list As List(Of Integer), size As Integer, fillValue As Integer)
            If list Is Nothing Then Return
            While list.Count < size
                list.Add(fillValue)
            End While
        End Sub

        ''' <summary>
        ''' Removes entries from the end until at most size remain; a negative size empties the
        ''' list.
        ''' </summary>
        Private Shared Sub TrimList(list As List(Of Integer), size As Integer)
            If list Is Nothing Then Return
            If size < 0 Then size = 0
            While list.Count > size
                list.RemoveAt(list.Count - 1)
            End While
        End Sub

        ''' <summary>
        ''' hover/open path 변경 여부를 내부 상태 단위로 확인한다.
        ''' false를 반환하면 해당 포인터 move가 visual change를 유발한 것으로 간주한다.
        ''' </summary>
        Private Shared Function PathsEqual(before As Integer(), afterPath As List(Of Integer)) As Boolean
            ' A Nothing list on either side counts as empty. Paths differ in count or in any
            ' index, for example [0, 2] against [0, 3].
            Dim afterCount As Integer = If(afterPath Is Nothing, 0, afterPath.Count)
            Dim beforeCount As Integer = If(before Is Nothing, 0, before.Length)

            If beforeCount <> afterCount Then Return False

            For i As Integer = 0 To beforeCount - 1
                If before(i) <> afterPath(i) Then Return False
            Next

            Return True
        End Function

        ' ══════════════════════════════════════════════════════════════════════
        '  Disposal
        ' ══════════════════════════════════════════════════════════════════════

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Dispose is idempotent. Dropping the session and pending command means a later
            ' DetachSession only clears the session and never runs a queued command.
            If _disposed Then Return
            _disposed = True

            _session = Nothing
            _pendingCommand = String.Empty

            Try
                _renderer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try
        End Sub

    End Class

End Namespace
