' Implements a two-part split button: a main segment that runs a primary command and raises Click,
' and a menu segment that opens a drop-down popup built from a composable builder delegate. Render
' and the pointer and keyboard handlers all cache the latest JalriRexContext and pixel bounds; the
' menu code later reuses them to find the DPI, the theme context and the anchor rectangle when no
' live context is at hand. Hover, press, keyboard-segment and menu-open flags are shared between
' input handling and Render, which turns them into per-segment button states. The popup service is
' created lazily from the bound runtime services and is recreated whenever that runtime changes.
' OnMenuClosedInternal is the single reset path after any close, whether the service reports it or
' CloseMenu forces it.
Option Strict On
Option Explicit On
Option Infer Off

Imports ZenleNor.Architecture
Imports ZenleNor.Components.DropDownMenu
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.FloatRuntime
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values.DRAVOLIOTypography
Imports SkiaSharp
Imports System.Windows.Forms

Namespace ZenleNor.Components

    ''' <summary>
    ''' SplitButton design-level component with official DRAVOLIO semantic contract binding.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOSplitButton
        Inherits DRAVOLIOControlBase
        Implements IMASTooltipProvider
        Implements IMASMenuTrigger
        Implements IMASControlRuntimeServicesConsumer
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract
        Implements IMASLayoutSemanticBoundsProvider

        Private Shared ReadOnly _splitContract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOSplitButton))

        ''' <summary>
        ''' Both segments are painted with the plain button's contract, so they follow regular
        ''' button styling rather than a separate split-button look.
        ''' </summary>
        Private Shared ReadOnly _buttonRenderContract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOButton))

        ''' <summary>
        ''' One renderer instance draws both segments on every frame and is released in Dispose.
        ''' </summary>
        Private ReadOnly _renderer As New DRAVOLIOButtonRenderer()

        Private _text As String = String.Empty
        Private _tooltip As String = String.Empty
        Private _intent As DRAVOLIOButtonIntent = DRAVOLIOButtonIntent.Default
        ''' <summary>
        ''' Runs before the Click event in PerformClick and receives this button, so one handler can
        ''' serve many buttons.
        ''' </summary>
        Private _mainCommand As Action(Of DRAVOLIOSplitButton)
        ''' <summary>
        ''' Rebuilt into a popup on each ShowMenu; the With* helpers wrap it so that items
        ''' accumulate in call order.
        ''' </summary>
        Private _menuBuilder As Action(Of DRAVOLIODropDownMenuBuilder)
        ''' <summary>
        ''' Receives the trimmed, non-empty command id of a chosen menu item through
        ''' InvokeMenuCommand.
        ''' </summary>
        Private _commandHandler As Action(Of String)
        Private _drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor)
        ''' <summary>
        ''' Used in place of _drawIcon for the main segment's emphasis drawing; when Nothing, Render
        ''' passes _drawIcon for both.
        ''' </summary>
        Private _drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor)
        Private _iconPlacement As DRAVOLIOButtonIconPlacement = DRAVOLIOButtonIconPlacement.Left

        Private _hoverMain As Boolean
        Private _hoverMenu As Boolean
        Private _pressedMain As Boolean
        Private _pressedMenu As Boolean
        ''' <summary>
        ''' Set only around ShowMenu and cleared by OnMenuClosedInternal; IsMenuOpen also checks the
        ''' live service, so this flag alone is not the truth.
        ''' </summary>
        Private _isMenuOpen As Boolean
        ''' <summary>
        ''' Which segment the keyboard acts on; pointer presses, ShowMenu and the arrow keys change
        ''' it, a menu close resets it to Main, and Render draws focus only on this segment.
        ''' </summary>
        Private _keyboardSegment As DRAVOLIOSplitButtonSegment = DRAVOLIOSplitButtonSegment.Main

        ''' <summary>
        ''' Snapped bounds from the last Render, used as the second fallback for the menu anchor.
        ''' </summary>
        Private _lastPixelBounds As SKRect
        ''' <summary>
        ''' Most recent context from rendering or input; ResolveThemeContext prefers it over asking
        ''' the host.
        ''' </summary>
        Private _lastContext As JalriRexContext

        Private _runtimeServices As DRAVOLIOControlRuntimeServices
        Private _menuService As DropDownMenuPopupService
        ''' <summary>
        ''' The float runtime the cached _menuService was built for; a different runtime forces a
        ''' new service.
        ''' </summary>
        Private _menuRuntime As DRAVOLIOFloatRuntime

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Routes through the Text setter, so the value is normalized exactly as later assignments
        ''' are.
        ''' </summary>
        Public Sub New(text As String)
            Me.New()
            Me.Text = text
        End Sub

        ''' <summary>
        ''' Unlike New(text), Nothing skips the setter and leaves the empty default untouched.
        ''' </summary>
        Public Shared Function Create(Optional text As String = Nothing) As DRAVOLIOSplitButton
            Dim button As New DRAVOLIOSplitButton()
            If text IsNot Nothing Then
                button.Text = text
            End If
            Return button
        End Function

        Friend Shared Function [Default]() As DRAVOLIOSplitButton
            Return Create(Nothing)
        End Function

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                ' The value is normalized first, and the ordinal compare then skips work when
                ' nothing visible changes. Text drives measurement, so the layout slot is
                ' invalidated as well as the visual.
                Dim normalized As String = DRAVOLIOSplitButtonSegmentPolicy.NormalizeText(value)
                If String.Equals(_text, normalized, StringComparison.Ordinal) Then Return
                _text = normalized
                InvalidateLayoutSlotInternal()
                InvalidateVisual()
            End Set
        End Property

        Public Shadows Property Tooltip As String Implements IMASTooltipProvider.Tooltip
            Get
                Return _tooltip
            End Get
            Set(value As String)
                ' The tooltip affects neither layout nor painting, so no invalidation follows.
                Dim normalized As String = DRAVOLIOSplitButtonSegmentPolicy.NormalizeTooltip(value)
                If String.Equals(_tooltip, normalized, StringComparison.Ordinal) Then Return
                _tooltip = normalized
            End Set
        End Property

        Public Property Intent As DRAVOLIOButtonIntent
            Get
                Return _intent
            End Get
            Set(value As DRAVOLIOButtonIntent)
                ' Intent changes only colors, so only the visual is invalidated and not the
                ' layout.
                Dim normalized As DRAVOLIOButtonIntent = DRAVOLIOSplitButtonSegmentPolicy.NormalizeIntent(value)
                If _intent = normalized Then Return
                _intent = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property MainCommand As Action(Of DRAVOLIOSplitButton)
            Get
                Return _mainCommand
            End Get
            Set(value As Action(Of DRAVOLIOSplitButton))
                ' Change is detected by reference, so assigning the same delegate instance again
                ' raises no CommandChanged.
                If ReferenceEquals(_mainCommand, value) Then Return
                _mainCommand = value
                RaiseEvent CommandChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property MenuBuilder As Action(Of DRAVOLIODropDownMenuBuilder) Implements IMASMenuTrigger.MenuBuilder
            Get
                Return _menuBuilder
            End Get
            Set(value As Action(Of DRAVOLIODropDownMenuBuilder))
                If ReferenceEquals(_menuBuilder, value) Then Return
                ' Any open popup was built from the old delegate, so it is closed before the swap.
                ' Because the With* helpers assign through this setter, each helper call also
                ' closes an open menu.
                If IsMenuOpen Then
                    CloseMenu()
                End If

                _menuBuilder = value
                InvalidateVisual()
            End Set
        End Property

        Public Property CommandHandler As Action(Of String) Implements IMASMenuTrigger.CommandHandler
            Get
                Return _commandHandler
            End Get
            Set(value As Action(Of String))
                If ReferenceEquals(_commandHandler, value) Then Return
                _commandHandler = value
            End Set
        End Property

        Public ReadOnly Property IsMenuOpen As Boolean
            Get
                ' True only while the local flag is set and a service exists that reports itself
                ' open, so a popup closed behind the button's back reads as closed.
                Return _isMenuOpen AndAlso _menuService IsNot Nothing AndAlso _menuService.IsOpen
            End Get
        End Property

        Public ReadOnly Property HasIcon As Boolean
            Get
                Return _drawIcon IsNot Nothing OrElse _drawIconEmphasis IsNot Nothing
            End Get
        End Property

        Public Property IconPlacement As DRAVOLIOButtonIconPlacement
            Get
                Return _iconPlacement
            End Get
            Set(value As DRAVOLIOButtonIconPlacement)
                Dim normalized As DRAVOLIOButtonIconPlacement = DRAVOLIOSplitButtonSegmentPolicy.NormalizeIconPlacement(value)
                If _iconPlacement = normalized Then Return
                _iconPlacement = normalized
                InvalidateLayoutSlotInternal()
                InvalidateVisual()
            End Set
        End Property

        Public Event Click As EventHandler
        Public Event CommandChanged As EventHandler
        Public Event MenuOpening As EventHandler
        Public Event MenuClosed As EventHandler

        Public Sub PerformClick()
            ' CanActivate is the single gate, so disabled or hidden buttons neither run the
            ' command nor raise Click.
            If Not CanActivate() Then Return

            ' The command and the Click event each have their own guard, so an exception in
            ' MainCommand still lets Click handlers run.
            If _mainCommand IsNot Nothing Then
                Try
                    _mainCommand.Invoke(Me)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowBoundary(
                        ex,
                        "DRAVOLIOSplitButton.MainCommand",
                        DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                End Try
            End If

            Try
                RaiseEvent Click(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOSplitButton.Click",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            InvalidateVisual()
        End Sub

        Public Function CanActivate() As Boolean
            Return DRAVOLIOSplitButtonSegmentPolicy.CanActivate(Enabled, Visible)
        End Function

        ''' <summary>
        ''' Always invalidates layout even when given the same delegates, because icon presence
        ''' changes the desired width by the icon inset.
        ''' </summary>
        Public Sub SetIcon(
            drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor),
            Optional drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing)
            _drawIcon = drawIcon
            _drawIconEmphasis = drawIconEmphasis
            InvalidateLayoutSlotInternal()
            InvalidateVisual()
        End Sub

        Public Sub ClearIcon()
            ' Returns early when no icon is set, so repeated clears cause no relayout.
            If _drawIcon Is Nothing AndAlso _drawIconEmphasis Is Nothing Then Return
            _drawIcon = Nothing
            _drawIconEmphasis = Nothing
            InvalidateLayoutSlotInternal()
            InvalidateVisual()
        End Sub

        Public Sub ShowMenu() Implements IMASMenuTrigger.ShowMenu
            ' The segment becomes Menu before the service is checked, so keyboard focus moves to
            ' the chevron even when no popup can open.
            If Not Enabled OrElse Not Visible OrElse MenuBuilder Is Nothing Then Return
            _keyboardSegment = DRAVOLIOSplitButtonSegment.Menu

            Dim service As DropDownMenuPopupService = EnsureMenuService()
            If service Is Nothing Then Return
            ' Acts as a toggle: activating the menu segment while the popup is open closes it
            ' instead of reopening.
            If service.IsOpen Then
                CloseMenu()
                Return
            End If

            Dim bounds As SKRect = GetMenuAnchorRectPx()
            ' A degenerate anchor (one pixel or less in either dimension) means the button has no
            ' usable placement yet, so nothing opens and MenuOpening is not raised.
            If bounds.IsEmpty OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            Try
                RaiseEvent MenuOpening(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOSplitButton.MenuOpening",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            ' The flag is set before Show, so if the service raises Closed during Show,
            ' OnMenuClosedInternal sees wasOpen and raises MenuClosed. The check after Show clears
            ' the flag when the popup did not stay open.
            Try
                _isMenuOpen = True
                service.Show(bounds, MenuBuilder, AddressOf InvokeMenuCommand, Nothing)
                If Not service.IsOpen Then _isMenuOpen = False
                InvalidateVisual()
            Catch ex As Exception
                _isMenuOpen = False
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOSplitButton.ShowMenu")
                InvalidateVisual()
            End Try
        End Sub

        Public Sub CloseMenu() Implements IMASMenuTrigger.CloseMenu
            ' With no service ever created there is nothing to close, and OnMenuClosedInternal is
            ' not run either.
            If _menuService Is Nothing Then Return

            ' Finally runs the reset even if Close throws. If Close also raises the service's
            ' Closed event, the reset runs twice, but MenuClosed fires only once because the
            ' second pass sees the flag already cleared.
            Try
                _menuService.Close()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOSplitButton.CloseMenu")
            Finally
                OnMenuClosedInternal()
            End Try
        End Sub

        ''' <summary>
        ''' Tries three sources in order: the layout anchor bounds at the resolved DPI, then the
        ''' snapped bounds from the last Render, then bounds computed from a theme context. Each of
        ''' the first two must be wider and taller than one pixel to count.
        ''' </summary>
        Public Function GetMenuAnchorRectPx() As SKRect Implements IMASMenuTrigger.GetMenuAnchorRectPx
            Dim dpi As Single = ResolveDpi()
            Dim layoutBounds As SKRect = GetLayoutFloatAnchorBoundsPxInternal(dpi)
            If layoutBounds.Width > 1.0F AndAlso layoutBounds.Height > 1.0F Then
                Return layoutBounds
            End If
            If _lastPixelBounds.Width > 1.0F AndAlso _lastPixelBounds.Height > 1.0F Then
                Return _lastPixelBounds
            End If
            Return GetPixelBoundsSafe()
        End Function

        Public Function WithText(value As String) As DRAVOLIOSplitButton
            Text = value
            Return Me
        End Function

        Public Function WithTooltip(value As String) As DRAVOLIOSplitButton
            Tooltip = value
            Return Me
        End Function

        Public Function WithIntent(value As DRAVOLIOButtonIntent) As DRAVOLIOSplitButton
            Intent = value
            Return Me
        End Function

        Public Function WithPrimaryCommand(action As Action(Of DRAVOLIOSplitButton)) As DRAVOLIOSplitButton
            MainCommand = action
            Return Me
        End Function

        Public Function WithMenu(buildMenu As Action(Of DRAVOLIODropDownMenuBuilder)) As DRAVOLIOSplitButton
            MenuBuilder = buildMenu
            Return Me
        End Function

        Public Function OnCommand(commandHandler As Action(Of String)) As DRAVOLIOSplitButton
            Me.CommandHandler = commandHandler
            Return Me
        End Function

        Public Function WithAction(
            text As String,
            commandId As String,
            Optional handler As Action = Nothing,
            Optional enabled As Boolean = True,
            Optional shortcutText As String = "",
            Optional intent As DRAVOLIODropDownMenuItemIntent = DRAVOLIODropDownMenuItemIntent.Default) As DRAVOLIOSplitButton
            ' Wraps the existing builder rather than replacing it: the previous items are added
            ' first, then this action. WithAction("Save", "save").WithSeparator() yields Save and
            ' then a separator. WithMenu, by contrast, discards everything built so far.
            Dim previous As Action(Of DRAVOLIODropDownMenuBuilder) = MenuBuilder
            MenuBuilder = Sub(menu)
                              previous?.Invoke(menu)
                              menu.AddAction(text, commandId, handler, enabled, shortcutText, intent)
                          End Sub
            Return Me
        End Function

        Public Function WithSeparator() As DRAVOLIOSplitButton
            ' Same chaining as WithAction: prior items first, then the separator.
            Dim previous As Action(Of DRAVOLIODropDownMenuBuilder) = MenuBuilder
            MenuBuilder = Sub(menu)
                              previous?.Invoke(menu)
                              menu.AddSeparator()
                          End Sub
            Return Me
        End Function

        Public Function WithSubMenu(
            text As String,
            configure As Action(Of DRAVOLIODropDownMenuBuilder),
            Optional enabled As Boolean = True) As DRAVOLIOSplitButton
            ' The configure delegate is captured and runs each time the menu is built, not at the
            ' moment of this call.
            Dim previous As Action(Of DRAVOLIODropDownMenuBuilder) = MenuBuilder
            MenuBuilder = Sub(menu)
                              previous?.Invoke(menu)
                              menu.AddSubMenu(text, configure, enabled)
                          End Sub
            Return Me
        End Function

        Public Function WithIcon(
            drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor),
            Optional drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing) As DRAVOLIOSplitButton
            SetIcon(drawIcon, drawIconEmphasis)
            Return Me
        End Function

        Public Function WithoutIcon() As DRAVOLIOSplitButton
            ClearIcon()
            Return Me
        End Function

        Public Function WithIconPlacement(value As DRAVOLIOButtonIconPlacement) As DRAVOLIOSplitButton
            IconPlacement = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOSplitButton
            SetSize(sizeIntent)
            Return Me
        End Function

        Friend Function SetBounds(bounds As SKRect) As DRAVOLIOSplitButton
            SetLocalLayoutBoundsInternal(bounds)
            Return Me
        End Function

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOSplitButton
            Return SetBounds(bounds)
        End Function

        ''' <summary>
        ''' Swapping services closes any popup on the old runtime and drops the cached service, so
        ''' the next EnsureMenuService builds one against the new runtime. Binding the same instance
        ''' again is a no-op.
        ''' </summary>
        Friend Sub BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices) Implements IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
            If ReferenceEquals(_runtimeServices, services) Then Return
            CloseMenu()
            _runtimeServices = services
            _menuService = Nothing
            _menuRuntime = Nothing
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Both layout queries run a full intrinsic measure with the control's current SizeIntent,
        ''' and a missing context falls back to a default one.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim measureContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Text is measured in the button style with unbounded width, so the desired width
            ' grows with the whole label.
            Dim textResult As DRAVOLIOTextMeasureResult = DRAVOLIOLayoutTextMeasureGateway.Measure(
                measureContext.IntegrationContext,
                If(_text, String.Empty),
                DRAVOLIOTextStyle.Button,
                Single.PositiveInfinity,
                False)
            Dim desired As SKSize = ResolveDesiredSize(textResult.Size)
            ' Minimum size passed to the resolver: 92 × 35.7.
            Dim minimumSize As New SKSize(Values.ButtonTokens.SplitButtonMinimumWidth, 35.7F)
            ' The inset puts 14 on the leading side and the menu segment's width on the trailing
            ' side, so content sizing accounts for the chevron area. The touch hit overflow is
            ' derived from the desired size and the context density.
            Return DRAVOLIOSizeResolver.FromMeasured(
                desired,
                minimumSize,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                DRAVOLIOSize.Normalize(intent),
                measureContext,
                False,
                False,
                New DRAVOLIOLayoutInset(14.0F, 0.0F, Values.ButtonTokens.SplitButtonMenuWidth, 0.0F),
                DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(desired, measureContext.Density),
                False)
        End Function

        Friend Function ResolveLayoutSemanticBounds(
            outerBounds As SKRect,
            sizeResult As DRAVOLIOSizeResult,
            defaultSlot As DRAVOLIOLayoutSlot) As DRAVOLIOLayoutSemanticBounds Implements IMASLayoutSemanticBoundsProvider.ResolveLayoutSemanticBounds
            Return DRAVOLIOLayoutSemanticBoundsPolicy.ForInteractiveControlSurface(defaultSlot)
        End Function

        ''' <summary>
        ''' Width is the label plus a 26 icon inset when any icon is set, plus 28 of padding, plus
        ''' the menu segment width, floored by the default and minimum tokens. Height is the text
        ''' height plus 9.8, floored at 42 and then 35.7: text 20 high gives max(42, 29.8) = 42,
        ''' while text 40 high gives 49.8.
        ''' </summary>
        Private Function ResolveDesiredSize(measuredTextSize As SKSize) As SKSize
            Dim textWidth As Single = Math.Max(0.0F, measuredTextSize.Width)
            Dim textHeight As Single = Math.Max(0.0F, measuredTextSize.Height)
            Dim iconInset As Single = If(HasIcon, 26.0F, 0.0F)
            Dim minWidth As Single = Math.Max(Values.ButtonTokens.SplitButtonDefaultWidth, textWidth + iconInset + 28.0F + Values.ButtonTokens.SplitButtonMenuWidth)
            Dim minHeight As Single = Math.Max(42.0F, textHeight + 9.8F)
            Return New SKSize(Math.Max(minWidth, Values.ButtonTokens.SplitButtonMinimumWidth), Math.Max(minHeight, 35.7F))
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' Skips drawing entirely for a missing canvas or context, or for bounds of one pixel
            ' or less, leaving the cached context and bounds as they were.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            _lastContext = ctx
            ' Half-pixel snapping keeps the segment edges and the divider crisp, and the snapped
            ' rectangle is what the menu anchor fallback later reuses.
            _lastPixelBounds = PixelSnap.SnapRectHalf(pixelBounds)

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim segmentRects As DRAVOLIOSplitButtonSegmentRects = DRAVOLIOSplitButtonSegmentPolicy.ResolveSegmentRects(
                _lastPixelBounds,
                dpi,
                IsRightToLeft())
            ' If either segment collapses to a pixel or less, neither is drawn, so a half-drawn
            ' split never appears.
            If segmentRects.Main.Width <= 1.0F OrElse segmentRects.Menu.Width <= 1.0F Then Return

            Dim mainState As DRAVOLIOButtonState = DRAVOLIOButtonState.CreateDefault(CanActivate())
            mainState.IsHovered = _hoverMain
            mainState.IsPressed = _pressedMain
            mainState.IsFocused = HasKeyboardFocus AndAlso _keyboardSegment = DRAVOLIOSplitButtonSegment.Main

            Dim menuState As DRAVOLIOButtonState = DRAVOLIOButtonState.CreateDefault(CanActivate())
            ' While the popup is open the menu segment keeps its hovered and focused look even
            ' when the pointer and keyboard focus are elsewhere.
            menuState.IsHovered = _hoverMenu OrElse IsMenuOpen
            menuState.IsPressed = _pressedMenu
            menuState.IsFocused = (HasKeyboardFocus AndAlso _keyboardSegment = DRAVOLIOSplitButtonSegment.Menu) OrElse IsMenuOpen

            Dim mainSpec As New DRAVOLIOButtonSpec(_text, DRAVOLIOButtonPersonality.DRAVOLIO, _intent, False, False, CanActivate())
            Dim menuSpec As New DRAVOLIOButtonSpec(String.Empty, DRAVOLIOButtonPersonality.DRAVOLIO, _intent, False, IsMenuOpen, CanActivate())

            ' Draws the main segment with the user icon; when no emphasis delegate was given, the
            ' normal icon is passed for both slots.
            _renderer.RenderSingle(
                canvas,
                ctx,
                segmentRects.Main,
                dpi,
                mainSpec,
                mainState,
                _buttonRenderContract,
                _drawIcon,
                If(_drawIconEmphasis, _drawIcon),
                _iconPlacement)

            ' The menu segment has empty text and uses the chevron painter for both icon slots.
            _renderer.RenderSingle(
                canvas,
                ctx,
                segmentRects.Menu,
                dpi,
                menuSpec,
                menuState,
                _buttonRenderContract,
                AddressOf DrawChevronIcon,
                AddressOf DrawChevronIcon,
                DRAVOLIOButtonIconPlacement.Left)

            ' Drawn after both segments so the divider sits on top of their backgrounds.
            DrawSegmentDivider(canvas, ctx, segmentRects, dpi)
        End Sub

        ''' <summary>
        ''' Draws a vertical hairline on the menu segment's left edge, inset 6 × dpi at top and
        ''' bottom: at dpi 1.5 the stroke is 1.5 wide and the line starts 9 px below the top.
        ''' Without a text theme it uses translucent gray, otherwise the muted text color at a
        ''' similar alpha.
        ''' </summary>
        Private Sub DrawSegmentDivider(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            rects As DRAVOLIOSplitButtonSegmentRects,
            dpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return

            Dim palette As IMASTextColorTheme = ctx.TextColorTheme
            Dim separatorColor As SKColor = If(
                palette Is Nothing,
                SKColors.Gray.WithAlpha(70),
                palette.MutedText.WithAlpha(75))

            Using paint As New SKPaint()
                paint.IsAntialias = True
                paint.Style = SKPaintStyle.Stroke
                paint.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)
                paint.Color = separatorColor
                canvas.DrawLine(
                    rects.Menu.Left,
                    rects.Menu.Top + 6.0F * dpi,
                    rects.Menu.Left,
                    rects.Menu.Bottom - 6.0F * dpi,
                    paint)
            End Using
        End Sub

        ''' <summary>
        ''' Draws a downward V from two strokes meeting below the center. For a 40 × 30 box at dpi
        ''' 1, halfWidth = max(4, 6.4) = 6.4 and halfHeight = max(2.5, 2.7) = 2.7, with the apex at
        ''' MidY + 1 + 2.7. The DPI floors keep the chevron from shrinking to nothing in small
        ''' boxes.
        ''' </summary>
        Private Sub DrawChevronIcon(canvas As SKCanvas, bounds As SKRect, dpi As Single, color As SKColor)
            If canvas Is Nothing OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            dpi = PixelSnap.SafeDpi(dpi)

            Dim centerX As Single = bounds.MidX
            Dim centerY As Single = bounds.MidY + 1.0F * dpi
            Dim halfWidth As Single = Math.Max(4.0F * dpi, bounds.Width * 0.16F)
            Dim halfHeight As Single = Math.Max(2.5F * dpi, bounds.Height * 0.09F)

            Using paint As New SKPaint()
                paint.IsAntialias = True
                paint.Style = SKPaintStyle.Stroke
                paint.StrokeWidth = Math.Max(1.6F, 1.6F * dpi)
                paint.StrokeCap = SKStrokeCap.Round
                paint.Color = color
                canvas.DrawLine(centerX - halfWidth, centerY - halfHeight, centerX, centerY + halfHeight, paint)
                canvas.DrawLine(centerX, centerY + halfHeight, centerX + halfWidth, centerY - halfHeight, paint)
            End Using
        End Sub

        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            _lastContext = ctx
            ' At most one segment is hovered at a time, and a repaint is requested only when
            ' either flag actually changes.
            Dim hit As DRAVOLIOSplitButtonSegment = HitTestSplit(ctx, ptPx)
            Dim previousHoverMain As Boolean = _hoverMain
            Dim previousHoverMenu As Boolean = _hoverMenu
            _hoverMain = hit = DRAVOLIOSplitButtonSegment.Main
            _hoverMenu = hit = DRAVOLIOSplitButtonSegment.Menu
            If previousHoverMain <> _hoverMain OrElse previousHoverMenu <> _hoverMenu Then
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Only the left button on an activatable control starts a press; returning False lets
            ' other handlers see the event.
            If button <> CInt(MouseButtons.Left) OrElse Not CanActivate() Then Return False
            _lastContext = ctx

            Dim hit As DRAVOLIOSplitButtonSegment = HitTestSplit(ctx, ptPx)
            If hit = DRAVOLIOSplitButtonSegment.None Then Return False

            RequestFocus()
            ' A pointer press also moves the keyboard segment, so later Enter or Space keys act on
            ' the part that was clicked.
            _keyboardSegment = hit
            _pressedMain = hit = DRAVOLIOSplitButtonSegment.Main
            _pressedMenu = hit = DRAVOLIOSplitButtonSegment.Menu
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False
            ' A release is handled only if this control saw the matching press.
            If Not _pressedMain AndAlso Not _pressedMenu Then Return False
            _lastContext = ctx

            Dim wasMainPressed As Boolean = _pressedMain
            Dim wasMenuPressed As Boolean = _pressedMenu
            Dim hit As DRAVOLIOSplitButtonSegment = HitTestSplit(ctx, ptPx)
            _pressedMain = False
            _pressedMenu = False
            InvalidateVisual()

            ' The action fires only when the release lands on the same segment that was pressed:
            ' pressing main and releasing over the menu does nothing. The release is still
            ' consumed (True) in that case.
            If wasMainPressed AndAlso hit = DRAVOLIOSplitButtonSegment.Main Then
                PerformClick()
                Return True
            End If
            If wasMenuPressed AndAlso hit = DRAVOLIOSplitButtonSegment.Menu Then
                ShowMenu()
                Return True
            End If
            Return True
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            ' Returns early when no hover or press is active, which avoids repainting on every
            ' leave.
            If Not _hoverMain AndAlso Not _hoverMenu AndAlso Not _pressedMain AndAlso Not _pressedMenu Then Return
            _hoverMain = False
            _hoverMenu = False
            _pressedMain = False
            _pressedMenu = False
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' A cancelled pointer sequence or lost host focus clears hover and press unconditionally,
        ''' so no segment stays stuck in a pressed look.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            ResetPointerState()
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            ResetPointerState()
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            If Not CanActivate() Then Return False
            _lastContext = ctx

            If keyCode = Keys.Left OrElse keyCode = Keys.Right Then
                ' The policy maps Left and Right to a segment with right-to-left culture in mind.
                ' If the segment does not change, for example at the last segment, the key falls
                ' through to the checks below rather than being consumed.
                Dim nextSegment As DRAVOLIOSplitButtonSegment = DRAVOLIOSplitButtonSegmentPolicy.ResolveKeyboardSegment(
                    _keyboardSegment,
                    keyCode,
                    IsRightToLeft())
                If nextSegment <> _keyboardSegment Then
                    _keyboardSegment = nextSegment
                    RequestFocus()
                    InvalidateVisual()
                    Return True
                End If
            End If

            ' The primary activation key acts on whichever segment holds keyboard focus.
            If DRAVOLIOSplitButtonSegmentPolicy.IsPrimaryActivationKey(keyCode) Then
                RequestFocus()
                If _keyboardSegment = DRAVOLIOSplitButtonSegment.Menu Then
                    ShowMenu()
                Else
                    PerformClick()
                End If
                Return True
            End If

            ' The menu activation key always targets the menu segment, wherever focus was.
            If DRAVOLIOSplitButtonSegmentPolicy.IsMenuActivationKey(keyCode) Then
                RequestFocus()
                _keyboardSegment = DRAVOLIOSplitButtonSegment.Menu
                ShowMenu()
                Return True
            End If

            ' Escape is consumed only while the popup is open; otherwise it is left for other
            ' handlers.
            If keyCode = Keys.Escape AndAlso IsMenuOpen Then
                CloseMenu()
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Both focus kinds are wanted only while the button is visible and enabled.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Visible AndAlso Enabled
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return Visible AndAlso Enabled
        End Function

        Private Function HitTestSplit(ctx As JalriRexContext, ptPx As SKPoint) As DRAVOLIOSplitButtonSegment
            If ctx Is Nothing Then Return DRAVOLIOSplitButtonSegment.None
            ' Uses live pixel bounds from the passed context rather than the cached render bounds,
            ' so hits follow the current layout.
            Return DRAVOLIOSplitButtonSegmentPolicy.HitTest(
                GetPixelBounds(ctx),
                ptPx,
                PixelSnap.SafeDpi(ctx.Dpi),
                IsRightToLeft())
        End Function

        ''' <summary>
        ''' Direction comes from the culture through the policy, not from per-instance state, so
        ''' every split button on a thread shares it.
        ''' </summary>
        Private Shared Function IsRightToLeft() As Boolean
            Return DRAVOLIOSplitButtonSegmentPolicy.IsRightToLeftCulture()
        End Function

        ''' <summary>
        ''' Returns Nothing when no float runtime is bound, and ShowMenu then quietly does nothing.
        ''' The service is cached per runtime, and its Closed event is wired to the shared reset
        ''' path.
        ''' </summary>
        Private Function EnsureMenuService() As DropDownMenuPopupService
            Dim runtime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
            If runtime Is Nothing Then Return Nothing
            If _menuService IsNot Nothing AndAlso ReferenceEquals(_menuRuntime, runtime) Then
                Return _menuService
            End If

            _menuRuntime = runtime
            _menuService = New DropDownMenuPopupService(
                runtime,
                AddressOf ResolveThemeContext,
                AddressOf ResolveViewportBoundsPx,
                "DRAVOLIO.SplitButton.Menu",
                "DRAVOLIO.DropDownMenu")
            AddHandler _menuService.Closed, AddressOf MenuServiceClosed
            Return _menuService
        End Function

        Private Function ResolveFloatRuntime() As DRAVOLIOFloatRuntime
            Return If(_runtimeServices Is Nothing, Nothing, _runtimeServices.TryGetFloatRuntime())
        End Function

        ''' <summary>
        ''' Prefers the context last seen in rendering or input; otherwise asks the host, and any
        ''' exception there yields Nothing.
        ''' </summary>
        Private Function ResolveThemeContext() As JalriRexContext
            If _lastContext IsNot Nothing Then Return _lastContext

            Dim currentHost As ThemeHost = Me.Host
            If currentHost Is Nothing Then Return Nothing
            Try
                Return currentHost.Context
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(
                    ex,
                    "DRAVOLIOSplitButton.ResolveThemeContext")
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Prefers the surface size from the runtime services. Otherwise it derives a viewport from
        ''' the button's own bounds plus a 4 px margin: bounds (100, 200)–(300, 240) give (0,
        ''' 0)–(304, 244). Degenerate bounds give an empty rectangle.
        ''' </summary>
        Private Function ResolveViewportBoundsPx() As SKRect
            Dim viewportSize As SKSizeI = SKSizeI.Empty
            If _runtimeServices IsNot Nothing Then viewportSize = _runtimeServices.TryGetSurfaceSizePx()

            If viewportSize.Width > 1 AndAlso viewportSize.Height > 1 Then
                Return New SKRect(0.0F, 0.0F, viewportSize.Width, viewportSize.Height)
            End If

            Dim bounds As SKRect = GetPixelBoundsSafe()
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return SKRect.Empty
            Return New SKRect(
                0.0F,
                0.0F,
                Math.Max(bounds.Right + 4.0F, bounds.Width),
                Math.Max(bounds.Bottom + 4.0F, bounds.Height))
        End Function

        ''' <summary>
        ''' Returns an empty rectangle instead of throwing when no context can be resolved or the
        ''' bounds lookup fails.
        ''' </summary>
        Private Function GetPixelBoundsSafe() As SKRect
            Dim ctx As JalriRexContext = ResolveThemeContext()
            If ctx Is Nothing Then Return SKRect.Empty
            Try
                Return GetPixelBounds(ctx)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(
                    ex,
                    "DRAVOLIOSplitButton.GetPixelBoundsSafe")
                Return SKRect.Empty
            End Try
        End Function

        ''' <summary>
        ''' Falls back to a DPI of 1.0 when neither a context nor a host is available or the host
        ''' throws.
        ''' </summary>
        Private Function ResolveDpi() As Single
            Dim ctx As JalriRexContext = ResolveThemeContext()
            If ctx IsNot Nothing Then Return PixelSnap.SafeDpi(ctx.Dpi)
            Dim currentHost As ThemeHost = Me.Host
            If currentHost Is Nothing Then Return 1.0F
            Try
                Return PixelSnap.SafeDpi(currentHost.Dpi)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(
                    ex,
                    "DRAVOLIOSplitButton.ResolveDpi")
                Return 1.0F
            End Try
        End Function

        Private Sub InvokeMenuCommand(commandId As String)
            ' Ids are trimmed and blank ones are dropped: "  save " reaches the handler as "save",
            ' while "   " never does.
            Dim value As String = If(commandId, String.Empty).Trim()
            If value.Length = 0 Then Return
            Try
                If _commandHandler IsNot Nothing Then _commandHandler.Invoke(value)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOSplitButton.CommandHandler",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        Private Sub MenuServiceClosed(sender As Object, e As EventArgs)
            OnMenuClosedInternal()
        End Sub

        ''' <summary>
        ''' Single reset path after any close: the menu press is cleared and the keyboard segment
        ''' returns to Main. MenuClosed is raised only when this button had marked the menu open, so
        ''' double resets do not double-fire.
        ''' </summary>
        Private Sub OnMenuClosedInternal()
            Dim wasOpen As Boolean = _isMenuOpen
            _isMenuOpen = False
            _pressedMenu = False
            _keyboardSegment = DRAVOLIOSplitButtonSegment.Main
            If wasOpen Then
                Try
                    RaiseEvent MenuClosed(Me, EventArgs.Empty)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowBoundary(
                        ex,
                        "DRAVOLIOSplitButton.MenuClosed",
                        DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                End Try
            End If
            InvalidateVisual()
        End Sub

        Private Sub ResetPointerState()
            _hoverMain = False
            _hoverMenu = False
            _pressedMain = False
            _pressedMenu = False
        End Sub

        Private Shared Function NormalizeIntent(value As DRAVOLIOButtonIntent) As DRAVOLIOButtonIntent
            Return DRAVOLIOSplitButtonSegmentPolicy.NormalizeIntent(value)
        End Function

        Private Shared Function NormalizeIconPlacement(value As DRAVOLIOButtonIconPlacement) As DRAVOLIOButtonIconPlacement
            Return DRAVOLIOSplitButtonSegmentPolicy.NormalizeIconPlacement(value)
        End Function

        ''' <summary>
        ''' Closing the popup and disposing the renderer are each guarded separately, so a failure
        ''' in one still lets the other and the base dispose run.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                Try
                    CloseMenu()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
                End Try
                Try
                    _renderer.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
                End Try
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
