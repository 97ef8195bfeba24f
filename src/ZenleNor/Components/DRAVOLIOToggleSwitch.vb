' Implements a labeled on/off switch control that owns its label text, its checked state and its
' transient hover, pressed and focus flags, and hands drawing to a ToggleSwitchPainter. The mouse,
' keyboard and focus hooks consult DRAVOLIOToggleSwitchInteractionPolicy. They then either change
' Checked, whose setter raises CheckedChanged before repainting, or reset the transient flags.
' Render records the last pixel bounds it drew into, and PreciseHitTest reuses those bounds with
' ToggleSwitchLayoutHelper, so a press and its release are judged against the same interactive
' rectangle. Layout sizing reads ToggleSwitchTokens for both the desired and the minimum size.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Controls
Imports ZenleNor.Composition
Imports ZenleNor.Layout
Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming

Namespace ZenleNor.Components

Public NotInheritable Class DRAVOLIOToggleSwitch
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

    ' ── State ──────────────────────────────────────────────────────────────

    ' toggle switch 的藍圖渲染器沿用既有 Painter
    Private ReadOnly _painter As New ToggleSwitchPainter()

    ''' <summary>
    ''' Always holds the normalized label. It starts empty rather than null, so comparisons and
    ''' measurement need no null check.
    ''' </summary>
    Dim _text As String = String.Empty
    Dim _checked As Boolean
    ''' <summary>
    ''' Hover, pressed and focus are visual-only flags. ResetTransientState clears them, and none of
    ''' them changes Checked.
    ''' </summary>
    Dim _isHover As Boolean
    Dim _isPressed As Boolean
    Dim _hasFocus As Boolean
    ' 最近一次成功 Render 的像素邊界。
    ' 只用於互動命中測試與重置，不作為 layout 真值。
    Dim _lastRenderBoundsPx As SKRect = SKRect.Empty

    ''' <summary>
    ''' Resolved once per type at class initialization, then passed to the painter on every draw.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOToggleSwitch))


    ' ── Events ─────────────────────────────────────────────────────────────

    ' Checked 改變時對外廣播最新狀態
    Public Event CheckedChanged As EventHandler

    ' ── Constructors ────────────────────────────────────────────────────────

    '''<summary>無參 builder route。</summary>
    '''<stereotype>boundary</stereotype>
    Public Sub New()
        MyBase.New()
    End Sub

    '''<summary>指定 text 的 builder route。</summary>
    Public Sub New(ByVal text As String)
        Me.New()
        Me.Text = text
    End Sub

    ' ── Properties ──────────────────────────────────────────────────────────

    ' switch 左側對應的文字
    Public Property Text As String
        Get
            Return _text
        End Get
        Set(ByVal value As String)
            ' Input is normalized before the equality check. Assigning "  On\n" when the label is
            ' already "On" therefore raises no TextChanged and causes no repaint.
            Dim normalized As String = DRAVOLIOToggleSwitchInteractionPolicy.NormalizeText(value)
            If _text = normalized Then Exit Property
            _text = normalized
            RaiseTextChanged()
            InvalidateVisual()
        End Set
    End Property

    ' 使用者操作後由 toggle switch 內部更新的公開狀態
    Public Property Checked As Boolean
        Get
            Return _checked
        End Get
        Set(ByVal value As Boolean)
            ' The setter itself is not gated by Enabled or Visible; only Toggle, SetChecked and
            ' the input hooks check CanInteract. Code can therefore still change a disabled or
            ' hidden switch through Checked, WithChecked or Unchecked.
            If _checked = value Then Exit Property
            _checked = value
            ' 先通知外部，再要求刷新畫面
            RaiseEvent CheckedChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Set
    End Property

    ' ── Static Factory ──────────────────────────────────────────────────────

    ''' <summary>以可選的 Text 與 Checked 狀態建立 Toggle Switch</summary>
    Public Shared Function Create(Optional text As String = Nothing,
                                  Optional isChecked As Boolean = False) As DRAVOLIOToggleSwitch
        Dim toggle As New DRAVOLIOToggleSwitch()
        ' Passing Nothing leaves the label empty.
        If text IsNot Nothing Then toggle.Text = text
        ' A new switch starts unchecked, so passing True raises CheckedChanged here, before any
        ' caller could have subscribed.
        toggle.Checked = isChecked
        Return toggle
    End Function

    Friend Shared Function [Default]() As DRAVOLIOToggleSwitch
        Return Create()
    End Function

    ' ── Fluent APIs ─────────────────────────────────────────────────────────

    ''' <summary>設定 Bounds 後回傳自身以便串接</summary>
    Friend Function SetBounds(ByVal bounds As SKRect) As DRAVOLIOToggleSwitch
        Return WithBounds(bounds)
    End Function

    Friend Function WithBounds(ByVal bounds As SKRect) As DRAVOLIOToggleSwitch
        ' Splits the rectangle into position and size, so it goes through the same normalization
        ' as the four-value overload.
        Return WithBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
    End Function

    Friend Function WithBounds(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single) As DRAVOLIOToggleSwitch
        ' Non-finite coordinates become 0, but negative coordinates are kept. Extents that are
        ' non-finite or negative become 0. For example, (NaN, 5, -10, 20) produces the rectangle
        ' from 0,5 to 0,25.
        Dim normalizedX As Single = NormalizeCoordinate(x)
        Dim normalizedY As Single = NormalizeCoordinate(y)
        SetLocalLayoutBoundsInternal(New SKRect(normalizedX, normalizedY,
                                                normalizedX + NormalizeExtent(width),
                                                normalizedY + NormalizeExtent(height)))
        Return Me
    End Function

    '''<summary>設定 Text 後回傳自身以便串接</summary>
    Public Function WithText(ByVal text As String) As DRAVOLIOToggleSwitch
        ' The setter normalizes the text again, which leaves an already normalized string
        ' unchanged.
        Me.Text = DRAVOLIOToggleSwitchInteractionPolicy.NormalizeText(text)
        Return Me
    End Function

    '''<summary>設定 Checked 後回傳自身以便串接</summary>
    Public Function WithChecked(Optional ByVal value As Boolean = True) As DRAVOLIOToggleSwitch
        Me.Checked = value
        Return Me
    End Function

    '''<summary>設定 Checked 狀態後回傳自身</summary>
    Public Function CheckedState(Optional ByVal value As Boolean = True) As DRAVOLIOToggleSwitch
        Return WithChecked(value)
    End Function

    '''<summary>設為未選取後回傳自身</summary>
    Public Function [Unchecked]() As DRAVOLIOToggleSwitch
        ' Unlike Toggle and SetChecked, this assigns directly, so it also works on a disabled or
        ' hidden switch.
        Me.Checked = False
        Return Me
    End Function

    '''<summary>切換 Checked 後回傳自身</summary>
    Public Function ToggleState() As DRAVOLIOToggleSwitch
        Toggle()
        Return Me
    End Function

    ''' <summary>切換 Checked 狀態</summary>
    Public Sub Toggle()
        ' On a disabled or hidden switch this returns without changing Checked or raising
        ' CheckedChanged. Otherwise it flips the value, which always differs from the current one,
        ' so exactly one event is raised.
        If Not DRAVOLIOToggleSwitchInteractionPolicy.CanInteract(Me.Enabled, Me.Visible) Then Return
        Me.Checked = DRAVOLIOToggleSwitchInteractionPolicy.ResolveNextChecked(Me.Checked)
    End Sub

    ''' <summary>以純邏輯層設定 Checked 狀態</summary>
    Public Sub SetChecked(ByVal value As Boolean)
        If Not DRAVOLIOToggleSwitchInteractionPolicy.CanInteract(Me.Enabled, Me.Visible) Then Return
        Me.Checked = value
    End Sub

    Friend Function OnCheckedChanged(ByVal handler As EventHandler) As DRAVOLIOToggleSwitch
        ' A null handler is silently ignored, in contrast to the text boxes' OnTextChanged, which
        ' throws.
        If handler IsNot Nothing Then AddHandler CheckedChanged, handler
        Return Me
    End Function

    Friend Function OnCheckedChanged(ByVal action As Action(Of DRAVOLIOToggleSwitch, Boolean)) As DRAVOLIOToggleSwitch
        If action Is Nothing Then Return Me
        ' The action gets the control and the Checked value as read when the event fires, so it
        ' sees the new state. A null action is ignored.
        AddHandler CheckedChanged, Sub(sender, e) action(Me, Me.Checked)
        Return Me
    End Function

    Friend Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        ' Both layout queries run the full measurement and keep one field of the result. A null
        ' context measures against unbounded space, at Default density and scale 1.
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext,
                                  ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim measureContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        ' A whitespace-only label counts as no label. Because the setter normalizes and trims,
        ' this is the same as an empty label.
        Dim hasLabel As Boolean = Not String.IsNullOrWhiteSpace(_text)
        ' The desired-size and minimum-size calls below read the same ToggleSwitchTokens values,
        ' so the three measurements agree.
        Dim availableLabelWidth As Single = DRAVOLIOIntrinsicControlSizeMetrics.ResolveSelectionLabelAvailableWidth(
            measureContext.AvailableSize.Width,
            Values.ToggleSwitchTokens.Width,
            Values.ToggleSwitchTokens.LabelGap,
            Values.ToggleSwitchTokens.TextPadRight)
        ' The label is measured in the Body text style against the width left over for it, so the
        ' desired size follows both the current text and the available width.
        Dim textSize As SKSize = DRAVOLIOLayoutTextMeasureGateway.Measure(
            measureContext.IntegrationContext,
            _text,
            ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
            availableLabelWidth,
            False).Size
        Dim desiredSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveChoiceControlDesiredSize(
            Values.ToggleSwitchTokens.Width, Values.ToggleSwitchTokens.Height, Values.ToggleSwitchTokens.MinHeight, Values.ToggleSwitchTokens.LabelGap, Values.ToggleSwitchTokens.TextPadRight, Values.ToggleSwitchTokens.VerticalTextSafetyPad,
            textSize, hasLabel, measureContext.AvailableSize.Width)
        Dim minSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveChoiceControlMinimumSize(
            Values.ToggleSwitchTokens.Width, Values.ToggleSwitchTokens.Height, Values.ToggleSwitchTokens.MinHeight, Values.ToggleSwitchTokens.LabelGap, Values.ToggleSwitchTokens.TextPadRight, Values.ToggleSwitchTokens.MinLabelWidth, Values.ToggleSwitchTokens.VerticalTextSafetyPad,
            textSize, hasLabel)

        ' The desired and minimum sizes come from the measurement, and the maximum is unbounded in
        ' both directions. The touch hit inset is derived from the desired size and the context
        ' density.
        Return DRAVOLIOSizeResolver.FromMeasured(desiredSize,
                                            minSize,
                                            New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                                            intent,
                                            measureContext,
                                            True,
                                            False,
                                            DRAVOLIOLayoutInset.Empty,
                                            DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset,
                                            DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(desiredSize, measureContext.Density),
                                            False)
    End Function

    ' ── Interaction Hooks ───────────────────────────────────────────────────

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        ' 只要控制項可見且啟用，就允許透過 Tab 進出焦點
        Return Me.Enabled AndAlso Me.Visible
    End Function

    Protected Overrides Function OnKeyDown(ByVal ctx As JalriRexContext,
                                           ByVal keyCode As Keys) As Boolean
        ' On a disabled or hidden switch, every key is returned as unhandled.
        If Not DRAVOLIOToggleSwitchInteractionPolicy.CanInteract(Me.Enabled, Me.Visible) Then
            Return False
        End If

        ' Escape is checked first. It only clears hover and pressed, keeps focus and leaves
        ' Checked alone, yet it still reports the key as handled.
        If DRAVOLIOToggleSwitchInteractionPolicy.ShouldCancelFromKey(keyCode) Then
            ResetTransientState(clearFocus:=False)
            Return True
        End If

        ' Space and Enter flip the state through Toggle.
        If DRAVOLIOToggleSwitchInteractionPolicy.ShouldToggleFromKey(keyCode) Then
            Toggle()
            Return True
        End If

        ' Left and Home force the switch off; Right and End force it on. If the switch is already
        ' off, Left yields the same value, so the setter exits without an event, but the key is
        ' still reported as handled.
        Dim nextChecked As Boolean = Me.Checked
        If DRAVOLIOToggleSwitchInteractionPolicy.TryResolveKeyboardState(
            keyCode,
            Me.Checked,
            nextChecked) Then
            Me.Checked = nextChecked
            ' 鍵盤直接設定狀態後，同步清除 hover/pressed 視覺
            ResetTransientState(clearFocus:=False)
            Return True
        End If

        ' Any other key, Tab included, returns False and stays unhandled here.
        Return False
    End Function

    Protected Overrides Sub OnGotKeyboardFocus()
        ' Skips the repaint when focus is already recorded.
        If _hasFocus Then Exit Sub
        _hasFocus = True
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnLostKeyboardFocus()
        ' Losing keyboard focus clears the focus flag as well as hover and pressed.
        ResetTransientState(clearFocus:=True)
    End Sub

    Protected Overrides Sub OnHostLostFocus(ByVal ctx As JalriRexContext)
        ' When the host loses focus, only hover and pressed are cleared and _hasFocus is kept.
        ResetTransientState(clearFocus:=False)
    End Sub

    ' ── Render ──────────────────────────────────────────────────────────────

    Protected Overrides Sub Render(ByVal canvas As SKCanvas,
                                   ByVal ctx As JalriRexContext,
                                   ByVal pixelBounds As SKRect)
        ' 畫布或主題資訊不足時不執行繪製
        If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub

        ' 極小尺寸不繪製，避免邊界計算失真
        If pixelBounds.Width <= 1 OrElse pixelBounds.Height <= 1 Then Exit Sub

        ' 記錄邊界後交由 Painter 繪製
        _lastRenderBoundsPx = pixelBounds
        ' The bounds are stored only after both guards pass, so a skipped frame leaves the
        ' previous bounds in place for hit testing. The painter receives every state flag and the
        ' type's contract on each draw.
        _painter.Draw(canvas,
                      ctx,
                      pixelBounds,
                      _text,
                      If(ctx IsNot Nothing, ctx.Dpi, 1.0F),
                      _isHover,
                      _isPressed,
                      _hasFocus,
                      Me.Enabled,
                      _checked,
                      _contract)
    End Sub

    ' ── Mouse Wiring ────────────────────────────────────────────────────────

    Protected Overrides Function OnMouseDown(ByVal ctx As JalriRexContext,
                                             ByVal ptPx As SKPoint,
                                             ByVal button As Integer) As Boolean
        ' Only the left button can start a press; other buttons go unhandled.
        If button <> CInt(MouseButtons.Left) Then Return False
        If Not DRAVOLIOToggleSwitchInteractionPolicy.CanInteract(Me.Enabled, Me.Visible) Then Return False
        If Not PreciseHitTest(ctx, ptPx) Then Return False

        ' Focus is requested before the pressed flag is set, so a click on the switch also moves
        ' keyboard focus to it.
        RequestFocus()
        _isPressed = True
        InvalidateVisual()
        Return True
    End Function

    Protected Overrides Function OnMouseUp(ByVal ctx As JalriRexContext,
                                           ByVal ptPx As SKPoint,
                                           ByVal button As Integer) As Boolean
        If button <> CInt(MouseButtons.Left) Then Return False

        ' The pressed flag is captured and then cleared before any test, so no path out of this
        ' method leaves it set.
        Dim wasPressed As Boolean = _isPressed
        _isPressed = False

        ' A release inside the interactive rectangle after a press on the switch toggles it. A
        ' press that drifts off and is released outside only repaints to drop the pressed look,
        ' and the release is still consumed.
        If wasPressed AndAlso PreciseHitTest(ctx, ptPx) Then
            Toggle()
            Return True
        End If

        If wasPressed Then
            InvalidateVisual()
            Return True
        End If

        ' A release with no press started on this switch is not claimed.
        Return False
    End Function

    Protected Overrides Sub OnMouseMove(ByVal ctx As JalriRexContext,
                                        ByVal ptPx As SKPoint)
        ' Repaints only when hover actually changes. On a disabled or hidden switch the hit test
        ' fails, so hover is cleared on the next move.
        Dim nextHover As Boolean = PreciseHitTest(ctx, ptPx)
        If _isHover = nextHover Then Exit Sub

        _isHover = nextHover
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal ctx As JalriRexContext)
        ResetTransientState(clearFocus:=False)
    End Sub

    Protected Overrides Sub OnMouseCancel(ByVal ctx As JalriRexContext)
        ResetTransientState(clearFocus:=False)
    End Sub

    Protected Overrides Sub OnEnabledChanged()
        ' Transient state, focus included, is cleared only when the switch can no longer be
        ' interacted with. The repaint below runs in every case, so the enabled look updates.
        If DRAVOLIOToggleSwitchInteractionPolicy.ShouldResetTransientState(Me.Enabled, Me.Visible) Then
            ResetTransientState(clearFocus:=True)
        End If

        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnDetached()
        ResetTransientState(clearFocus:=True)
        ' Forgetting the last drawn bounds makes hit tests after reattachment use GetPixelBounds
        ' until the next successful Render.
        _lastRenderBoundsPx = SKRect.Empty
        MyBase.OnDetached()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Errors while disposing the painter are handed to the silencer, so the base Dispose
            ' still runs.
            Try
                _painter.Dispose()
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Inputs\ToggleSwitch\DRAVOLIOToggleSwitch.vb", 393)
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' ── Helpers ─────────────────────────────────────────────────────────────

    Private Function PreciseHitTest(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint) As Boolean
        ' A disabled or hidden switch never reports a hit, which keeps hover, press and toggle off
        ' for it.
        If Not DRAVOLIOToggleSwitchInteractionPolicy.CanInteract(Me.Enabled, Me.Visible) Then Return False

        ' Prefers the bounds from the last drawn frame and falls back to the layout pixel bounds
        ' when nothing usable has been drawn.
        Dim bounds As SKRect = _lastRenderBoundsPx
        If bounds.Width <= 0 OrElse bounds.Height <= 0 Then
            bounds = GetPixelBounds(ctx)
        End If
        If bounds.Width <= 0 OrElse bounds.Height <= 0 Then Return False

        ' Only the layout's interactive rectangle counts, not the whole control bounds. A point
        ' inside the control but outside that rectangle does not hit.
        Dim layout As ToggleSwitchLayoutHelper.LayoutInfo =
            ToggleSwitchLayoutHelper.BuildLayout(ctx, bounds, _text, False, _checked)
        Dim interactiveRect As SKRect = layout.InteractiveRect
        If interactiveRect.Width <= 0 OrElse interactiveRect.Height <= 0 Then Return False

        Return interactiveRect.Contains(ptPx)
    End Function

    Private Sub ResetTransientState(ByVal clearFocus As Boolean)
        ' Whether to repaint is decided before any flag is cleared. For example, hover set with
        ' clearFocus False repaints, while a call with every flag already clear does not.
        Dim shouldInvalidate As Boolean = _isHover OrElse _isPressed OrElse (clearFocus AndAlso _hasFocus)

        _isHover = False
        _isPressed = False
        If clearFocus Then _hasFocus = False

        If shouldInvalidate Then InvalidateVisual()
    End Sub

    Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        ' With no measure context, this uses an unbounded available size, Default density, scale 1
        ' and no integration context.
        If context Is Nothing Then
            Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                                      DRAVOLIOControlDensity.Default,
                                      1.0F,
                                      Nothing)
        End If
        Return context.ToSizeContext()
    End Function

    Private Shared Function NormalizeExtent(ByVal value As Single) As Single
        ' NaN, infinities and negatives become 0, so a rectangle built from these extents never
        ' has a negative width or height.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
        Return value
    End Function

    Private Shared Function NormalizeCoordinate(ByVal value As Single) As Single
        ' Only non-finite values are replaced; negative positions are kept as valid.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
        Return value
    End Function

    '''<summary>設定 DRAVOLIO 尺寸 intent。</summary>
    Public Function WithSize(ByVal sizeIntent As ZenleNor.Layout.DRAVOLIOSize) As DRAVOLIOToggleSwitch
        SetSize(sizeIntent)
        Return Me
    End Function

End Class

''' <summary>
''' Stateless, Shared rules for label text, interactivity and key mapping. They take plain values
''' rather than the control instance.
''' </summary>
Friend NotInheritable Class DRAVOLIOToggleSwitchInteractionPolicy

    Private Sub New()
    End Sub

    Friend Shared Function NormalizeText(ByVal value As String) As String
        ' Worked example: "  Wi-Fi\r\n\tenabled  " becomes "Wi-Fi enabled". Breaks and tabs become
        ' spaces, whitespace runs collapse to one space, and the ends are trimmed. CRLF is
        ' replaced first, so it yields a single space.
        Return CollapseSpaces(If(value, String.Empty).Replace(vbCrLf, " ") _
            .Replace(vbCr, " ") _
            .Replace(vbLf, " ") _
            .Replace(vbTab, " ")).Trim()
    End Function

    Friend Shared Function CanInteract(ByVal isEnabled As Boolean, ByVal isVisible As Boolean) As Boolean
        ' Both enabled and visible are required for any interaction.
        Return isEnabled AndAlso isVisible
    End Function

    Friend Shared Function ResolveNextChecked(ByVal current As Boolean) As Boolean
        Return Not current
    End Function

    Friend Shared Function ShouldToggleFromKey(ByVal keyCode As Keys) As Boolean
        Return keyCode = Keys.Space OrElse keyCode = Keys.Enter
    End Function

    Friend Shared Function ShouldCancelFromKey(ByVal keyCode As Keys) As Boolean
        Return keyCode = Keys.Escape
    End Function

    Friend Shared Function TryResolveKeyboardState(ByVal keyCode As Keys,
                                                  ByVal current As Boolean,
                                                  ByRef nextChecked As Boolean) As Boolean
        ' nextChecked is assigned on every branch. For keys that do not match, it echoes current,
        ' and the False return tells the caller that nothing applied.
        Select Case keyCode
            Case Keys.Left, Keys.Home
                nextChecked = False
                Return True
            Case Keys.Right, Keys.End
                nextChecked = True
                Return True
            Case Else
                nextChecked = current
                Return False
        End Select
    End Function

    Friend Shared Function ShouldResetTransientState(ByVal isEnabled As Boolean, ByVal isVisible As Boolean) As Boolean
        ' The exact negation of CanInteract, so state is reset whenever interaction becomes
        ' impossible.
        Return Not (isEnabled AndAlso isVisible)
    End Function

    Private Shared Function CollapseSpaces(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty

        Dim builder As New System.Text.StringBuilder(value.Length)
        ' The flag is set only when a space is written, which gives the same result as setting it
        ' on every whitespace character. Any run of Unicode whitespace therefore becomes a single
        ' ASCII space.
        Dim previousWasWhitespace As Boolean = False

        For Each ch As Char In value
            If Char.IsWhiteSpace(ch) Then
                If Not previousWasWhitespace Then
                    builder.Append(" "c)
                    previousWasWhitespace = True
                End If
            Else
                builder.Append(ch)
                previousWasWhitespace = False
            End If
        Next

        Return builder.ToString()
    End Function

End Class

End Namespace
