' Draws a row of overlapping avatar glyphs on a rounded pill surface, adds an extra-count chip
' when there are more avatars than can show, and handles mouse and keyboard selection across them.
' Render builds a layout plan on each paint and caches the avatar rects, chip rect, visible count,
' DPI and right-to-left flag. Hit-testing, arrow-key navigation and popup placement all read those
' cached values, so they follow the last paint rather than the current collection. Activating the
' chip opens a popup through the float runtime of the bound runtime services; the popup lists the
' hidden avatars, and picking one selects it and closes the popup. Collection edits, MaxVisible
' changes, rebinding, disabling, hiding, detaching and disposing each close an open popup first.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.FloatRuntime
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Localization
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components

''' <summary>
''' 头像组。
''' - 面向单一鼠标 + 键盘真实宿主；
''' - 自己负责 selection / hover / pressed 与 overflow popover 外部 FloatHandle 生命周期；
''' - 不把交互态外泄为公共状态机，也不接入数据源；
''' - Float 只传 IMASFloatContent，不跨层打包整组 Avatar 实例。
''' </summary>
Public NotInheritable Class DRAVOLIOAvatarGroup
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant, IMASIntrinsicSizeContract, IMASControlRuntimeServicesConsumer

    ''' <summary>
    ''' Raised by SetSelectedIndexInternal only when the normalized index actually changes, but
    ''' raised unconditionally by RemoveAvatarAt and ClearAvatars, even when the selection did not
    ''' move.
    ''' </summary>
    Public Event SelectedIndexChanged As EventHandler
    ''' <summary>
    ''' Raised on a click released over the avatar that was pressed, on Enter or Space while an
    ''' avatar is selected, and on a pick from the overflow popup; the arguments are empty, so
    ''' handlers read SelectedIndex.
    ''' </summary>
    Public Event AvatarClicked As EventHandler

    ''' <summary>
    ''' Resolved once for the type and passed to the focus policies in WantsKeyboardFocus and
    ''' WantsPointerFocus.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOAvatarGroup))

    ''' <summary>
    ''' Order matters: an avatar's position here is its selection index, its draw slot and its index
    ''' in hover and pressed state.
    ''' </summary>
    Private ReadOnly _avatars As New List(Of DRAVOLIOAvatar)()
    ''' <summary>
    ''' -1 means nothing is selected.
    ''' </summary>
    Private _selectedIndex As Integer = -1
    Private _maxVisible As Integer = AvatarTokens.GroupMaxVisibleDefault
    ''' <summary>
    ''' -1 means no avatar is hovered; set to -1 whenever the pointer is over the overflow chip.
    ''' </summary>
    Private _hoverIndex As Integer = -1
    ''' <summary>
    ''' Avatar index captured on left-button down; a click fires only if the button is released over
    ''' this same index.
    ''' </summary>
    Private _pressedIndex As Integer = -1
    Private _hoverOverflow As Boolean
    Private _pressedOverflow As Boolean
    ''' <summary>
    ''' True while the keyboard cursor rests on the overflow chip instead of on the selected avatar.
    ''' Cleared on avatar choice, removal, clearing, focus loss, Home, and any render that finds no
    ''' overflow.
    ''' </summary>
    Private _keyboardOverflowActive As Boolean
    ''' <summary>
    ''' Pixel rects from the last Render; empty until the first paint, so nothing can be hit before
    ''' then.
    ''' </summary>
    Private _lastAvatarRects() As SKRect = Array.Empty(Of SKRect)()
    Private _lastOverflowRect As SKRect = SKRect.Empty
    ''' <summary>
    ''' Stays 0 until the first paint; ResolveVisibleKeyboardAvatarCount then falls back to
    ''' MaxVisible.
    ''' </summary>
    Private _lastVisibleAvatarCount As Integer
    Private _lastRenderDpi As Single = 1.0F
    ''' <summary>
    ''' Direction used at the last paint, so Left and Right follow what the user sees.
    ''' </summary>
    Private _lastRenderedRtl As Boolean
    Private _runtimeServices As DRAVOLIOControlRuntimeServices
    ''' <summary>
    ''' Handle of the open popup, or Nothing. It is set from Show's return and from OnOpened, and
    ''' cleared by CloseOverflowSafe, OnClosed or a failed Show.
    ''' </summary>
    Private _overflowHandle As DRAVOLIOFloatHandle
    Private _overflowContent As DRAVOLIOAvatarOverflowFloatContent
    ''' <summary>
    ''' Guards Dispose against running twice and stops the OnClosed callback from repainting a
    ''' disposed control.
    ''' </summary>
    Private _disposedLocal As Boolean

    Public Sub New()
    End Sub

    ''' <summary>
    ''' A Nothing sequence yields an empty group. Each entry goes through AddAvatar, so Nothing
    ''' entries are skipped and every add repeats the close, normalize and relayout steps.
    ''' </summary>
    Public Shared Function Create(Optional ByVal avatars As IEnumerable(Of DRAVOLIOAvatar) = Nothing) As DRAVOLIOAvatarGroup
        Dim result As New DRAVOLIOAvatarGroup()
        If avatars IsNot Nothing Then
            For Each avatar As DRAVOLIOAvatar In avatars
                result.AddAvatar(avatar)
            Next
        End If

        Return result
    End Function

    Public ReadOnly Property AvatarCount As Integer
        Get
            Return _avatars.Count
        End Get
    End Property

    Public Property SelectedIndex As Integer
        Get
            Return _selectedIndex
        End Get
        Set(ByVal value As Integer)
            ' Routed through normalization and raises SelectedIndexChanged only if the stored
            ' value changes.
            SetSelectedIndexInternal(value, True)
        End Set
    End Property

    Public Property MaxVisible As Integer
        Get
            Return _maxVisible
        End Get
        Set(ByVal value As Integer)
            ' Compared after normalization, so setting a different raw value with the same
            ' normalized result does nothing.
            Dim normalized As Integer = DRAVOLIOAvatarGroupLayoutPolicy.NormalizeMaxVisible(value)
            If _maxVisible <> normalized Then
                _maxVisible = normalized
                ' The set of hidden avatars depends on the limit, so an open popup would list the
                ' wrong ones.
                CloseOverflowSafe()
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAvatarGroup.MaxVisible")
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Function AddAvatar(ByVal avatar As DRAVOLIOAvatar) As DRAVOLIOAvatarGroup
        ' Nothing is ignored and the group is still returned so chaining continues.
        If avatar Is Nothing Then Return Me

        _avatars.Add(avatar)
        ' Any open popup was built from the old collection, so it is closed.
        CloseOverflowSafe()
        ' Adding can leave selection normalized without raising SelectedIndexChanged, unlike
        ' removal.
        NormalizeSelectionAfterCollectionChange()
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAvatarGroup.AddAvatar")
        InvalidateVisual()
        Return Me
    End Function

    Public Function AddAvatar(ByVal displayName As String,
                              Optional ByVal initials As String = Nothing) As DRAVOLIOAvatarGroup
        Return AddAvatar(DRAVOLIOAvatar.Create(displayName, initials))
    End Function

    Public Function RemoveAvatarAt(ByVal index As Integer) As DRAVOLIOAvatarGroup
        ' An out-of-range index changes nothing and raises no event.
        If index < 0 OrElse index >= _avatars.Count Then
            Return Me
        End If

        _avatars.RemoveAt(index)
        ' Removing an avatar before the selected one moves the index down with it.
        If index < _selectedIndex Then _selectedIndex -= 1
        ' If the selected avatar itself is removed, the index is left as is and now names the
        ' following avatar or lies past the end; NormalizeSelectionAfterCollectionChange then
        ' settles it.
        CloseOverflowSafe()
        NormalizeSelectionAfterCollectionChange()
        ' Hover and pressed indexes could now point at shifted avatars, so pointer state is
        ' dropped.
        ResetPointerState()
        _keyboardOverflowActive = False
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAvatarGroup.RemoveAvatarAt")
        ' Raised even when the selected avatar survived the removal unchanged.
        RaiseSelectedIndexChangedSafe()
        InvalidateVisual()
        Return Me
    End Function

    Public Function ClearAvatars() As DRAVOLIOAvatarGroup
        ' Clearing an empty group is a no-op and raises no event.
        If _avatars.Count = 0 Then Return Me

        _avatars.Clear()
        CloseOverflowSafe()
        ' Set straight to -1; normalization is not needed when nothing is left.
        _selectedIndex = -1
        ResetPointerState()
        _keyboardOverflowActive = False
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAvatarGroup.ClearAvatars")
        RaiseSelectedIndexChangedSafe()
        InvalidateVisual()
        Return Me
    End Function

    ''' <summary>只读访问子实例；自身状态仍由 AvatarGroup 外部 API 管理。</summary>
    Public Function GetAvatar(ByVal index As Integer) As DRAVOLIOAvatar
        ' Out-of-range returns Nothing rather than throwing.
        If index < 0 OrElse index >= _avatars.Count Then Return Nothing
        Return _avatars(index)
    End Function

    Public Function WithSelectedIndex(ByVal index As Integer) As DRAVOLIOAvatarGroup
        ' Uses the property setter, so normalization and the change event apply.
        SelectedIndex = index
        Return Me
    End Function

    Public Function WithMaxVisible(ByVal value As Integer) As DRAVOLIOAvatarGroup
        MaxVisible = value
        Return Me
    End Function

    Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOAvatarGroup
        SetSize(sizeIntent)
        Return Me
    End Function

    Friend Sub BindControlRuntimeServices(ByVal services As DRAVOLIOControlRuntimeServices) Implements IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
        ' Rebinding the same instance keeps an open popup.
        If ReferenceEquals(_runtimeServices, services) Then Return

        ' Must run before the field is replaced, because CloseOverflowSafe resolves the runtime
        ' from _runtimeServices and the old handle belongs to the old runtime.
        CloseOverflowSafe()
        _runtimeServices = services
        InvalidateVisual()
    End Sub

    Friend Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        ' Nothing is cached between measures; every call recomputes from the current count and
        ' MaxVisible.
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext,
                                         ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        ' Ensures a usable context even when the caller passed Nothing.
        Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        ' Desired width depends on avatar count and MaxVisible. Height is GroupDefaultHeightDip
        ' for desired, minimum and maximum alike, so only width flexes, and maximum width is
        ' unbounded. The padding inset matches the one Render subtracts.
        Return DRAVOLIOSizeResolver.FromMeasured(
            New SKSize(DRAVOLIOAvatarGroupLayoutPolicy.MeasureDesiredWidth(_avatars.Count, _maxVisible), AvatarTokens.GroupDefaultHeightDip),
            New SKSize(AvatarTokens.GroupMinWidthDip, AvatarTokens.GroupDefaultHeightDip),
            New SKSize(Single.PositiveInfinity, AvatarTokens.GroupDefaultHeightDip),
            intent,
            resolvedContext,
            True,
            False,
            New DRAVOLIOLayoutInset(AvatarTokens.GroupPaddingHorizontalDip, AvatarTokens.GroupPaddingVerticalDip, AvatarTokens.GroupPaddingHorizontalDip, AvatarTokens.GroupPaddingVerticalDip),
            DRAVOLIOLayoutInset.Empty,
            DRAVOLIOLayoutInset.Empty,
            False)
    End Function

    Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        If context Is Nothing Then
            ' A missing layout context still gets the default size context.
            Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        End If

        Return context.ToSizeContext()
    End Function

    Protected Overrides Sub Render(ByVal canvas As SKCanvas,
                                   ByVal ctx As JalriRexContext,
                                   ByVal pixelBounds As SKRect)
        ' Degenerate bounds skip painting and leave the cached rects from the previous paint in
        ' place for hit-testing.
        If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
            Return
        End If

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        ' Stored so that hit-testing between paints uses the same scale as the cached rects.
        _lastRenderDpi = dpi
        Dim safeBounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
        DrawGroupSurface(canvas, ctx, safeBounds, dpi)

        ' Padding is in dips and is scaled to pixels; with 8 dip padding at DPI 2, content starts
        ' 16 px inside each side.
        Dim content As New SKRect(
            safeBounds.Left + AvatarTokens.GroupPaddingHorizontalDip * dpi,
            safeBounds.Top + AvatarTokens.GroupPaddingVerticalDip * dpi,
            safeBounds.Right - AvatarTokens.GroupPaddingHorizontalDip * dpi,
            safeBounds.Bottom - AvatarTokens.GroupPaddingVerticalDip * dpi)
        DrawAvatars(canvas, ctx, content, dpi)
    End Sub

    Private Sub DrawGroupSurface(ByVal canvas As SKCanvas,
                                 ByVal ctx As JalriRexContext,
                                 ByVal bounds As SKRect,
                                 ByVal dpi As Single)
        ' Half the height gives a pill; the floor of 1 keeps the radius positive for very short
        ' bounds.
        Dim radius As Single = Math.Max(1.0F, bounds.Height / 2.0F)

        Using fill As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = ResolveSurfaceColor(ctx).WithAlpha(If(Enabled, AvatarTokens.SurfaceAlpha, AvatarTokens.DisabledAlpha))
        }
            canvas.DrawRoundRect(bounds, radius, radius, fill)
        End Using
    End Sub

    Private Sub DrawAvatars(ByVal canvas As SKCanvas,
                            ByVal ctx As JalriRexContext,
                            ByVal content As SKRect,
                            ByVal dpi As Single)
        ' Read from the current localization on every paint and recorded for the arrow-key mapping
        ' in OnKeyDown.
        Dim rtl As Boolean = ResolveRightToLeft()
        _lastRenderedRtl = rtl
        Dim plan As DRAVOLIOAvatarGroupLayoutPlan = DRAVOLIOAvatarGroupLayoutPolicy.BuildLayoutPlan(content, _avatars.Count, _maxVisible, dpi, rtl)
        ' Clamped so the loop never indexes past the real avatar list.
        Dim visibleCount As Integer = Math.Min(plan.VisibleAvatarCount, _avatars.Count)

        ' The active avatar (hovered, pressed or keyboard-focused, as the policy decides) is
        ' skipped in the loop and drawn after the chip, so it sits on top of its overlapping
        ' neighbours and the chip.
        Dim topLayerIndex As Integer = ResolveActiveTopLayerIndex(visibleCount)
        For i As Integer = 0 To visibleCount - 1
            If i = topLayerIndex Then Continue For
            DrawAvatarItem(canvas, ctx, plan.AvatarRects(i), dpi, i)
        Next

        If plan.HasOverflow Then
            ' The chip looks hovered either under the mouse or when the keyboard cursor is on it.
            DrawExtraCount(canvas, ctx, plan.OverflowRect, plan.HiddenAvatarCount, dpi, _hoverOverflow OrElse IsKeyboardOverflowActive(), _pressedOverflow)
        Else
            ' Without a chip the keyboard cursor cannot stay on it.
            _keyboardOverflowActive = False
        End If

        If topLayerIndex >= 0 Then
            DrawAvatarItem(canvas, ctx, plan.AvatarRects(topLayerIndex), dpi, topLayerIndex)
        End If

        ' Cached after drawing; every hit test, keyboard step and popup placement until the next
        ' paint reads these.
        _lastAvatarRects = plan.AvatarRects
        _lastOverflowRect = If(plan.HasOverflow, plan.OverflowRect, SKRect.Empty)
        _lastVisibleAvatarCount = visibleCount
    End Sub

    Private Sub DrawAvatarItem(ByVal canvas As SKCanvas,
                               ByVal ctx As JalriRexContext,
                               ByVal bounds As SKRect,
                               ByVal dpi As Single,
                               ByVal index As Integer)
        ' Guards against a plan index that no longer matches the list.
        If index < 0 OrElse index >= _avatars.Count Then Return

        Dim item As DRAVOLIOAvatar = _avatars(index)
        ' The focus highlight shows only while the host has keyboard focus, and reuses the hover
        ' flag of the glyph.
        Dim focused As Boolean = HasKeyboardFocus AndAlso index = _selectedIndex
        item.RenderAvatarGlyph(canvas, ctx, bounds, False, index = _hoverIndex OrElse focused, index = _pressedIndex)
    End Sub

    Private Function ResolveActiveTopLayerIndex(ByVal visibleCount As Integer) As Integer
        ' The selection counts for top-layer choice only while focused.
        Dim keyboardIndex As Integer = If(HasKeyboardFocus, _selectedIndex, -1)
        Return DRAVOLIOAvatarGroupLayoutPolicy.ResolvePreferredPointerTopLayerIndex(_hoverIndex, _pressedIndex, keyboardIndex, visibleCount)
    End Function

    Private Sub DrawExtraCount(ByVal canvas As SKCanvas,
                               ByVal ctx As JalriRexContext,
                               ByVal bounds As SKRect,
                               ByVal count As Integer,
                               ByVal dpi As Single,
                               ByVal hovered As Boolean,
                               ByVal pressed As Boolean)
        Dim plate As SKRect = PixelSnap.SnapRect(bounds, dpi)
        Dim radius As Single = Math.Max(1.0F, Math.Min(plate.Width, plate.Height) / 2.0F)
        ' Base alpha 96, pressed 160, hovered 134; the Math.Min caps never take effect since both
        ' sums stay under 255. When disabled, AvatarTokens.DisabledAlpha replaces all of these.
        Dim alpha As Byte = 96
        If pressed Then
            alpha = CByte(Math.Min(255, 96 + 64))
        ElseIf hovered Then
            alpha = CByte(Math.Min(255, 96 + 38))
        End If

        Using fill As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = ResolveAccentColor(ctx).WithAlpha(If(Enabled, alpha, AvatarTokens.DisabledAlpha))
        }
            canvas.DrawOval(plate, fill)
        End Using

        ' The ring is at least 1 px wide so it stays visible at low DPI.
        Using line As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, AvatarTokens.RingStrokeDip * dpi),
            .Color = ResolveSurfaceColor(ctx).WithAlpha(AvatarTokens.RingAlpha)
        }
            canvas.DrawOval(plate, line)
        End Using

        ' The label comes from ResolveOverflowText with the hidden count and is centered in the
        ' snapped plate.
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx,
                                                    DRAVOLIOAvatarGroupLayoutPolicy.ResolveOverflowText(count),
                                                    plate,
                                                    dpi,
                                                    DRAVOLIOTypography.DRAVOLIOTextStyle.Caption,
                                                    ResolveTextColor(ctx).WithAlpha(If(Enabled, AvatarTokens.TextAlpha, AvatarTokens.DisabledAlpha)),
                                                    TypographyTextPrimitives.TextAlign.Center,
                                                    False,
                                                    Nothing,
                                                    0.6F,
                                                    CByte(18),
                                                    CByte(0),
                                                    0.75F,
                                                    Nothing,
                                                    Nothing)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint)
        ' Both tests use the cached geometry from the last paint.
        Dim hoverIndex As Integer = HitIndex(ptPx)
        Dim hoverOverflow As Boolean = HitOverflow(ptPx)
        ' Nothing changed, so no repaint.
        If hoverIndex = _hoverIndex AndAlso hoverOverflow = _hoverOverflow Then Return

        ' The chip wins: when the point is over the chip, avatar hover is cleared even if an
        ' avatar rect also contains it.
        _hoverIndex = If(hoverOverflow, -1, hoverIndex)
        _hoverOverflow = hoverOverflow
        InvalidateVisual()
    End Sub

    Protected Overrides Function OnMouseDown(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
        ' Only the left button is handled; others are left unconsumed.
        If button <> CInt(MouseButtons.Left) Then Return False

        ' Pressing the chip also moves the keyboard cursor onto it and clears avatar press state.
        If HitOverflow(ptPx) Then
            _pressedIndex = -1
            _hoverIndex = -1
            _pressedOverflow = True
            _hoverOverflow = True
            _keyboardOverflowActive = True
            InvalidateVisual()
            Return True
        End If

        ' A press on empty space records -1 and returns False, so the event is not consumed.
        Dim index As Integer = HitIndex(ptPx)
        _pressedIndex = index
        _hoverIndex = index
        _keyboardOverflowActive = False
        _pressedOverflow = False
        _hoverOverflow = False
        InvalidateVisual()
        Return index >= 0
    End Function

    Protected Overrides Function OnMouseUp(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
        If button <> CInt(MouseButtons.Left) Then Return False

        ' Snapshots the press state, then clears it before deciding what the release means.
        Dim wasPressedOverflow As Boolean = _pressedOverflow
        Dim pressedIndex As Integer = _pressedIndex
        _pressedIndex = -1
        _pressedOverflow = False
        Dim overflow As Boolean = HitOverflow(ptPx)
        ' A press that began on the chip toggles the popup only if released over the chip;
        ' releasing elsewhere cancels, but the event is still consumed.
        If wasPressedOverflow Then
            _hoverOverflow = overflow
            If overflow Then ToggleOverflowPopover(ctx)
            InvalidateVisual()
            Return True
        End If

        Dim index As Integer = HitIndex(ptPx)
        ' A click fires only when the release lands on the same avatar that was pressed, so
        ' dragging off cancels it; the count check catches avatars removed mid-press.
        If pressedIndex >= 0 AndAlso pressedIndex = index AndAlso pressedIndex < _avatars.Count Then
            InvokeAvatarAtIndex(pressedIndex)
            InvalidateVisual()
            Return True
        End If

        InvalidateVisual()
        ' Consumed when either the press or the release involved an avatar.
        Return pressedIndex >= 0 OrElse index >= 0
    End Function

    Protected Overrides Sub OnMouseLeave(ByVal ctx As JalriRexContext)
        ' Repaints only when there is pointer state to clear; the keyboard chip flag is kept.
        If _hoverIndex <> -1 OrElse _pressedIndex <> -1 OrElse _hoverOverflow OrElse _pressedOverflow Then
            ResetPointerState()
            InvalidateVisual()
        End If
    End Sub

    Protected Overrides Sub OnMouseCancel(ByVal ctx As JalriRexContext)
        ResetPointerState()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Losing focus also drops the keyboard cursor from the chip.
    ''' </summary>
    Protected Overrides Sub OnHostLostFocus(ByVal ctx As JalriRexContext)
        ResetPointerState()
        _keyboardOverflowActive = False
        InvalidateVisual()
    End Sub

    Protected Overrides Function OnKeyDown(ByVal ctx As JalriRexContext, ByVal keyCode As Keys) As Boolean
        Select Case keyCode
            Case Keys.Left
                ' In right-to-left layouts Left moves to the next index (+1) and Right to the
                ' previous, matching visual order.
                MoveKeyboardFocus(If(_lastRenderedRtl, 1, -1))
                Return True
            Case Keys.Right
                MoveKeyboardFocus(If(_lastRenderedRtl, -1, 1))
                Return True
            Case Keys.Home
                MoveKeyboardFocusToStart()
                Return True
            Case Keys.End
                MoveKeyboardFocusToEnd()
                Return True
            Case Keys.Enter, Keys.Space
                ' On the chip, Enter or Space toggles the popup; on an avatar, it raises
                ' AvatarClicked without changing selection; with no selection it does nothing but
                ' is still consumed.
                If _keyboardOverflowActive Then
                    ToggleOverflowPopover(ctx)
                ElseIf _selectedIndex >= 0 Then
                    RaiseAvatarClickedSafe()
                End If
                Return True
            Case Keys.Escape
                ' Consumed even when no popup is open.
                CloseOverflowSafe()
                Return True
            Case Else
                ' Other keys are left for the host.
                Return False
        End Select
    End Function

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Visible, Enabled)
    End Function

    Protected Overrides Function WantsPointerFocus() As Boolean
        Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(
            _contract, Visible, Enabled, False)
    End Function

    Private Function HitIndex(ByVal ptPx As SKPoint) As Integer
        ' Uses the rects and DPI cached at the last paint, so a point is tested against what was
        ' drawn.
        Return DRAVOLIOAvatarGroupLayoutPolicy.ResolveHitIndex(_lastAvatarRects, ptPx, _pressedIndex, _lastRenderDpi)
    End Function

    Private Function HitOverflow(ByVal ptPx As SKPoint) As Boolean
        Return DRAVOLIOAvatarOverflowPopoverPolicy.ContainsOverflowVisualPoint(_lastOverflowRect, ptPx, _lastRenderDpi)
    End Function

    Private Sub MoveKeyboardFocus(ByVal delta As Integer)
        ' An empty group has nothing to navigate.
        If _avatars.Count <= 0 Then Return

        Dim visibleAvatarCount As Integer = ResolveVisibleKeyboardAvatarCount()
        Dim hasOverflow As Boolean = HasVisibleOverflowChip()
        ' Slots run over visible avatars first, then the chip last. With 5 avatars and 3 visible,
        ' slots 0 to 2 are avatars, slot 3 is the chip, and totalSlots is 4.
        Dim totalSlots As Integer = visibleAvatarCount + If(hasOverflow, 1, 0)
        If totalSlots <= 0 Then Return

        ' Wraps at both ends: from slot 3 of 4, +1 gives 4 and wraps to 0; from slot 0, -1 wraps
        ' to 3.
        Dim nextSlot As Integer = ResolveCurrentKeyboardSlot(visibleAvatarCount, hasOverflow) + delta
        If nextSlot < 0 Then
            nextSlot = totalSlots - 1
        ElseIf nextSlot >= totalSlots Then
            nextSlot = 0
        End If

        ApplyKeyboardSlot(nextSlot, visibleAvatarCount, hasOverflow)
    End Sub

    Private Sub MoveKeyboardFocusToStart()
        If _avatars.Count <= 0 Then Return
        _keyboardOverflowActive = False
        ' Home always goes to avatar 0, even when it lies before the visible window or the cursor
        ' was on the chip.
        SetSelectedIndexInternal(0, True)
        InvalidateVisual()
    End Sub

    Private Sub MoveKeyboardFocusToEnd()
        If _avatars.Count <= 0 Then Return

        Dim visibleAvatarCount As Integer = ResolveVisibleKeyboardAvatarCount()
        ' End goes to the chip when one exists, without changing selection; otherwise to the last
        ' visible avatar.
        If HasVisibleOverflowChip() Then
            _keyboardOverflowActive = True
            InvalidateVisual()
        Else
            _keyboardOverflowActive = False
            SetSelectedIndexInternal(Math.Max(0, visibleAvatarCount - 1), True)
        End If
    End Sub

    Private Function ResolveVisibleKeyboardAvatarCount() As Integer
        ' Prefers the count from the last paint; before the first paint, the normalized MaxVisible
        ' capped by the avatar count stands in.
        If _lastVisibleAvatarCount > 0 Then
            Return Math.Min(_lastVisibleAvatarCount, _avatars.Count)
        End If
        Return Math.Min(DRAVOLIOAvatarGroupLayoutPolicy.NormalizeMaxVisible(_maxVisible), _avatars.Count)
    End Function

    Private Function HasVisibleOverflowChip() As Boolean
        ' Derived from the cached count, not from the plan's HasOverflow, so it agrees with
        ' keyboard slot counting.
        Return _avatars.Count > ResolveVisibleKeyboardAvatarCount()
    End Function

    Private Function ResolveCurrentKeyboardSlot(ByVal visibleCount As Integer, ByVal hasOverflow As Boolean) As Integer
        ' The chip's slot is the one just past the visible avatars.
        If hasOverflow AndAlso _keyboardOverflowActive Then
            Return visibleCount
        End If
        If _selectedIndex >= 0 AndAlso _selectedIndex < visibleCount Then
            Return _selectedIndex
        End If
        ' A selection hidden behind the chip starts navigation at the chip. With 3 visible and
        ' index 4 selected, the current slot is 3, so Right wraps to slot 0.
        If hasOverflow Then Return visibleCount
        ' Without a chip, the selection is clamped into the visible range; -1 becomes 0. So with
        ' no selection, the first Right selects index 1.
        Return Math.Max(0, Math.Min(_selectedIndex, Math.Max(0, visibleCount - 1)))
    End Function

    Private Sub ApplyKeyboardSlot(ByVal slot As Integer, ByVal visibleCount As Integer, ByVal hasOverflow As Boolean)
        ' A slot past the avatars means the chip; selection is left unchanged.
        If hasOverflow AndAlso slot >= visibleCount Then
            _keyboardOverflowActive = True
            InvalidateVisual()
            Return
        End If

        _keyboardOverflowActive = False
        ' Clamped so selection never lands on a hidden avatar.
        SetSelectedIndexInternal(Math.Max(0, Math.Min(slot, Math.Max(0, visibleCount - 1))), True)
        InvalidateVisual()
    End Sub

    Private Function IsKeyboardOverflowActive() As Boolean
        ' All three must hold; a stale flag alone does not highlight the chip.
        Return HasKeyboardFocus AndAlso _keyboardOverflowActive AndAlso HasVisibleOverflowChip()
    End Function

    Private Sub InvokeAvatarAtIndex(ByVal index As Integer)
        If index < 0 OrElse index >= _avatars.Count Then Return

        ' Choosing an avatar moves the keyboard cursor off the chip. Selection raises its event
        ' only if it changes, but AvatarClicked is always raised.
        _keyboardOverflowActive = False
        SetSelectedIndexInternal(index, True)
        RaiseAvatarClickedSafe()
    End Sub

    Private Sub ToggleOverflowPopover(ByVal ctx As JalriRexContext)
        ' A handle whose popup is no longer open counts as closed, so the next toggle opens a new
        ' one.
        If IsOverflowOpen() Then
            CloseOverflowSafe()
            Return
        End If

        OpenOverflowPopover(ctx)
    End Sub

    Private Sub OpenOverflowPopover(ByVal ctx As JalriRexContext)
        ' Opening needs a context, avatars, a float runtime, a host, and a chip rect larger than 1
        ' px from the last paint; if any is missing, nothing opens.
        If ctx Is Nothing OrElse _avatars.Count <= 0 Then Return

        Dim runtime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
        If runtime Is Nothing OrElse Host Is Nothing Then Return
        If _lastOverflowRect.Width <= 1.0F OrElse _lastOverflowRect.Height <= 1.0F Then Return

        ' Items are built from the avatars past the last rendered visible count, so they match the
        ' chip the user clicked.
        Dim items As List(Of DRAVOLIOAvatarOverflowItem) = DRAVOLIOAvatarOverflowPopoverPolicy.CreateOverflowItems(_avatars, _lastVisibleAvatarCount)
        If items.Count <= 0 Then Return

        ' Any earlier popup from this group is closed before a new one is shown, and the request's
        ' ShowPolicy also closes others with the same owner key.
        CloseOverflowSafe()
        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        ' Sized by item count and anchored to the chip; the surface-size callback lets the policy
        ' fit the popup to the drawing surface.
        Dim popupBounds As SKRect = DRAVOLIOAvatarOverflowPopoverPolicy.ResolvePopupBoundsPx(_lastOverflowRect, items.Count, dpi, AddressOf ResolveSurfaceSizePx)
        If popupBounds.Width <= 1.0F OrElse popupBounds.Height <= 1.0F Then Return

        ' Picking an item calls InvokeAvatarFromOverflow with that avatar's index in the group.
        Dim content As New DRAVOLIOAvatarOverflowFloatContent(items, AddressOf InvokeAvatarFromOverflow)
        Dim request As New DRAVOLIOFloatRequest() With {
            .FloatKey = "DRAVOLIO.DropDownMenu",
            .OwnerKey = BuildOverflowOwnerKey(),
            .Content = content,
            .RequestedSlot = DRAVOLIOFloatSlot.Popup,
            .RequestedScope = DRAVOLIOFloatScope.Owner,
            .RequestedLayer = DRAVOLIOFloatLayerLevel.Interactive,
            .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
            .AnchorRectPx = _lastOverflowRect,
            .InitialBoundsPx = popupBounds,
            .AvailableBoundsPx = ResolveAvailableBoundsPx(popupBounds),
            .RequestedPresentation = DRAVOLIOFloatPresentationProfiles.DropDownList(),
            .OnOpened = Sub(handle As DRAVOLIOFloatHandle)
                            ' Keeps the handle from the callback as well as from Show's return
                            ' value.
                            If handle IsNot Nothing Then _overflowHandle = handle
                        End Sub,
            .OnClosed = Sub(args As DRAVOLIOFloatClosedEventArgs)
                            ' Runs however the popup closes, so the group's popup state and chip
                            ' press state are reset each time.
                            _overflowHandle = Nothing
                            _overflowContent = Nothing
                            _pressedOverflow = False
                            If Not _disposedLocal Then InvalidateVisual()
                        End Sub
        }

        Try
            ' On failure both fields are cleared and the exception goes to the silencer, leaving
            ' the group with no popup.
            _overflowContent = content
            _overflowHandle = runtime.Show(request)
        Catch ex As Exception
            _overflowHandle = Nothing
            _overflowContent = Nothing
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                                                      "DRAVOLIOAvatarGroup.OpenOverflowPopover",
                                                      "OpenOverflowPopover",
                                                      "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Feedback\Avatar\DRAVOLIOAvatarGroup.vb",
                                                      592)
        End Try
    End Sub

    Private Sub InvokeAvatarFromOverflow(ByVal index As Integer)
        ' Selection and the click event come first, then the popup closes.
        InvokeAvatarAtIndex(index)
        CloseOverflowSafe()
    End Sub

    Private Sub CloseOverflowSafe()
        ' Fields are cleared before closing, so a reentrant OnClosed or a second call finds no
        ' handle; if no runtime is available, the handle is dropped without a close call.
        Dim handle As DRAVOLIOFloatHandle = _overflowHandle
        _overflowHandle = Nothing
        _overflowContent = Nothing
        If handle Is Nothing Then Return

        Dim runtime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
        If runtime Is Nothing Then Return

        Try
            runtime.Close(handle, DRAVOLIOFloatCloseReason.Programmatic)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                                                      "DRAVOLIOAvatarGroup.CloseOverflow",
                                                      "CloseOverflowSafe",
                                                      "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Feedback\Avatar\DRAVOLIOAvatarGroup.vb",
                                                      613)
        End Try
    End Sub

    Private Function IsOverflowOpen() As Boolean
        Dim handle As DRAVOLIOFloatHandle = _overflowHandle
        If handle Is Nothing Then Return False

        Dim runtime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
        If runtime Is Nothing Then Return False

        Try
            ' Any error counts as closed, so a toggle then tries to open.
            Return runtime.IsOpen(handle)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                                                      "DRAVOLIOAvatarGroup.IsOverflowOpen",
                                                      "IsOverflowOpen",
                                                      "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Feedback\Avatar\DRAVOLIOAvatarGroup.vb",
                                                      625)
            Return False
        End Try
    End Function

    Private Function ResolveFloatRuntime() As DRAVOLIOFloatRuntime
        ' Nothing until runtime services are bound.
        Return If(_runtimeServices Is Nothing, Nothing, _runtimeServices.TryGetFloatRuntime())
    End Function

    Private Function ResolveSurfaceSizePx() As SKSizeI
        Return If(_runtimeServices Is Nothing, SKSizeI.Empty, _runtimeServices.TryGetSurfaceSizePx())
    End Function

    Private Function ResolveAvailableBoundsPx(ByVal fallbackBounds As SKRect) As SKRect
        Dim surfaceSize As SKSizeI = ResolveSurfaceSizePx()
        ' The whole drawing surface is available when its size is known; otherwise a rect from the
        ' origin that covers both the popup and the chip.
        If surfaceSize.Width > 0 AndAlso surfaceSize.Height > 0 Then
            Return New SKRect(0.0F, 0.0F, CSng(surfaceSize.Width), CSng(surfaceSize.Height))
        End If

        Return New SKRect(
            0.0F,
            0.0F,
            Math.Max(fallbackBounds.Right, _lastOverflowRect.Right),
            Math.Max(fallbackBounds.Bottom, _lastOverflowRect.Bottom))
    End Function

    Private Function BuildOverflowOwnerKey() As String
        ' Built from the object's identity hash, not an overridden GetHashCode, and formatted
        ' invariantly, so it stays the same for this instance across calls.
        Return String.Format(System.Globalization.CultureInfo.InvariantCulture,
                             "DRAVOLIO.AvatarGroup.Overflow@{0}",
                             RuntimeHelpers.GetHashCode(Me))
    End Function

    Private Sub SetSelectedIndexInternal(ByVal value As Integer, ByVal raiseChanged As Boolean)
        ' Normalized against the current avatar count before comparing, so out-of-range values
        ' cannot be stored.
        Dim normalized As Integer = NormalizeIndex(value)
        If _selectedIndex <> normalized Then
            _selectedIndex = normalized
            If raiseChanged Then RaiseSelectedIndexChangedSafe()
            InvalidateVisual()
        End If
    End Sub

    Private Function NormalizeIndex(ByVal value As Integer) As Integer
        Return DRAVOLIOAvatarGroupLayoutPolicy.NormalizeSelectionIndex(value, _avatars.Count)
    End Function

    Private Sub NormalizeSelectionAfterCollectionChange()
        ' Raises no event; callers raise SelectedIndexChanged themselves when needed.
        _selectedIndex = DRAVOLIOAvatarGroupLayoutPolicy.NormalizeSelectionAfterCollectionChange(_selectedIndex, _avatars.Count)
    End Sub

    Private Sub ResetPointerState()
        _hoverIndex = -1
        _pressedIndex = -1
        _hoverOverflow = False
        _pressedOverflow = False
    End Sub

    Private Sub RaiseSelectedIndexChangedSafe()
        Try
            RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                                                      "DRAVOLIOAvatarGroup.SelectedIndexChanged",
                                                      "RaiseSelectedIndexChangedSafe",
                                                      "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Feedback\Avatar\DRAVOLIOAvatarGroup.vb",
                                                      680)
        End Try
    End Sub

    Private Sub RaiseAvatarClickedSafe()
        Try
            RaiseEvent AvatarClicked(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                                                      "DRAVOLIOAvatarGroup.AvatarClicked",
                                                      "RaiseAvatarClickedSafe",
                                                      "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Feedback\Avatar\DRAVOLIOAvatarGroup.vb",
                                                      688)
        End Try
    End Sub

    Private Shared Function ResolveRightToLeft() As Boolean
        ' Reads the current localization, not any right-to-left setting on the control.
        Return DRAVOLIOLocalization.IsCurrentRightToLeft()
    End Function

    Private Shared Function ResolveSurfaceColor(ByVal ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing Then Return ctx.SurfaceTheme.SurfaceMid
        ' White is the surface colour when no surface theme is present.
        Return New SKColor(CByte(255), CByte(255), CByte(255))
    End Function

    Private Shared Function ResolveTextColor(ByVal ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText
        Return ZenleNor.Values.Color.Text.Primary
    End Function

    Private Shared Function ResolveAccentColor(ByVal ctx As JalriRexContext) As SKColor
        ' Brand colour first, then semantic info colour, then DodgerBlue.
        If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
        If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
        Return SKColors.DodgerBlue
    End Function

    Protected Overrides Sub OnEnabledChanged()
        MyBase.OnEnabledChanged()
        ' A disabled group cannot be interacted with, so an open popup is closed.
        If Not Enabled Then CloseOverflowSafe()
    End Sub

    Protected Overrides Sub OnVisibleChanged()
        MyBase.OnVisibleChanged()
        If Not Visible Then CloseOverflowSafe()
    End Sub

    Protected Overrides Sub OnDetached()
        ' Closed before the base detaches, while the runtime services can still reach the float
        ' runtime.
        CloseOverflowSafe()
        MyBase.OnDetached()
    End Sub

    Friend Function CreateAvatarGroupReadinessManifest() As DRAVOLIOAvatarGroupReadinessManifest
        ' Built from CreateCurrent alone and does not depend on this instance's state.
        Return DRAVOLIOAvatarGroupReadinessManifest.CreateCurrent()
    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' A second Dispose returns before reaching the base.
        If _disposedLocal Then Return
        _disposedLocal = True

        ' Only on explicit disposal; the finalizer path does not touch the float runtime.
        If disposing Then CloseOverflowSafe()

        MyBase.Dispose(disposing)
    End Sub

End Class

End Namespace
