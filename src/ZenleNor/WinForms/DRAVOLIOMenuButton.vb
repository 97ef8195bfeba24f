' Draws a rounded, gradient-filled button with a down chevron that opens a drop-down menu through
' a popup service created from a root host, and offers fluent methods to configure it. The policy
' class holds shared, stateless decisions: state precedence, per-state colours, corner radius,
' text area, chevron geometry and which keys open or close the menu. The button calls these from
' OnPaint, OnKeyDown and CanShowMenu. A menu can open only after a root host is assigned through
' RootHost, WithRootHost or BindToShellRootHost, and a menu builder delegate is set. Click and the
' open keys both reach ShowMenu, which toggles the menu; hiding, disabling, unparenting,
' destroying the handle or replacing the builder close it.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports ZenleNor.Components.DropDownMenu
Imports ZenleNor.Host
Imports ZenleNor.Layout

Namespace ZenleNor.WinForms
    ''' <summary>
    ''' Shared helpers with no instance state, so the button's painting and key handling stay a set
    ''' of pure functions of their inputs; the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMenuButtonChromePolicy
        Private Sub New()
        End Sub

        Friend Shared Function NormalizeText(value As String) As String
            ' Maps Nothing to an empty string so callers can pass Text straight to drawing without
            ' a null check.
            Return If(value, String.Empty)
        End Function

        ''' <summary>
        ''' Precedence is Disabled, then Pressed, then Hover, then Focused, then Normal: a hovered
        ''' and focused button resolves to Hover, and a disabled one that is still flagged as
        ''' pressing resolves to Disabled.
        ''' </summary>
        Friend Shared Function ResolveState(isEnabled As Boolean,
                                            isHovering As Boolean,
                                            isPressing As Boolean,
                                            isFocused As Boolean) As DRAVOLIOMenuButtonChromeState
            If Not isEnabled Then
                Return DRAVOLIOMenuButtonChromeState.Disabled
            End If

            If isPressing Then
                Return DRAVOLIOMenuButtonChromeState.Pressed
            End If

            If isHovering Then
                Return DRAVOLIOMenuButtonChromeState.Hover
            End If

            If isFocused Then
                Return DRAVOLIOMenuButtonChromeState.Focused
            End If

            Return DRAVOLIOMenuButtonChromeState.Normal
        End Function

        ''' <summary>
        ''' All four conditions must hold; any single failure returns False, so design mode never
        ''' opens a menu even when everything is wired.
        ''' </summary>
        Friend Shared Function CanShowMenu(isDesignMode As Boolean,
                                           isEnabled As Boolean,
                                           hasRootHost As Boolean,
                                           hasMenuBuilder As Boolean) As Boolean
            If isDesignMode Then
                Return False
            End If

            If Not isEnabled Then
                Return False
            End If

            If Not hasRootHost Then
                Return False
            End If

            If Not hasMenuBuilder Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Enter, Space, F4 and Down open the menu whether or not Alt is held.
        ''' </summary>
        Friend Shared Function ShouldOpenFromKey(keyCode As Keys, altPressed As Boolean) As Boolean
            Select Case keyCode
                Case Keys.Enter,
                     Keys.Space,
                     Keys.F4,
                     Keys.Down
                    Return True
                Case Else
                    Return altPressed AndAlso keyCode = Keys.Down
            End Select
        End Function

        Friend Shared Function ShouldCloseFromKey(keyCode As Keys) As Boolean
            Return keyCode = Keys.Escape
        End Function

        ''' <summary>
        ''' The starting colours are the Normal look; each branch overrides some of them for its
        ''' state. Wash is fully transparent unless the state is Pressed, Hover or Focused, so
        ''' painting it in Normal or Disabled changes nothing. The focus ring colour is the same in
        ''' every state.
        ''' </summary>
        Friend Shared Function ResolveChrome(state As DRAVOLIOMenuButtonChromeState) As DRAVOLIOMenuButtonChrome
            Dim fillTop = Color.FromArgb(255, 250, 252, 255)
            Dim fillBottom = Color.FromArgb(255, 232, 238, 248)
            Dim border = Color.FromArgb(150, 135, 148, 170)
            Dim text = Color.FromArgb(255, 34, 42, 56)
            Dim glyph = Color.FromArgb(220, 64, 76, 96)
            Dim wash = Color.FromArgb(0, 255, 255, 255)
            Dim focusRing = Color.FromArgb(168, 72, 130, 220)

            Select Case state
                Case DRAVOLIOMenuButtonChromeState.Disabled
                    ' Disabled pulls both gradient stops toward light grey and keeps the RGB of
                    ' border, text and glyph while lowering only their alpha through
                    ' Color.FromArgb(alpha, color).
                    fillTop = Blend(fillTop, Color.FromArgb(245, 245, 245), 0.62F)
                    fillBottom = Blend(fillBottom, Color.FromArgb(232, 232, 232), 0.7F)
                    border = Color.FromArgb(92, border)
                    text = Color.FromArgb(145, text)
                    glyph = Color.FromArgb(122, glyph)

                Case DRAVOLIOMenuButtonChromeState.Pressed
                    fillTop = Blend(fillTop, Color.FromArgb(210, 222, 242), 0.36F)
                    fillBottom = Blend(fillBottom, Color.FromArgb(190, 208, 236), 0.34F)
                    border = Color.FromArgb(186, 82, 116, 176)
                    wash = Color.FromArgb(22, 70, 110, 190)

                ' Focused shares the Hover look; the focus ring drawn in OnPaint is what tells the
                ' two apart.
                Case DRAVOLIOMenuButtonChromeState.Hover,
                     DRAVOLIOMenuButtonChromeState.Focused
                    fillTop = Blend(fillTop, Color.White, 0.2F)
                    fillBottom = Blend(fillBottom, Color.FromArgb(214, 228, 250), 0.22F)
                    border = Color.FromArgb(176, 92, 128, 190)
                    wash = Color.FromArgb(16, 85, 132, 210)

            End Select

            Return New DRAVOLIOMenuButtonChrome(
                fillTop,
                fillBottom,
                border,
                wash,
                text,
                glyph,
                focusRing)
        End Function

        ''' <summary>
        ''' Radius is 28% of the height clamped to 5..10: a height of 29 gives 8.12, a height of 10
        ''' gives 2.8 and becomes 5, a height of 50 gives 14 and becomes 10.
        ''' </summary>
        Friend Shared Function ResolveCornerRadius(bounds As RectangleF) As Single
            Return Math.Max(5.0F, Math.Min(10.0F, bounds.Height * 0.28F))
        End Function

        ''' <summary>
        ''' Width reserved for the chevron: 45% of the height capped at 24, rounded up, never below
        ''' 18. Height 30 gives 13.5, rounded to 14, raised to 18; height 50 gives 22.5, rounded to
        ''' 23; height 60 gives 27, capped at 24.
        ''' </summary>
        Friend Shared Function ResolveGlyphWidth(bounds As Rectangle) As Integer
            If bounds.Height <= 1 Then
                Return 18
            End If

            Return Math.Max(18, CInt(Math.Ceiling(Math.Min(24.0F, bounds.Height * 0.45F))))
        End Function

        ''' <summary>
        ''' The text area is the bounds minus both paddings and the glyph space, placed on the side
        ''' away from the chevron. With width 120, paddings 8 and 8 and glyph 18, left-to-right
        ''' gives x = Left + 8 and width 86, right-to-left gives x = Left + 26 and width 86.
        ''' Negative paddings count as zero.
        ''' </summary>
        Friend Shared Function ResolveTextRect(bounds As Rectangle,
                                               padding As Padding,
                                               glyphWidth As Integer,
                                               rightToLeft As RightToLeft) As Rectangle
            Dim glyphSpace = Math.Max(18, glyphWidth)
            Dim leftPadding = Math.Max(0, padding.Left)
            Dim rightPadding = Math.Max(0, padding.Right)

            If rightToLeft = RightToLeft.Yes Then
                Return New Rectangle(
                    bounds.Left + leftPadding + glyphSpace,
                    bounds.Top,
                    Math.Max(1, bounds.Width - leftPadding - rightPadding - glyphSpace),
                    bounds.Height)
            End If

            Return New Rectangle(
                bounds.Left + leftPadding,
                bounds.Top,
                Math.Max(1, bounds.Width - leftPadding - rightPadding - glyphSpace),
                bounds.Height)
        End Function

        ''' <summary>
        ''' Single line, vertically centred and ellipsized at the end so long text never runs under
        ''' the chevron; right-to-left adds RTL reading order and right alignment.
        ''' </summary>
        Friend Shared Function ResolveTextFlags(rightToLeft As RightToLeft) As TextFormatFlags
            Dim flags = TextFormatFlags.EndEllipsis Or
                        TextFormatFlags.SingleLine Or
                        TextFormatFlags.VerticalCenter

            If rightToLeft = RightToLeft.Yes Then
                Return flags Or TextFormatFlags.RightToLeft Or TextFormatFlags.Right
            End If

            ' TextFormatFlags.Default is zero, so this leaves the flags unchanged and
            ' left-to-right text stays left aligned.
            Return flags Or TextFormatFlags.Default
        End Function

        ''' <summary>
        ''' The chevron sits on the side opposite the text, inset by padding plus 7 with a floor of
        ''' 12. Right padding 8 puts the centre 15 px in from the right edge; padding 0 puts it 12
        ''' px in.
        ''' </summary>
        Friend Shared Function ResolveChevronCenterX(bounds As Rectangle,
                                                     padding As Padding,
                                                     rightToLeft As RightToLeft) As Single
            If rightToLeft = RightToLeft.Yes Then
                Return bounds.Left + Math.Max(12.0F, Math.Max(0, padding.Left) + 7.0F)
            End If

            Return bounds.Right - Math.Max(12.0F, Math.Max(0, padding.Right) + 7.0F)
        End Function

        ''' <summary>
        ''' Half-width of the chevron: 18% of the height clamped to 4..6. Height 30 gives 5.4,
        ''' height 20 gives 3.6 and becomes 4, height 40 gives 7.2 and becomes 6.
        ''' </summary>
        Friend Shared Function ResolveChevronSize(bounds As Rectangle) As Single
            Return Math.Max(4.0F, Math.Min(6.0F, bounds.Height * 0.18F))
        End Function

        ''' <summary>
        ''' Linear blend per channel, including alpha, with amount clamped to 0..1. Blending a
        ''' channel of 250 toward 255 by 0.2 gives 250 × 0.8 + 255 × 0.2 = 251.
        ''' </summary>
        Private Shared Function Blend(a As Color, b As Color, amount As Single) As Color
            Dim t = Math.Max(0.0F, Math.Min(1.0F, amount))
            Dim inverse = 1.0F - t
            Return Color.FromArgb(
                CInt(a.A * inverse + b.A * t),
                CInt(a.R * inverse + b.R * t),
                CInt(a.G * inverse + b.G * t),
                CInt(a.B * inverse + b.B * t))
        End Function
    End Class

    <ToolboxItem(True)>
    <DesignerCategory("Code")>
    Public Class DRAVOLIOMenuButton
        Inherits Button
        Implements IMASMenuTrigger

        ''' <summary>
        ''' Source of the popup service and of the coordinate space used for the menu anchor; while
        ''' it is Nothing the menu can never open.
        ''' </summary>
        Private _rootHost As DRAVOLIOSkiaRootHost
        ''' <summary>
        ''' Created lazily from _rootHost and replaced whenever the host is assigned; Nothing while
        ''' there is no host.
        ''' </summary>
        Private _menuService As DropDownMenuPopupService
        Private _menuBuilder As Action(Of DRAVOLIODropDownMenuBuilder)
        Private _commandHandler As Action(Of String)
        ''' <summary>
        ''' Hover and press flags feed ResolveState at paint time; each handler that changes them
        ''' calls Invalidate so the new look is drawn.
        ''' </summary>
        Private _isHovering As Boolean
        Private _isPressing As Boolean

        ''' <summary>
        ''' Size and padding come from the shared menu button metrics, rounded up to whole pixels by
        ''' ToWinFormsPixels with no scaling applied here. AutoSize is off so these sizes hold. The
        ''' flat, borderless, transparent base look keeps the Button from drawing its own chrome
        ''' under the custom painting.
        ''' </summary>
        Public Sub New()
            Dim defaultSizeDip = DRAVOLIOIntrinsicControlSizeMetrics.ResolveMenuButtonDefaultSize()
            Dim minimumSizeDip = DRAVOLIOIntrinsicControlSizeMetrics.ResolveMenuButtonMinimumSize()
            Dim contentInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateMenuButtonContentInset()

            Text = "Menu"
            AutoSize = False
            Width = ToWinFormsPixels(defaultSizeDip.Width)
            Height = ToWinFormsPixels(defaultSizeDip.Height)
            MinimumSize = New Drawing.Size(
                ToWinFormsPixels(minimumSizeDip.Width),
                ToWinFormsPixels(minimumSizeDip.Height))
            Padding = New Padding(
                ToWinFormsPixels(contentInset.Left),
                ToWinFormsPixels(contentInset.Top),
                ToWinFormsPixels(contentInset.Right),
                ToWinFormsPixels(contentInset.Bottom))
            TextAlign = ContentAlignment.MiddleCenter
            UseVisualStyleBackColor = False
            FlatStyle = FlatStyle.Flat
            FlatAppearance.BorderSize = 0
            BackColor = Color.Transparent
            Cursor = Cursors.Hand
            ' UserPaint with AllPaintingInWmPaint hands all drawing to OnPaint, double buffering
            ' avoids flicker, and ResizeRedraw repaints on resize because radius, text area and
            ' chevron all depend on the size.
            SetStyle(ControlStyles.AllPaintingInWmPaint Or
                     ControlStyles.OptimizedDoubleBuffer Or
                     ControlStyles.ResizeRedraw Or
                     ControlStyles.SupportsTransparentBackColor Or
                     ControlStyles.UserPaint,
                     True)
        End Sub

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        <Obsolete("RootHost is a raw wiring property kept for compatibility. Prefer DRAVOLIOApplicationWindow.Shell.CreateMenuButton or DRAVOLIOApplicationWindow.Shell.BindMenuButton.")>
        Friend Property RootHost As DRAVOLIOSkiaRootHost
            Get
                Return _rootHost
            End Get
            Set(value As DRAVOLIOSkiaRootHost)
                ' Every assignment, even of the same host, closes any open menu and builds a fresh
                ' popup service, because RebuildMenuService always discards the previous one.
                _rootHost = value
                RebuildMenuService()
            End Set
        End Property

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property MenuBuilder As Action(Of DRAVOLIODropDownMenuBuilder) Implements IMASMenuTrigger.MenuBuilder
            Get
                Return _menuBuilder
            End Get
            Set(value As Action(Of DRAVOLIODropDownMenuBuilder))
                ' Reassigning the same delegate returns early so an open menu is not closed for no
                ' change.
                If ReferenceEquals(_menuBuilder, value) Then
                    Return
                End If

                ' Any open menu was built by the old delegate, so it is closed before the new
                ' builder is stored.
                CloseMenu()
                _menuBuilder = value
                Invalidate()
            End Set
        End Property

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property CommandHandler As Action(Of String) Implements IMASMenuTrigger.CommandHandler
            Get
                Return _commandHandler
            End Get
            Set(value As Action(Of String))
                If ReferenceEquals(_commandHandler, value) Then
                    Return
                End If

                ' Unlike MenuBuilder, changing the handler leaves an open menu alone; ShowMenu
                ' passes the handler current at the time the menu opens.
                _commandHandler = value
            End Set
        End Property

        Public Shared Function Create() As DRAVOLIOMenuButton
            Return New DRAVOLIOMenuButton()
        End Function

        Friend Shared Function [Default]() As DRAVOLIOMenuButton
            Return Create()
        End Function

        <Obsolete("WithRootHost is a raw wiring shortcut kept for compatibility. Prefer DRAVOLIOApplicationWindow.Shell.CreateMenuButton or DRAVOLIOApplicationWindow.Shell.BindMenuButton.")>
        Friend Function WithRootHost(host As DRAVOLIOSkiaRootHost) As DRAVOLIOMenuButton
            _rootHost = host
            RebuildMenuService()
            Return Me
        End Function

        ''' <summary>
        ''' Same wiring as WithRootHost: store the host, rebuild the service, return the button for
        ''' chaining.
        ''' </summary>
        Friend Function BindToShellRootHost(host As DRAVOLIOSkiaRootHost) As DRAVOLIOMenuButton
            _rootHost = host
            RebuildMenuService()
            Return Me
        End Function

        Public Function WithText(text As String) As DRAVOLIOMenuButton
            Me.Text = DRAVOLIOMenuButtonChromePolicy.NormalizeText(text)
            Return Me
        End Function

        ''' <summary>
        ''' Resolves a size intent against the menu button's default and minimum sizes, with an
        ''' unbounded available size in both the measure and context arguments. The desired size is
        ''' rounded up to whole pixels and then passes through the integer WithSize, so SafeWidth
        ''' and SafeHeight apply their own limits last.
        ''' </summary>
        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOMenuButton
            Dim defaultSizeDip = DRAVOLIOIntrinsicControlSizeMetrics.ResolveMenuButtonDefaultSize()
            Dim minSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveMenuButtonMinimumSize()
            Dim result = DRAVOLIOSizeResolver.FromMeasured(
                defaultSizeDip,
                minSize,
                New SkiaSharp.SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                sizeIntent,
                New DRAVOLIOSizeContext(
                    New SkiaSharp.SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                    DRAVOLIOControlDensity.Default,
                    1.0F,
                    Nothing),
                False,
                False,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateMenuButtonContentInset(),
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)

            Return WithSize(
                ToWinFormsPixels(result.DesiredSize.Width),
                ToWinFormsPixels(result.DesiredSize.Height))
        End Function

        Friend Function WithDefaultSize() As DRAVOLIOMenuButton
            Return WithSize(DRAVOLIOSize.Default)
        End Function

        Friend Function WithCompactSize() As DRAVOLIOMenuButton
            Return WithSize(DRAVOLIOSize.Compact)
        End Function

        Friend Function WithLargeSize() As DRAVOLIOMenuButton
            Return WithSize(DRAVOLIOSize.Large)
        End Function

        Friend Function WithFillWidthSize() As DRAVOLIOMenuButton
            Return WithSize(DRAVOLIOSize.FillWidth)
        End Function

        Friend Function WithHugContentSize() As DRAVOLIOMenuButton
            Return WithSize(DRAVOLIOSize.HugContent)
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithSize(width As Integer, height As Integer) As DRAVOLIOMenuButton
            Me.Width = SafeWidth(width)
            Me.Height = SafeHeight(height)
            Return Me
        End Function

        Friend Function WithBounds(x As Integer, y As Integer, width As Integer, height As Integer) As DRAVOLIOMenuButton
            ' SetBounds applies location and size together in one call.
            SetBounds(x, y, SafeWidth(width), SafeHeight(height))
            Return Me
        End Function

        ''' <summary>
        ''' Replaces the whole builder, so calling it after WithAction, WithSeparator or WithSubMenu
        ''' discards the items those calls added.
        ''' </summary>
        Public Function WithMenu(buildMenu As Action(Of DRAVOLIODropDownMenuBuilder)) As DRAVOLIOMenuButton
            MenuBuilder = buildMenu
            Return Me
        End Function

        Friend Function OnCommand(handler As Action(Of String)) As DRAVOLIOMenuButton
            CommandHandler = handler
            Return Me
        End Function

        Public Function WithAction(
            text As String,
            commandId As String,
            Optional handler As Action = Nothing,
            Optional enabled As Boolean = True,
            Optional shortcutText As String = "",
            Optional intent As DRAVOLIODropDownMenuItemIntent = DRAVOLIODropDownMenuItemIntent.Default) As DRAVOLIOMenuButton

            ' Each call wraps the builder that exists now: the new lambda runs the earlier chain
            ' first and then adds its own item, so items appear in call order. Each call also
            ' produces a new delegate, so the MenuBuilder setter closes any open menu.
            Dim previous = MenuBuilder
            MenuBuilder =
                Sub(menu)
                    previous?.Invoke(menu)
                    menu.AddAction(text, commandId, handler, enabled, shortcutText, intent)
                End Sub

            Return Me
        End Function

        Public Function WithSeparator() As DRAVOLIOMenuButton
            Dim previous = MenuBuilder
            MenuBuilder =
                Sub(menu)
                    previous?.Invoke(menu)
                    menu.AddSeparator()
                End Sub

            Return Me
        End Function

        Public Function WithSubMenu(
            text As String,
            configure As Action(Of DRAVOLIODropDownMenuBuilder),
            Optional enabled As Boolean = True) As DRAVOLIOMenuButton

            Dim previous = MenuBuilder
            MenuBuilder =
                Sub(menu)
                    previous?.Invoke(menu)
                    menu.AddSubMenu(text, configure, enabled)
                End Sub

            Return Me
        End Function

        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            MyBase.OnMouseEnter(e)
            _isHovering = True
            Invalidate()
        End Sub

        ''' <summary>
        ''' Clearing the press flag here stops the pressed look from sticking when the pointer
        ''' leaves with the button still down.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            MyBase.OnMouseLeave(e)
            _isHovering = False
            _isPressing = False
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            ' The pressed look is shown only for the left button and only when the menu could
            ' actually open, so an unwired button never looks pressed.
            If e IsNot Nothing AndAlso e.Button = MouseButtons.Left AndAlso CanShowMenu() Then
                _isPressing = True
                Invalidate()
            End If
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            ' Only repaint if a press was actually being shown.
            If _isPressing Then
                _isPressing = False
                Invalidate()
            End If
        End Sub

        Protected Overrides Sub OnEnabledChanged(e As EventArgs)
            MyBase.OnEnabledChanged(e)
            ' Both flags are cleared on any enabled change so a re-enabled button does not come
            ' back hovered or pressed from stale mouse state.
            _isHovering = False
            _isPressing = False
            If Not Enabled Then
                CloseMenu()
            End If

            Invalidate()
        End Sub

        Protected Overrides Sub OnGotFocus(e As EventArgs)
            MyBase.OnGotFocus(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnLostFocus(e As EventArgs)
            MyBase.OnLostFocus(e)
            ' Losing focus mid-press would otherwise leave the pressed look with no mouse-up to
            ' clear it.
            _isPressing = False
            Invalidate()
        End Sub

        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            MyBase.OnVisibleChanged(e)
            ' A hidden button can no longer anchor its menu, so the menu is closed.
            If Not Visible Then
                CloseMenu()
            End If
        End Sub

        Protected Overrides Sub OnParentChanged(e As EventArgs)
            MyBase.OnParentChanged(e)
            If Parent Is Nothing Then
                CloseMenu()
            End If
        End Sub

        Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
            ' Closes the menu before the base handler runs, while the control still has its
            ' handle.
            CloseMenu()
            MyBase.OnHandleDestroyed(e)
        End Sub

        ''' <summary>
        ''' Escape always closes, even with no menu open, and wins over the open keys. Both handled
        ''' branches mark the key handled and suppressed and return before MyBase.OnKeyDown, so the
        ''' base Button does not process these keys itself.
        ''' </summary>
        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e IsNot Nothing Then
                If DRAVOLIOMenuButtonChromePolicy.ShouldCloseFromKey(e.KeyCode) Then
                    CloseMenu()
                    _isPressing = False
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Invalidate()
                    Return
                End If

                If DRAVOLIOMenuButtonChromePolicy.ShouldOpenFromKey(e.KeyCode, e.Alt) AndAlso
                   CanShowMenu() Then
                    ' The press flag is raised only around the ShowMenu call and cleared before
                    ' Invalidate, so the repaint after a key open shows the unpressed state.
                    _isPressing = True
                    ShowMenu()
                    _isPressing = False
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Invalidate()
                    Return
                End If
            End If

            MyBase.OnKeyDown(e)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            ' Drawing order matters: gradient fill, then the wash over it, then the border, then
            ' the focus ring, and finally text and chevron on top.
            If e Is Nothing OrElse e.Graphics Is Nothing Then
                Return
            End If

            Dim g = e.Graphics
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit

            Dim clientBounds = ClientRectangle
            If clientBounds.Width <= 1 OrElse clientBounds.Height <= 1 Then
                Return
            End If

            ' Offsetting by half a pixel centres the 1 px border on pixel rows, and shrinking by 1
            ' keeps the right and bottom strokes inside the client area: a 100 × 30 client gives a
            ' rectangle from 0.5 to 99.5 wide and 0.5 to 29.5 tall.
            Dim visibleBounds = New RectangleF(0.5F,
                                               0.5F,
                                               CSng(Math.Max(1, clientBounds.Width - 1)),
                                               CSng(Math.Max(1, clientBounds.Height - 1)))
            Dim state = DRAVOLIOMenuButtonChromePolicy.ResolveState(Enabled, _isHovering, _isPressing, Focused)
            Dim cornerRadius = DRAVOLIOMenuButtonChromePolicy.ResolveCornerRadius(visibleBounds)
            Dim chrome = DRAVOLIOMenuButtonChromePolicy.ResolveChrome(state)

            Using path = CreateRoundedRectanglePath(visibleBounds, cornerRadius)
                Using fillBrush = New LinearGradientBrush(
                    visibleBounds,
                    chrome.FillTop,
                    chrome.FillBottom,
                    LinearGradientMode.Vertical)
                    g.FillPath(fillBrush, path)
                End Using

                Using washBrush = New SolidBrush(chrome.Wash)
                    g.FillPath(washBrush, path)
                End Using

                Using borderPen = New Pen(chrome.Border, 1.0F)
                    g.DrawPath(borderPen, path)
                End Using

                ' The ring is drawn only when focused and Windows says focus cues should show,
                ' such as after keyboard navigation.
                If Focused AndAlso ShowFocusCues Then
                    Dim focusBounds = visibleBounds
                    ' Insets the ring by 2.5 px on each side and shrinks the radius by 2, floored
                    ' at 1, so it follows the outer curve inside the border.
                    focusBounds.Inflate(-2.5F, -2.5F)
                    Using focusPath = CreateRoundedRectanglePath(
                        focusBounds,
                        Math.Max(1.0F, cornerRadius - 2.0F))
                        Using focusPen = New Pen(chrome.FocusRing, 1.2F)
                            g.DrawPath(focusPen, focusPath)
                        End Using
                    End Using
                End If
            End Using

            ' Text and chevron use the integer client bounds, not the half-pixel shape bounds, so
            ' their layout matches ResolveTextRect and ResolveChevronCenterX directly.
            Dim glyphWidth = DRAVOLIOMenuButtonChromePolicy.ResolveGlyphWidth(clientBounds)
            Dim textRect = DRAVOLIOMenuButtonChromePolicy.ResolveTextRect(
                clientBounds,
                Padding,
                glyphWidth,
                RightToLeft)
            Dim textFlags = DRAVOLIOMenuButtonChromePolicy.ResolveTextFlags(RightToLeft)
            TextRenderer.DrawText(
                g,
                DRAVOLIOMenuButtonChromePolicy.NormalizeText(Text),
                Font,
                textRect,
                chrome.Text,
                textFlags)

            DrawChevron(g, clientBounds, chrome.Glyph)
        End Sub

        ''' <summary>
        ''' Returns an empty path for zero or negative bounds. NaN, infinite or negative radii
        ''' become 0, and the radius is capped at half the shorter side so opposite arcs never
        ''' overlap.
        ''' </summary>
        Private Shared Function CreateRoundedRectanglePath(pathBounds As RectangleF,
                                                           radius As Single) As GraphicsPath
            Dim path As New GraphicsPath()
            If pathBounds.Width <= 0 OrElse pathBounds.Height <= 0 Then
                Return path
            End If

            Dim r = radius
            If Single.IsNaN(r) OrElse
               Single.IsInfinity(r) OrElse
               r < 0.0F Then
                r = 0.0F
            End If

            r = Math.Min(r, Math.Min(pathBounds.Width, pathBounds.Height) * 0.5F)
            ' At a radius of 0.5 or less the arcs would be invisible, so a plain rectangle is
            ' drawn instead.
            If r <= 0.5F Then
                path.AddRectangle(pathBounds)
                path.CloseFigure()
                Return path
            End If

            Dim diameter = r * 2.0F
            Dim rightArcX = pathBounds.Right - diameter
            Dim bottomArcY = pathBounds.Bottom - diameter
            ' Corners are added clockwise from top-left, each a 90° sweep; GraphicsPath joins
            ' consecutive arcs with straight lines, which form the four edges, and CloseFigure
            ' adds the last edge.
            path.AddArc(pathBounds.Left, pathBounds.Top, diameter, diameter, 180.0F, 90.0F)
            path.AddArc(rightArcX, pathBounds.Top, diameter, diameter, 270.0F, 90.0F)
            path.AddArc(rightArcX, bottomArcY, diameter, diameter, 0.0F, 90.0F)
            path.AddArc(pathBounds.Left, bottomArcY, diameter, diameter, 90.0F, 90.0F)
            path.CloseFigure()
            Return path
        End Function

        Private Sub DrawChevron(g As Graphics, chevronBounds As Rectangle, glyphColor As Color)
            If g Is Nothing OrElse chevronBounds.Width <= 1 OrElse chevronBounds.Height <= 1 Then
                Return
            End If

            Dim centerX = DRAVOLIOMenuButtonChromePolicy.ResolveChevronCenterX(chevronBounds, Padding, RightToLeft)
            ' Moved 1 px below the centre so the V looks vertically balanced against the text.
            Dim centerY = chevronBounds.Top + chevronBounds.Height * 0.5F + 1.0F
            Dim chevronSize = DRAVOLIOMenuButtonChromePolicy.ResolveChevronSize(chevronBounds)

            Using pen = New Pen(glyphColor, 1.45F)
                pen.StartCap = LineCap.Round
                pen.EndCap = LineCap.Round
                pen.LineJoin = LineJoin.Round
                ' Three points form a downward V: with size 5 they are (x − 5, y − 1.75), (x, y +
                ' 2.25) and (x + 5, y − 1.75). Round caps and joins soften the ends and the tip.
                g.DrawLines(pen,
                            New PointF() {
                                New PointF(centerX - chevronSize, centerY - chevronSize * 0.35F),
                                New PointF(centerX, centerY + chevronSize * 0.45F),
                                New PointF(centerX + chevronSize, centerY - chevronSize * 0.35F)
                            })
            End Using
        End Sub

        ''' <summary>
        ''' Mouse clicks toggle the menu through ShowMenu.
        ''' </summary>
        Protected Overrides Sub OnClick(e As EventArgs)
            MyBase.OnClick(e)
            ShowMenu()
        End Sub

        ''' <summary>
        ''' Toggles: if the service already has a menu open it is closed instead. CanShowMenu has
        ''' already required a non-null host, so _rootHost is safe to use after Show; the host is
        ''' asked to repaint so the popup appears.
        ''' </summary>
        Public Sub ShowMenu() Implements IMASMenuTrigger.ShowMenu
            If Not CanShowMenu() Then
                Return
            End If

            EnsureMenuService()
            If _menuService Is Nothing Then
                Return
            End If

            If _menuService.IsOpen Then
                CloseMenu()
                Return
            End If

            ' The builder and handler are read at this moment, so later changes to CommandHandler
            ' apply only from the next open.
            _menuService.Show(GetMenuAnchorRectPx(), _menuBuilder, _commandHandler, Nothing)
            _rootHost.RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Without a service there is nothing to close; the host repaint is skipped when no host is
        ''' set.
        ''' </summary>
        Public Sub CloseMenu() Implements IMASMenuTrigger.CloseMenu
            If _menuService Is Nothing Then
                Return
            End If

            _menuService.Close()
            If _rootHost IsNot Nothing Then
                _rootHost.RequestInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Converts the button's top-left corner to screen coordinates and then into the host's
        ''' client pixels, using the control's Width and Height for the size. Returns SKRect.Empty
        ''' when no host is assigned.
        ''' </summary>
        Public Function GetMenuAnchorRectPx() As SkiaSharp.SKRect Implements IMASMenuTrigger.GetMenuAnchorRectPx
            If _rootHost Is Nothing Then
                Return SkiaSharp.SKRect.Empty
            End If

            Dim screenPoint = PointToScreen(New Drawing.Point(0, 0))
            Dim clientPoint = _rootHost.ScreenToClientPx(screenPoint)
            Return New SkiaSharp.SKRect(
                clientPoint.X,
                clientPoint.Y,
                clientPoint.X + Width,
                clientPoint.Y + Height)
        End Function

        Private Sub EnsureMenuService()
            If _menuService Is Nothing Then
                RebuildMenuService()
            End If
        End Sub

        ''' <summary>
        ''' The old service is closed before it is dropped so no popup stays open without an owner.
        ''' With no host, _menuService stays Nothing and CloseMenu becomes a no-op.
        ''' </summary>
        Private Sub RebuildMenuService()
            If _menuService IsNot Nothing Then
                _menuService.Close()
            End If

            _menuService = Nothing
            If _rootHost IsNot Nothing Then
                _menuService = _rootHost.CreateDropDownMenuPopupServiceCore(Nothing)
            End If
        End Sub

        Private Function CanShowMenu() As Boolean
            Return DRAVOLIOMenuButtonChromePolicy.CanShowMenu(
                DesignMode,
                Enabled,
                _rootHost IsNot Nothing,
                _menuBuilder IsNot Nothing)
        End Function

        Private Shared Function SafeWidth(value As Integer) As Integer
            Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveMenuButtonWidth(value)
        End Function

        Private Shared Function SafeHeight(value As Integer) As Integer
            Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveMenuButtonHeight(value)
        End Function

        ''' <summary>
        ''' Rounds up and clamps at zero: 31.2 becomes 32, and -3 becomes 0.
        ''' </summary>
        Private Shared Function ToWinFormsPixels(value As Single) As Integer
            Return Math.Max(0, CInt(Math.Ceiling(value)))
        End Function
    End Class
End Namespace
