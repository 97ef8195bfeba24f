' Implements a drop-down selection control that draws its own closed face and shows its item list
' in a float popup. Item mutations, the SelectedIndex setter and keyboard search all funnel
' through NormalizeSelectionIndex and raise SelectionChanged only when the index or text actually
' changes. Opening goes through ToggleDropdown: it resolves anchor bounds (preferring layout
' bounds, then the rectangle stored by Render), sizes and positions the popup, and hands it to a
' DropDownService whose delegates route into ShowDropDownFloat and the resolved float runtime. The
' _isDropdownOpen flag mirrors the popup's lifetime. Every path that ends an interaction (Escape,
' focus loss, disable, hide, runtime rebinding, item changes, disposal) goes through
' CloseDropdownSafe so the flag and input state are reset together.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports ZenleNor.Architecture
Imports ZenleNor.Components.ListPopup
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.FloatRuntime
Imports ZenleNor.Layout
Imports ZenleNor.Motion
Imports ZenleNor.Theming
Imports SkiaSharp
Imports System.Windows.Forms
Imports ZenleNor.Rendering
Imports ZenleNor.Values

Namespace ZenleNor.Components
    Public NotInheritable Class DRAVOLIOComboBox
        Inherits ZenleNor.Controls.DRAVOLIOControlBase
        Implements ZenleNor.Controls.IMASControlRuntimeServicesConsumer,
                   ZenleNor.Composition.IMASLayoutParticipant,
                   Layout.IMASIntrinsicSizeContract,
                   Layout.IMASLayoutSemanticBoundsProvider

        ''' <summary>
        ''' Resolved once for the whole type when it is first used; because ResolveContractOrThrow
        ''' can throw, a failure here surfaces as a type initialization failure rather than inside a
        ''' single instance.
        ''' </summary>
        Private Shared ReadOnly _contract As Architecture.DRAVOLIOResolvedComponentContract =
            Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOComboBox))

        ''' <summary>
        ''' Backing store for the items; entries are never Nothing because every add path
        ''' substitutes String.Empty for null entries.
        ''' </summary>
        Private ReadOnly _items As New List(Of String)
        ''' <summary>
        ''' Read-only wrapper created once in the constructor and exposed by Items, so callers can
        ''' read items but must mutate them through SetItems, AddItems or ClearItems.
        ''' </summary>
        Private ReadOnly _itemsView As Collections.ObjectModel.ReadOnlyCollection(Of String)
        ''' <summary>
        ''' -1 means no selection; otherwise it stays within 0 to _items.Count - 1, which
        ''' NormalizeSelectionIndex and the item mutators maintain.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        Private _hover As Boolean
        Private _pressed As Boolean
        ''' <summary>
        ''' True from the moment ToggleDropdown starts opening until the popup closes; most input
        ''' and close paths branch on this flag rather than on the runtime handle.
        ''' </summary>
        Private _isDropdownOpen As Boolean
        ''' <summary>
        ''' Snapped face rectangle from the last Render, reused as an anchor fallback when layout
        ''' bounds are unavailable.
        ''' </summary>
        Private _lastPixelBounds As SKRect
        ''' <summary>
        ''' Accumulated type-ahead text; it is cleared when input pauses longer than
        ''' ComboBoxTokens.KeyboardSearchResetMilliseconds and on every item mutation.
        ''' </summary>
        Private _keyboardSearchPrefix As String = String.Empty
        ''' <summary>
        ''' Starting at MinValue makes the first keystroke's elapsed time exceed any reset window,
        ''' so a search always begins with a fresh prefix.
        ''' </summary>
        Private _keyboardSearchLastUtc As DateTime = DateTime.MinValue
        ''' <summary>
        ''' Explicitly assigned runtime; when set, it takes precedence over the one obtained from
        ''' _comboRuntimeServices.
        ''' </summary>
        Private _floatRuntime As DRAVOLIOFloatRuntime
        Private _comboRuntimeServices As DRAVOLIOControlRuntimeServices
        Private _pressPulseRunner As Motion.DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' Tracks the current popup handle and content for this control; built in the constructor
        ''' with delegates bound to this instance.
        ''' </summary>
        Private ReadOnly _ddService As DropDownService
        Private ReadOnly _shadowPainter As New DRAVOLIOShadowPainter()
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()

        Public Event SelectionChanged As EventHandler

        ''' <summary>
        ''' The three delegates passed to DropDownService check whether a handle is open, close a
        ''' handle, and show new content. Each resolves the float runtime at call time, so a runtime
        ''' bound later is still used, and each treats a missing runtime, a missing handle or an
        ''' exception as a False or Nothing result.
        ''' </summary>
        Public Sub New()
            _itemsView = _items.AsReadOnly()
            ' Exceptions from the runtime are swallowed at the input boundary so a failing popup
            ' cannot break the caller's input handling.
            _ddService = New DropDownService(
                Function(handle)
                    Dim runtime = ResolveFloatRuntime()
                    If runtime Is Nothing OrElse handle Is Nothing Then Return False
                    Try
                        Return runtime.IsOpen(handle)
                    Catch ex As Exception
                        Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
                        Return False
                    End Try
                End Function,
                Function(handle)
                    Dim runtime = ResolveFloatRuntime()
                    If runtime Is Nothing OrElse handle Is Nothing Then Return False
                    Try
                        ' The close is reported to the runtime as programmatic, distinguishing it
                        ' from closes the popup initiates itself.
                        Return runtime.Close(handle, DRAVOLIOFloatCloseReason.Programmatic)
                    Catch ex As Exception
                        Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
                        Return False
                    End Try
                End Function,
                Function(ownerKey, content, boundsPx)
                    ' Showing is delegated to ShowDropDownFloat, which normalizes bounds and
                    ' builds the float request.
                    Return ShowDropDownFloat(ownerKey, content, boundsPx)
                End Function)
        End Sub

        ''' <summary>
        ''' Optional callback that reports the drawing surface size in pixels; it is consulted first
        ''' by ResolveSurfaceSizePx to clamp and place the popup.
        ''' </summary>
        Friend Property SurfaceSizeProvider As Func(Of SKSizeI)
            Get
                Return _SurfaceSizeProvider
            End Get
            Set(value As Func(Of SKSizeI))
                _SurfaceSizeProvider = value
            End Set
        End Property

        Private _SurfaceSizeProvider As Func(Of SKSizeI)

        ''' <summary>
        ''' Replacing the runtime first closes any open dropdown, so no popup opened through the old
        ''' runtime remains while later IsOpen checks query the new one. Assigning the same instance
        ''' again does nothing.
        ''' </summary>
        Friend Property FloatRuntime As DRAVOLIOFloatRuntime
            Get
                Return _floatRuntime
            End Get
            Set(value As DRAVOLIOFloatRuntime)
                If Object.ReferenceEquals(_floatRuntime, value) Then Return
                CloseDropdownSafe()
                _floatRuntime = value
                InvalidateVisual()
            End Set
        End Property

        Public Shared Function Create() As DRAVOLIOComboBox
            Return New DRAVOLIOComboBox()
        End Function

        ''' <summary>
        ''' Same result as Create; a fresh control with no items and no selection.
        ''' </summary>
        Friend Shared Function [Default]() As DRAVOLIOComboBox
            Return Create()
        End Function

        ''' <summary>
        ''' Fluent helpers return Me so configuration calls can be chained.
        ''' </summary>
        Friend Function SetBounds(bounds As SKRect) As DRAVOLIOComboBox
            SetLocalLayoutBoundsInternal(bounds)
            Return Me
        End Function

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOComboBox
            Return SetBounds(bounds)
        End Function

        ''' <summary>
        ''' Negative sizes collapse to zero instead of producing an inverted rectangle:
        ''' WithBounds(10, 10, -5, 20) yields left 10, top 10, right 10, bottom 30.
        ''' </summary>
        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOComboBox
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height)))
            Return Me
        End Function

        Public Function WithItems(items As IEnumerable(Of String)) As DRAVOLIOComboBox
            SetItems(items)
            Return Me
        End Function

        Public Function AddRange(items As IEnumerable(Of String)) As DRAVOLIOComboBox
            AddItems(items)
            Return Me
        End Function

        Public Function Clear() As DRAVOLIOComboBox
            ClearItems()
            Return Me
        End Function

        Public Function SelectIndex(index As Integer) As DRAVOLIOComboBox
            SelectedIndex = index
            Return Me
        End Function

        Public Function SelectFirstItem() As DRAVOLIOComboBox
            SelectFirst()
            Return Me
        End Function

        Friend Function WithSurfaceSizeProvider(provider As Func(Of SKSizeI)) As DRAVOLIOComboBox
            SurfaceSizeProvider = provider
            Return Me
        End Function

        Friend Function WithFloatRuntime(runtime As DRAVOLIOFloatRuntime) As DRAVOLIOComboBox
            FloatRuntime = runtime
            Return Me
        End Function

        ''' <summary>
        ''' Null handlers are ignored so chained configuration never fails on a missing callback.
        ''' </summary>
        Friend Function OnSelectionChanged(handler As EventHandler) As DRAVOLIOComboBox
            If handler IsNot Nothing Then
                AddHandler SelectionChanged, handler
            End If
            Return Me
        End Function

        ''' <summary>
        ''' The action reads SelectedIndex and SelectedText when the event fires, so it sees the
        ''' state after the change, not the state at subscription time.
        ''' </summary>
        Friend Function OnSelectionChanged(action As Action(Of DRAVOLIOComboBox, Integer, String)) As DRAVOLIOComboBox
            If action Is Nothing Then Return Me
            AddHandler SelectionChanged, Sub(sender, e)
                                             action.Invoke(Me, SelectedIndex, SelectedText)
                                         End Sub
            Return Me
        End Function

        ''' <summary>
        ''' Both layout sizes come from the same intrinsic measurement using the control's current
        ''' SizeIntent; only the field read differs.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements ZenleNor.Composition.IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements ZenleNor.Composition.IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Desired size is driven by the widest text from ResolveIntrinsicTextWidth; maximum size
        ''' is unbounded in both directions, and the touch hit inset is derived from the desired
        ''' size and the context density.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As Layout.DRAVOLIOSizeContext, intent As Layout.DRAVOLIOSize) As Layout.DRAVOLIOSizeResult Implements Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext = Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim desired = Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveComboBoxDesiredSize(ResolveIntrinsicTextWidth(resolvedContext))
            Dim minimum = Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveComboBoxMinimumSize()
            Dim contentInset = Layout.DRAVOLIOIntrinsicControlSizeMetrics.CreateComboBoxContentInset()
            Return Layout.DRAVOLIOSizeResolver.FromMeasured(
                desired,
                minimum,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                resolvedContext,
                False,
                False,
                contentInset,
                Layout.DRAVOLIOIntrinsicControlSizeMetrics.InputVisualOverflowInset,
                Layout.DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(desired, resolvedContext.Density),
                False)
        End Function

        ''' <summary>
        ''' The semantic bounds depend only on the default slot; the outer bounds and size result
        ''' are ignored.
        ''' </summary>
        Friend Function ResolveLayoutSemanticBounds(outerBounds As SKRect,
                                                    sizeResult As Layout.DRAVOLIOSizeResult,
                                                    defaultSlot As Layout.DRAVOLIOLayoutSlot) As Layout.DRAVOLIOLayoutSemanticBounds Implements Layout.IMASLayoutSemanticBoundsProvider.ResolveLayoutSemanticBounds
            Return Layout.DRAVOLIOLayoutSemanticBoundsPolicy.ForInputPopupTriggerSurface(defaultSlot)
        End Function

        ''' <summary>
        ''' Starts with the selected text or the "Select..." placeholder, then widens to the widest
        ''' item. Because the selected text is always one of the items or empty, the result changes
        ''' only when items change, so selecting a different item does not resize the control.
        ''' </summary>
        Private Function ResolveIntrinsicTextWidth(context As Layout.DRAVOLIOSizeContext) As Single
            Dim width As Single = MeasureIntrinsicText(context, If(String.IsNullOrEmpty(SelectedText), "Select...", SelectedText))
            For Each item In _items
                width = Math.Max(width, MeasureIntrinsicText(context, item))
            Next
            Return width
        End Function

        ''' <summary>
        ''' A null context is passed through as Nothing, and text is measured without width
        ''' constraint; negative widths are clamped to zero.
        ''' </summary>
        Private Shared Function MeasureIntrinsicText(context As Layout.DRAVOLIOSizeContext, text As String) As Single
            Dim measured = Layout.DRAVOLIOLayoutTextMeasureGateway.Measure(
                If(context Is Nothing, Nothing, context.IntegrationContext),
                If(text, String.Empty),
                Values.DRAVOLIOTypography.DRAVOLIOTextStyle.SelectionText,
                Single.PositiveInfinity,
                False)
            Return Math.Max(0.0F, measured.Size.Width)
        End Function

        ''' <summary>
        ''' A missing layout context still produces a usable size context via
        ''' EnsureContext(Nothing).
        ''' </summary>
        Private Shared Function CreateSizeContext(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As Layout.DRAVOLIOSizeContext
            If context Is Nothing Then
                Return Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If
            Return context.ToSizeContext()
        End Function

        Public Function WithSize(sizeIntent As Layout.DRAVOLIOSize) As DRAVOLIOComboBox
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Opens the popup when closed and closes it when open. Nothing happens without a context,
        ''' a float runtime, or while disabled or hidden; an empty item list only forces a close.
        ''' </summary>
        Private Sub ToggleDropdown(ctx As JalriRexContext)
            Performance.DRAVOLIOPerformanceSystem.RecordConsumerStateRefresh(Performance.DRAVOLIOPerformanceConsumerKind.ComboBox, "DRAVOLIOComboBox.ToggleDropdown")
            If ctx Is Nothing OrElse ResolveFloatRuntime() Is Nothing OrElse Not Enabled OrElse Not Visible Then Return
            If _items.Count <= 0 Then
                CloseDropdownSafe()
                Return
            End If

            ' _lastPixelBounds is passed as the last fallback; ResolveDropdownAnchorBoundsPx
            ' prefers layout anchor bounds first.
            Dim anchorBoundsPx = ResolveDropdownAnchorBoundsPx(_lastPixelBounds)
            ' A degenerate anchor of 1 px or less in either dimension gives nothing to align the
            ' popup to, so the toggle is abandoned without changing state.
            If anchorBoundsPx.Width <= 1.0F OrElse anchorBoundsPx.Height <= 1.0F Then Return
            If _isDropdownOpen Then
                CloseDropdownSafe()
                InvalidateVisual()
                Return
            End If

            ' Closes whatever popup the service currently tracks before opening a new one, so at
            ' most one dropdown from this service is shown at a time.
            _ddService.CloseAny()
            ' The flag is raised before the popup is actually shown so the face repaints in its
            ' open state; every later failure path below lowers it again.
            _isDropdownOpen = True
            InvalidateVisual()

            Dim dpi = General.PixelSnap.SafeDpi(ctx.Dpi)
            ' The layout plan can veto the popup entirely; when CollapsePopup is set, the open
            ' state is rolled back and input state reset.
            Dim plan = DRAVOLIOComboBoxLayoutPlan.Create(ctx, anchorBoundsPx, SizeIntent)
            If plan IsNot Nothing AndAlso plan.CollapsePopup Then
                _isDropdownOpen = False
                ResetInputAll()
                InvalidateVisual()
                Return
            End If
            ' The list content receives the items and current selection along with callbacks for
            ' pick, hover, close and layout, plus the context and a lazy lookup of the host's
            ' current context.
            Dim content As IMASFloatContent = New ListPopup.DRAVOLIODropDownListFloatContent(_items, _selectedIndex,
                Sub(i, t)
                    ' Picking an item sets SelectedIndex first, which raises SelectionChanged, and
                    ' only then closes the popup.
                    SelectedIndex = i
                    CloseDropdownSafe()
                End Sub,
                Sub()
                    ' Pointer activity inside the popup keeps the face drawn in its hover state.
                    _hover = True
                    InvalidateVisual()
                End Sub,
                Sub()
                    ' Runs when the popup closes from its side; it clears the open, pressed and
                    ' hover flags without calling back into the service.
                    _isDropdownOpen = False
                    _pressed = False
                    _hover = False
                    StopPressPulse(False)
                    InvalidateVisual()
                End Sub,
                Function(contract, w, h, d, total)
                    ' Scales the popup's layout DPI by the plan's MetricScale so list metrics
                    ' match the face's metrics; for example, d 96 with MetricScale 1.25 gives 120
                    ' before SafeDpi.
                    Dim layoutDpi As Single = d
                    If plan IsNot Nothing Then
                        layoutDpi = General.PixelSnap.SafeDpi(d * plan.MetricScale)
                    End If
                    Return ListPopup.ListPopupLayout.Build(contract, w, h, layoutDpi, total)
                End Function,
                ctx,
                Function() If(Host Is Nothing, Nothing, Host.TryGetContext()))

            Dim safeDropdownAnchorBoundsPx = anchorBoundsPx
            ' Popup size is estimated from item text widths and row count before placement,
            ' because DropDownPositionPolicy needs the size to choose a position.
            Dim popupSizePx = CalculateDropdownSizePx(ctx, dpi, safeDropdownAnchorBoundsPx)
            ' The gap below the anchor comes from the plan when present, otherwise
            ' ComboBoxTokens.DropGapDip scaled by dpi. The surface size is passed as a provider so
            ' placement reads the current size.
            Dim dropdownBoundsPx = DropDownPositionPolicy.Calculate(
                safeDropdownAnchorBoundsPx,
                popupSizePx,
                dpi,
                If(plan Is Nothing, ComboBoxTokens.DropGapDip * dpi, plan.DropGapPx),
                ResolveSurfaceSizeProvider())
            ' ShowOwned can fail silently or by throwing; both cases are verified here and roll
            ' the open flag back so the face never claims a popup that is not shown.
            Try
                _ddService.ShowOwned(Me, content, dropdownBoundsPx)
                ' A show that returned without an open handle is treated as a failure, and
                ' anything the service partially tracks is closed.
                If Not IsCurrentDropdownHandleOpen() Then
                    _ddService.CloseAny()
                    _isDropdownOpen = False
                    ResetInputAll()
                    InvalidateVisual()
                End If
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOComboBox.ToggleDropdown.ShowOwned")
                _isDropdownOpen = False
                ResetInputAll()
                InvalidateVisual()
            End Try
        End Sub

        ''' <summary>
        ''' Captures the previous state before clearing it, because the service is asked to close
        ''' only when either the flag or the service's handle or content indicates a popup.
        ''' CloseIfOwnedBy(Me) leaves popups owned by other controls untouched.
        ''' </summary>
        Private Sub CloseDropdownSafe()
            Performance.DRAVOLIOPerformanceSystem.RecordConsumerStateRefresh(Performance.DRAVOLIOPerformanceConsumerKind.ComboBox, "DRAVOLIOComboBox.CloseDropdownSafe")
            Dim hadPopupState = _isDropdownOpen
            Dim hadServiceCapability = _ddService IsNot Nothing AndAlso (_ddService.CurrentHandle IsNot Nothing OrElse _ddService.CurrentContent IsNot Nothing)
            _isDropdownOpen = False
            ' Input state is reset on every call, even when no popup was open, so callers can use
            ' this as a general interaction reset.
            ResetInputAll()
            If hadPopupState OrElse hadServiceCapability Then
                _ddService.CloseIfOwnedBy(Me)
            End If
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Builds and submits the float request. Returns Nothing when there is no runtime, no
        ''' content, or when normalized bounds are 1 px or less in either dimension.
        ''' </summary>
        Private Function ShowDropDownFloat(ownerKey As String, content As IMASFloatContent, boundsPx As SKRect) As DRAVOLIOFloatHandle
            Dim runtime = ResolveFloatRuntime()
            If runtime Is Nothing OrElse content Is Nothing Then Return Nothing
            boundsPx = NormalizeDropdownFloatBoundsPx(boundsPx)
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return Nothing

            ' A blank owner key falls back to a fixed key so the CloseSameOwnerThenShow policy
            ' still groups repeated requests.
            If String.IsNullOrWhiteSpace(ownerKey) Then
                ownerKey = "DRAVOLIO.ComboBox.DropDownList"
            End If

            ' The anchor sent to the runtime is recomputed from the control's own bounds, with the
            ' popup bounds only as a last fallback, and the available area is the surface
            ' rectangle from ResolveAvailableBoundsPx.
            Dim request As New DRAVOLIOFloatRequest() With {
                .FloatKey = "DRAVOLIO.DropDownList",
                .OwnerKey = ownerKey,
                .Content = content,
                .RequestedSlot = DRAVOLIOFloatSlot.Popup,
                .RequestedScope = DRAVOLIOFloatScope.Owner,
                .RequestedLayer = DRAVOLIOFloatLayerLevel.Interactive,
                .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                .AnchorRectPx = ResolveDropdownAnchorBoundsPx(boundsPx),
                .InitialBoundsPx = boundsPx,
                .AvailableBoundsPx = ResolveAvailableBoundsPx(boundsPx),
                .RequestedPresentation = DRAVOLIOFloatPresentationProfiles.DropDownList()}
            Return runtime.Show(request)
        End Function

        ''' <summary>
        ''' Anchor preference order: the layout float anchor at the host DPI, then the last rendered
        ''' rectangle, then the caller's fallback. Each candidate must exceed 1 px in both
        ''' dimensions to be accepted.
        ''' </summary>
        Private Function ResolveDropdownAnchorBoundsPx(fallbackBoundsPx As SKRect) As SKRect
            Dim dpi As Single = 1.0F
            ' Without a host, or if reading its DPI throws, a DPI of 1.0 is used.
            If Host IsNot Nothing Then
                Try
                    dpi = General.PixelSnap.SafeDpi(Host.Dpi)
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOComboBox.ResolveDropdownAnchorDpi")
                    dpi = 1.0F
                End Try
            End If
            Dim layoutBounds = GetLayoutFloatAnchorBoundsPxInternal(dpi)
            If layoutBounds.Width > 1.0F AndAlso layoutBounds.Height > 1.0F Then
                Return layoutBounds
            End If
            If _lastPixelBounds.Width > 1.0F AndAlso _lastPixelBounds.Height > 1.0F Then
                Return _lastPixelBounds
            End If
            Return fallbackBoundsPx
        End Function

        ''' <summary>
        ''' Orders the edges, rejects NaN or infinite coordinates and rectangles of 1 px or less,
        ''' then clamps the size to the available area and slides the rectangle inside it. Example
        ''' with a 1000 x 800 surface: bounds (900, 100, 1100, 300) keep width 200 and height 200, x
        ''' + width = 1100 exceeds 1000, so x becomes 800 and the result is (800, 100, 1000, 300)
        ''' before half-pixel snapping.
        ''' </summary>
        Private Function NormalizeDropdownFloatBoundsPx(boundsPx As SKRect) As SKRect
            If boundsPx.IsEmpty Then Return SKRect.Empty

            ' Min and Max tolerate rectangles supplied with swapped edges, such as a right edge
            ' smaller than the left.
            Dim left = Math.Min(boundsPx.Left, boundsPx.Right)
            Dim top = Math.Min(boundsPx.Top, boundsPx.Bottom)
            Dim right = Math.Max(boundsPx.Left, boundsPx.Right)
            Dim bottom = Math.Max(boundsPx.Top, boundsPx.Bottom)
            If Single.IsNaN(left) OrElse Single.IsInfinity(left) Then Return SKRect.Empty
            If Single.IsNaN(top) OrElse Single.IsInfinity(top) Then Return SKRect.Empty
            If Single.IsNaN(right) OrElse Single.IsInfinity(right) Then Return SKRect.Empty
            If Single.IsNaN(bottom) OrElse Single.IsInfinity(bottom) Then Return SKRect.Empty

            Dim safeBoundsPx = New SKRect(left, top, right, bottom)
            If safeBoundsPx.Width <= 1.0F OrElse safeBoundsPx.Height <= 1.0F Then Return SKRect.Empty

            Dim availablePx = ResolveAvailableBoundsPx(safeBoundsPx)
            ' When no usable available area exists, the rectangle is only snapped, not clamped.
            If availablePx.Width <= 1.0F OrElse availablePx.Height <= 1.0F Then Return General.PixelSnap.SnapRectHalf(safeBoundsPx)

            Dim width = Math.Min(safeBoundsPx.Width, availablePx.Width)
            Dim height = Math.Min(safeBoundsPx.Height, availablePx.Height)
            Dim x = safeBoundsPx.Left
            Dim y = safeBoundsPx.Top
            ' Left and top are clamped first, then right and bottom; since width and height
            ' already fit the available area, the second pair cannot push the rectangle back past
            ' the first.
            If x < availablePx.Left Then x = availablePx.Left
            If y < availablePx.Top Then y = availablePx.Top
            If x + width > availablePx.Right Then x = availablePx.Right - width
            If y + height > availablePx.Bottom Then y = availablePx.Bottom - height
            Return General.PixelSnap.SnapRectHalf(New SKRect(x, y, x + width, y + height))
        End Function

        ''' <summary>
        ''' Uses the real surface size when both dimensions exceed 1 px. Otherwise it synthesizes an
        ''' area from the origin that just contains the fallback plus a 4 px margin: (10, 20, 110,
        ''' 50) gives (0, 0, 114, 54).
        ''' </summary>
        Private Function ResolveAvailableBoundsPx(fallbackBoundsPx As SKRect) As SKRect
            Dim surfaceSizePx = ResolveSurfaceSizePx()
            If surfaceSizePx.Width > 1 AndAlso surfaceSizePx.Height > 1 Then
                Return New SKRect(0.0F, 0.0F, CSng(surfaceSizePx.Width), CSng(surfaceSizePx.Height))
            End If

            Return New SKRect(0.0F, 0.0F,
                              Math.Max(fallbackBoundsPx.Right + 4.0F, fallbackBoundsPx.Width),
                              Math.Max(fallbackBoundsPx.Bottom + 4.0F, fallbackBoundsPx.Height))
        End Function

        ''' <summary>
        ''' -1 passes through as "no selection"; anything below -1 or at or beyond the item count
        ''' also becomes -1. With 3 items, 5 and -2 both map to -1, while 2 stays 2.
        ''' </summary>
        Private Function NormalizeSelectionIndex(value As Integer) As Integer
            If value < -1 OrElse value >= _items.Count Then Return -1
            Return value
        End Function

        ''' <summary>
        ''' Always returns 8, that is 9 visible rows minus one, so a page move keeps one row of
        ''' overlap.
        ''' </summary>
        Private Function GetKeyboardPageStep() As Integer
            Dim visibleRows As Integer = 9
            If visibleRows <= 0 Then visibleRows = 5
            Return Math.Max(1, visibleRows - 1)
        End Function

        ''' <summary>
        ''' Subscriber exceptions are swallowed as diagnostic-only so a failing handler cannot
        ''' interrupt a mutation partway through.
        ''' </summary>
        Private Sub RaiseSelectionChangedSafe()
            Try
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOComboBox.SelectionChanged",
                    Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        ''' <summary>
        ''' Compares both index and text with ordinal equality. SetItems(["A","B"]) after the
        ''' selection was index 0 with text "A" raises nothing, but index 0 with text "X" does
        ''' raise.
        ''' </summary>
        Private Sub RaiseSelectionChangedIfEffectiveValueChanged(previousIndex As Integer,
                                                                 previousText As String)
            If previousIndex = _selectedIndex AndAlso
               String.Equals(If(previousText, String.Empty), SelectedText, StringComparison.Ordinal) Then Return

            RaiseSelectionChangedSafe()
        End Sub

        ''' <summary>
        ''' Pushes the owner's selection into the open list popup so keyboard moves made on the face
        ''' are reflected in the list. Content of any other type is ignored.
        ''' </summary>
        Private Sub SyncOpenDropdownSelection()
            If Not _isDropdownOpen OrElse _ddService Is Nothing Then Return

            Dim dropdown = TryCast(_ddService.CurrentContent, ListPopup.DRAVOLIODropDownListFloatContent)
            If dropdown Is Nothing Then Return

            Try
                dropdown.SyncSelectedIndexFromOwner(_selectedIndex)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOComboBox.SyncDropdownSelection")
            End Try
        End Sub

        ''' <summary>
        ''' Checks the handle the service currently holds against the runtime; a missing runtime, a
        ''' missing handle or an exception all count as not open.
        ''' </summary>
        Private Function IsCurrentDropdownHandleOpen() As Boolean
            Dim runtime = ResolveFloatRuntime()
            If runtime Is Nothing Then Return False
            If _ddService Is Nothing OrElse _ddService.CurrentHandle Is Nothing Then Return False
            Try
                Return runtime.IsOpen(_ddService.CurrentHandle)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOComboBox.VerifyDropdownHandle")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' An explicitly assigned runtime wins; otherwise the bound runtime services are asked each
        ''' time, so the result follows later rebinding.
        ''' </summary>
        Private Function ResolveFloatRuntime() As DRAVOLIOFloatRuntime
            If _floatRuntime IsNot Nothing Then Return _floatRuntime
            If _comboRuntimeServices IsNot Nothing Then Return _comboRuntimeServices.TryGetFloatRuntime()
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns a lambda instead of a size so callers that hold it read the current surface size
        ''' on every call.
        ''' </summary>
        Private Function ResolveSurfaceSizeProvider() As Func(Of SKSizeI)
            Return Function() ResolveSurfaceSizePx()
        End Function

        ''' <summary>
        ''' Order of sources: SurfaceSizeProvider if it returns more than 1 px in both dimensions,
        ''' then the runtime services, then SKSizeI.Empty. A throwing provider is treated as absent.
        ''' </summary>
        Private Function ResolveSurfaceSizePx() As SKSizeI
            If SurfaceSizeProvider IsNot Nothing Then
                Try
                    Dim size = SurfaceSizeProvider.Invoke()
                    If size.Width > 1 AndAlso size.Height > 1 Then Return size
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOComboBox.SurfaceSizeProvider")
                End Try
            End If

            If _comboRuntimeServices IsNot Nothing Then Return _comboRuntimeServices.TryGetSurfaceSizePx()
            Return SKSizeI.Empty
        End Function

        ''' <summary>
        ''' Produces the popup's pixel size, with both dimensions at least 1 px. Layout plan values
        ''' override the ComboBoxTokens defaults for maximum height, minimum height and metric
        ''' scale.
        ''' </summary>
        Private Function CalculateDropdownSizePx(ctx As JalriRexContext,
                                                 dpi As Single,
                                                 anchorBoundsPx As SKRect) As SKSize
            dpi = General.PixelSnap.SafeDpi(dpi)
            ' A degenerate anchor width falls back to the width of the last rendered face.
            Dim anchorWidthPx = If(anchorBoundsPx.Width > 1.0F, anchorBoundsPx.Width, _lastPixelBounds.Width)
            Dim plan = DRAVOLIOComboBoxLayoutPlan.Create(ctx, anchorBoundsPx, SizeIntent)
            Dim maxHeightPx = If(plan Is Nothing, ComboBoxTokens.DropMaxHeightDip * dpi, plan.PopupMaxHeightPx)
            Dim metricScale = If(plan Is Nothing, dpi, plan.MetricDpi)
            ' Width is chosen from the anchor width, the estimated widest item text, the item
            ' count and dpi.
            Dim width = Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveComboBoxDropdownPreferredWidthPx(
                anchorWidthPx,
                EstimatePreferredDropdownItemTextWidthPx(ctx),
                _items.Count,
                dpi)
            Dim height = ListPopup.ListPopupLayout.EstimatePreferredHeightPx(dpi,
                                                                            _items.Count,
                                                                            maxHeightPx,
                                                                            If(plan Is Nothing, ComboBoxTokens.DropMinHeightDip * dpi, plan.PopupMinHeightPx),
                                                                            metricScale)
            Return New SKSize(Math.Max(1.0F, width), Math.Max(1.0F, height))
        End Function

        ''' <summary>
        ''' Measures item widths with the Body style in pixels; returns 0 when no typography is
        ''' available or no paint can be created.
        ''' </summary>
        Private Function EstimatePreferredDropdownItemTextWidthPx(ctx As JalriRexContext) As Single
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return 0.0F

            Using paint = ctx.Typography.CreatePaint(Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body, SKColors.Black)
                If paint Is Nothing Then Return 0.0F
                PrepareMeasurementPaint(paint)
                Dim maximumWidth As Single = 0.0F
                Dim inspected As Integer = 0
                For Each item In _items
                    maximumWidth = Math.Max(maximumWidth, TextRendering.DRAVOLIOShapedText.MeasureWidth(If(item, String.Empty), paint))
                    inspected += 1
                    ' Only the first ComboBoxTokens.DropdownMaxMeasuredItems items are measured,
                    ' bounding the cost for long lists; wider items further down do not affect the
                    ' estimate.
                    If inspected >= ComboBoxTokens.DropdownMaxMeasuredItems Then Exit For
                Next
                Return maximumWidth
            End Using
        End Function

        ''' <summary>
        ''' Applies antialias and dither before measuring.
        ''' </summary>
        Private Shared Sub PrepareMeasurementPaint(paint As SKPaint)
            If paint Is Nothing Then Return
            paint.IsAntialias = True
            paint.IsDither = True
        End Sub

        ''' <summary>
        ''' Priority order: disabled, pressed, open or focused, hovered, enabled. An open dropdown
        ''' is drawn as Focused even without keyboard focus, and pressed wins over open.
        ''' </summary>
        Private Shared Function ResolveComboBoxMelneZaState(isEnabled As Boolean,
                                                                   isPressed As Boolean,
                                                                   isOpen As Boolean,
                                                                   isHover As Boolean,
                                                                   hasFocus As Boolean) As Architecture.MelneZaState
            If Not isEnabled Then Return Architecture.MelneZaState.Disabled
            If isPressed Then Return Architecture.MelneZaState.Pressed
            If isOpen Then Return Architecture.MelneZaState.Focused
            If hasFocus Then Return Architecture.MelneZaState.Focused
            If isHover Then Return Architecture.MelneZaState.Hovered
            Return Architecture.MelneZaState.Enabled
        End Function

        ''' <summary>
        ''' Replaces any running press animation with a new PressDown timeline from 0 to 1.
        ''' Invalidation on each frame and CompletePressPulse at the end drive the pressed look;
        ''' _pressed stays True until completion, a stop with clearPressed, or one of the input
        ''' handlers that clear it.
        ''' </summary>
        Private Sub PulsePress()
            _pressed = True
            StopPressPulse(False)
            _pressed = True
            Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.PressDown, 0.0F, 1.0F)
            _pressPulseRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me,
                                                                     "DRAVOLIOComboBox.PressPulse",
                                                                     plan,
                                                                     AddressOf InvalidateVisual,
                                                                     AddressOf ApplyPressPulseMotionFrame,
                                                                     AddressOf CompletePressPulseMotionFrame)
            ' The runner is kept in _pressPulseRunner so StopPressPulse can dispose it when input
            ' is cancelled or the control is disposed.
            _pressPulseRunner.Start()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Frames carry no state this control stores; each frame only requests a repaint.
        ''' </summary>
        Private Sub ApplyPressPulseMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            InvalidateVisual()
        End Sub

        Private Sub CompletePressPulseMotionFrame(frame As DRAVOLIOMotionFrame)
            CompletePressPulse()
        End Sub

        ''' <summary>
        ''' Disposes the finished runner and clears the pressed flag so the face returns to its
        ''' resting or hover state.
        ''' </summary>
        Private Sub CompletePressPulse()
            StopPressPulse(False)
            _pressed = False
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Disposing the runner stops further frame callbacks. The pressed flag is cleared only on
        ''' request, because some callers clear it themselves and others want it kept.
        ''' </summary>
        Private Sub StopPressPulse(clearPressed As Boolean)
            If _pressPulseRunner IsNot Nothing Then
                _pressPulseRunner.Dispose()
                _pressPulseRunner = Nothing
            End If
            If clearPressed Then
                _pressed = False
            End If
        End Sub

        ''' <summary>
        ''' Type-ahead search. Keystrokes within the reset window extend the prefix, and the search
        ''' starts after the current selection. If the combined prefix matches nothing, the latest
        ''' input alone is retried and becomes the new prefix. Typing "a" twice over
        ''' ["Apple","Banana","Avocado"] with Apple selected: "aa" matches nothing, so "a" is
        ''' retried from index 1 and selects Avocado, cycling through items that start with "a".
        ''' </summary>
        Private Function ApplyKeyboardTextSearch(text As String) As Boolean
            Dim normalized = NormalizeKeyboardSearchInput(text)
            ' Input made only of control characters is not consumed.
            If normalized.Length = 0 Then Return False
            ' With no items, non-empty input is still reported as handled.
            If _items.Count <= 0 Then Return True

            Dim now = DateTime.UtcNow
            If (now - _keyboardSearchLastUtc).TotalMilliseconds > ComboBoxTokens.KeyboardSearchResetMilliseconds Then
                _keyboardSearchPrefix = String.Empty
            End If
            _keyboardSearchLastUtc = now
            _keyboardSearchPrefix &= normalized

            If SelectFirstMatchingText(_keyboardSearchPrefix) Then Return True
            If normalized.Length < _keyboardSearchPrefix.Length AndAlso
               SelectFirstMatchingText(normalized) Then
                _keyboardSearchPrefix = normalized
                Return True
            End If

            ' Returns True even when nothing matched, so printable input is consumed by the
            ' control either way.
            Return True
        End Function

        ''' <summary>
        ''' Strips control characters such as backspace or tab that may arrive through text input,
        ''' keeping all other characters.
        ''' </summary>
        Private Shared Function NormalizeKeyboardSearchInput(text As String) As String
            If String.IsNullOrEmpty(text) Then Return String.Empty

            Dim builder As New System.Text.StringBuilder(text.Length)
            For Each ch As Char In text
                If Not Char.IsControl(ch) Then
                    builder.Append(ch)
                End If
            Next
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Searches circularly, starting one past the current selection so repeated searches
        ''' advance. With 3 items and selection 2, the start index is (2 + 1) Mod 3 = 0; with no
        ''' selection it starts at 0. Matching uses a case-insensitive current-culture prefix test
        ''' and sets SelectedIndex, which raises SelectionChanged.
        ''' </summary>
        Private Function SelectFirstMatchingText(prefix As String) As Boolean
            If String.IsNullOrEmpty(prefix) OrElse _items.Count <= 0 Then Return False

            Dim startIndex As Integer = If(_selectedIndex >= 0, (_selectedIndex + 1) Mod _items.Count, 0)
            For offset As Integer = 0 To _items.Count - 1
                Dim index As Integer = (startIndex + offset) Mod _items.Count
                Dim candidate = If(_items(index), String.Empty)
                If candidate.StartsWith(prefix, StringComparison.CurrentCultureIgnoreCase) Then
                    SelectedIndex = index
                    Return True
                End If
            Next
            Return False
        End Function

        Private Sub ResetKeyboardSearch()
            _keyboardSearchPrefix = String.Empty
            _keyboardSearchLastUtc = DateTime.MinValue
        End Sub

        ''' <summary>
        ''' Closes the popup before items change, since the open list content was built from the
        ''' item list. The service check also catches a popup the service still tracks after the
        ''' open flag was cleared.
        ''' </summary>
        Private Sub CloseDropdownForItemMutation()
            If _isDropdownOpen Then
                CloseDropdownSafe()
                Return
            End If

            If _ddService Is Nothing Then Return
            If _ddService.CurrentHandle IsNot Nothing OrElse _ddService.CurrentContent IsNot Nothing Then
                CloseDropdownSafe()
            End If
        End Sub

        ''' <summary>
        ''' Clears hover, the type-ahead prefix and the press animation, including the pressed flag.
        ''' </summary>
        Private Sub ResetInputAll()
            _hover = False
            ResetKeyboardSearch()
            StopPressPulse(True)
        End Sub

        ''' <summary>
        ''' Hover tracking only; the hit test uses the same pixel bounds as OnMouseDown.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            If Not Enabled Then Return
            Dim rBase = GetPixelBounds(ctx)
            Dim nextHover = rBase.Contains(ptPx.X, ptPx.Y)
            If nextHover <> _hover Then
                _hover = nextHover
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Handles only the button value &amp;H100000 pressed inside the face; other buttons and
        ''' clicks outside return False so they reach other handlers. Focus and the press pulse come
        ''' before the toggle so the face is already drawn as pressed when the popup opens.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            Performance.DRAVOLIOPerformanceSystem.RecordConsumerInput(Performance.DRAVOLIOPerformanceConsumerKind.ComboBox, "DRAVOLIOComboBox.OnMouseDown")
            If Not Enabled Then Return False
            If button <> &H100000 Then Return False
            Dim rBase = GetPixelBounds(ctx)
            If Not rBase.Contains(ptPx.X, ptPx.Y) Then Return False
            RequestFocus()
            PulsePress()
            _hover = True
            InvalidateVisual()
            ToggleDropdown(ctx)
            Return True
        End Function

        ''' <summary>
        ''' Clears hover and pressed together, repainting only when something changed, but always
        ''' stops the press animation.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            If _hover OrElse _pressed Then
                _hover = False
                _pressed = False
                InvalidateVisual()
            End If
            StopPressPulse(False)
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            _pressed = False
            _hover = False
            StopPressPulse(False)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' When a dropdown is open, CloseDropdownSafe already resets hover, press and search, so
        ''' the manual reset below is skipped.
        ''' </summary>
        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            If _isDropdownOpen Then
                CloseDropdownSafe()
                Return
            End If

            _pressed = False
            _hover = False
            StopPressPulse(False)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Enter and Space toggle the popup. Down opens it when closed and moves down when open.
        ''' Up, Home, End, PageUp and PageDown move the selection only while open. Escape is
        ''' consumed only when it closes an open popup; other keys return False.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            Performance.DRAVOLIOPerformanceSystem.RecordConsumerInput(Performance.DRAVOLIOPerformanceConsumerKind.ComboBox, "DRAVOLIOComboBox.OnKeyDown")
            If Not Enabled Then Return False
            Select Case keyCode
                Case Keys.Enter, Keys.Space
                    RequestFocus()
                    PulsePress()
                    ToggleDropdown(ctx)
                    Return True

                Case Keys.Down
                    RequestFocus()
                    ' Navigation keys are consumed even with no items so focus handling does not
                    ' pass them on.
                    If _items.Count <= 0 Then Return True
                    If Not _isDropdownOpen Then
                        ToggleDropdown(ctx)
                    ElseIf _selectedIndex < _items.Count - 1 Then
                        SelectedIndex = SelectedIndex + 1
                    End If
                    Return True

                Case Keys.Up
                    RequestFocus()
                    If _items.Count <= 0 Then Return True
                    If _isDropdownOpen AndAlso _selectedIndex > 0 Then
                        SelectedIndex = SelectedIndex - 1
                    End If
                    Return True

                Case Keys.Home
                    RequestFocus()
                    If _items.Count <= 0 Then Return True
                    If _isDropdownOpen Then SelectedIndex = 0
                    Return True

                Case Keys.End
                    RequestFocus()
                    If _items.Count <= 0 Then Return True
                    If _isDropdownOpen Then SelectedIndex = _items.Count - 1
                    Return True

                Case Keys.PageDown
                    RequestFocus()
                    If _items.Count <= 0 Then Return True
                    If _isDropdownOpen Then
                        ' PageDown treats no selection as index 0 and stops at the last item:
                        ' selection 3 of 20 moves to Min(19, 3 + 8) = 11, and selection -1 moves
                        ' to 8.
                        SelectedIndex = Math.Min(_items.Count - 1, Math.Max(0, _selectedIndex) + GetKeyboardPageStep())
                    End If
                    Return True

                Case Keys.PageUp
                    RequestFocus()
                    If _items.Count <= 0 Then Return True
                    If _isDropdownOpen Then
                        ' PageUp clamps at 0: selection 5 moves to Max(0, 5 - 8) = 0.
                        SelectedIndex = Math.Max(0, Math.Max(0, _selectedIndex) - GetKeyboardPageStep())
                    End If
                    Return True

                Case Keys.Escape
                    If _isDropdownOpen Then
                        CloseDropdownSafe()
                        Return True
                    End If
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Empty text is not consumed; otherwise the control takes focus and feeds the text to
        ''' type-ahead search.
        ''' </summary>
        Protected Overrides Function OnTextInput(ctx As JalriRexContext, text As String) As Boolean
            If Not Enabled Then Return False
            If String.IsNullOrEmpty(text) Then Return False
            RequestFocus()
            Return ApplyKeyboardTextSearch(text)
        End Function

        ''' <summary>
        ''' Replaces all items and always resets the selection to the first item, or -1 when the new
        ''' list is empty. Null input clears the list, and null entries are stored as empty strings.
        ''' </summary>
        Public Sub SetItems(items As IEnumerable(Of String))
            Dim previousIndex = _selectedIndex
            Dim previousText = SelectedText

            ' The popup is closed and the search reset before the list is touched, so no open list
            ' content refers to items being replaced.
            CloseDropdownForItemMutation()
            ResetKeyboardSearch()
            _items.Clear()
            If items IsNot Nothing Then
                For Each item In items
                    _items.Add(If(item, String.Empty))
                Next
            End If
            _selectedIndex = If(_items.Count > 0, 0, -1)
            InvalidateVisual()
            RaiseSelectionChangedIfEffectiveValueChanged(previousIndex, previousText)
        End Sub

        ''' <summary>
        ''' Appends items while keeping the current selection, except that an empty control gains
        ''' selection 0 once items exist. A null sequence returns before anything is done; an empty
        ''' sequence still closes the dropdown and resets search before returning.
        ''' </summary>
        Public Sub AddItems(items As IEnumerable(Of String))
            If items Is Nothing Then Return
            Dim previousIndex = _selectedIndex
            Dim previousText = SelectedText
            Dim hasAppendedItem = False
            CloseDropdownForItemMutation()
            ResetKeyboardSearch()
            For Each item In items
                _items.Add(If(item, String.Empty))
                hasAppendedItem = True
            Next
            If Not hasAppendedItem Then Return

            ' Appending cannot make a valid index invalid, so the Else branch leaves existing
            ' selections unchanged.
            If _selectedIndex = -1 AndAlso _items.Count > 0 Then
                _selectedIndex = 0
            Else
                _selectedIndex = NormalizeSelectionIndex(_selectedIndex)
            End If
            InvalidateVisual()
            RaiseSelectionChangedIfEffectiveValueChanged(previousIndex, previousText)
        End Sub

        ''' <summary>
        ''' Empties the list and selection; SelectionChanged fires only if there was a selection
        ''' before.
        ''' </summary>
        Public Sub ClearItems()
            Dim previousIndex = _selectedIndex
            Dim previousText = SelectedText
            CloseDropdownForItemMutation()
            ResetKeyboardSearch()
            _items.Clear()
            _selectedIndex = -1
            InvalidateVisual()
            RaiseSelectionChangedIfEffectiveValueChanged(previousIndex, previousText)
        End Sub

        ''' <summary>
        ''' With items this selects index 0; with none it sets -1, which raises nothing if the
        ''' selection was already -1.
        ''' </summary>
        Public Sub SelectFirst()
            If _items.Count > 0 Then
                SelectedIndex = 0
            Else
                SelectedIndex = -1
            End If
        End Sub

        ''' <summary>
        ''' Closes the popup and stops the animation before releasing painters and runtime
        ''' references, because closing needs the runtime. Each painter's disposal is guarded
        ''' separately so one failure does not skip the other.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                CloseDropdownSafe()
                StopPressPulse(True)

                Try
                    _shadowPainter.Dispose()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
                Try
                    _primitives.Dispose()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                ' Clearing these references means a late ResolveFloatRuntime or
                ' ResolveSurfaceSizePx call finds nothing and takes the no-runtime paths.
                SurfaceSizeProvider = Nothing
                _comboRuntimeServices = Nothing
                _floatRuntime = Nothing
            End If
            MyBase.Dispose(disposing)
        End Sub

        Public ReadOnly Property Items As IReadOnlyList(Of String)
            Get
                Return _itemsView
            End Get
        End Property

        Public ReadOnly Property ItemCount As Integer
            Get
                Return _items.Count
            End Get
        End Property

        ''' <summary>
        ''' The setter normalizes first, so out-of-range values become -1. Only a real change
        ''' updates the open popup, repaints and raises SelectionChanged; assigning the current
        ''' index does nothing.
        ''' </summary>
        Public Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
            Set(value As Integer)
                Dim nextIndex = NormalizeSelectionIndex(value)
                If _selectedIndex <> nextIndex Then
                    _selectedIndex = nextIndex
                    SyncOpenDropdownSelection()
                    InvalidateVisual()
                    RaiseSelectionChangedSafe()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns an empty string when nothing is selected; callers such as DrawText treat empty
        ''' as "show the placeholder".
        ''' </summary>
        Public ReadOnly Property SelectedText As String
            Get
                If _selectedIndex >= 0 AndAlso _selectedIndex < _items.Count Then
                    Return If(_items(_selectedIndex), String.Empty)
                End If
                Return String.Empty
            End Get
        End Property


        ''' <summary>
        ''' Draws the closed face in order: shadow when enabled, acrylic surface, state overlay,
        ''' chevron, then text, each drawn over the previous layers. Rendering is skipped without a
        ''' canvas, context, theme or surface theme, or when the bounds are 1 px or less.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            ' Checks that the type-level contract resolved at class load can be consumed before
            ' any painter uses it.
            _contract.AssertConsumable()

            Dim dpi = General.PixelSnap.SafeDpi(ctx.Dpi)
            Dim app = ctx.Theme
            If app Is Nothing Then Return

            Dim foundation = Theming.DRAVOLIOAppThemeContracts.Foundation(app)
            Dim surfaceS As Theming.IMASFoundationSurfaceTheme = foundation.Surface
            If surfaceS Is Nothing Then Return

            Dim ringM = General.DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            ' The base rectangle is snapped with interaction-ring metrics, so the face and its
            ' focus ring align to the pixel grid.
            Dim rBase = General.DRAVOLIOSurfaceInteractionRing.SnapBaseRect(pixelBounds, ringM)

            If rBase.Width <= 1.0F OrElse rBase.Height <= 1.0F Then Return

            ' Stored only after the snapped rectangle passes the size check, so anchor fallbacks
            ' never see a degenerate rectangle from Render.
            _lastPixelBounds = rBase
            Dim plan = DRAVOLIOComboBoxLayoutPlan.Create(ctx, rBase, SizeIntent)
            ' Text layout uses the plan's metric DPI when a plan exists; shadow, surface and
            ' chevron use the raw context DPI.
            Dim metricDpi = If(plan Is Nothing, dpi, plan.MetricDpi)
            If Enabled Then
                _shadowPainter.DrawLayeredShadow(canvas, rBase, _contract, dpi, surfaceS)
            End If

            _primitives.DrawAcrylicSurface(canvas, ctx, rBase, dpi, _contract)
            DrawInteractionOverlay(canvas, app, rBase, dpi)

            Dim iconRect = DRAVOLIOVisualPrimitivesPainter.ComputeChevronDownGlyphRect(rBase, dpi)
            _primitives.DrawChevronDown(canvas, ctx, iconRect, dpi, Not Enabled)

            DrawText(canvas, ctx, rBase, dpi, metricDpi)
        End Sub

        ''' <summary>
        ''' No overlay is drawn in the plain Enabled state; other states build an overlay and draw
        ''' it only when it enables a fill or a ring.
        ''' </summary>
        Private Sub DrawInteractionOverlay(canvas As SKCanvas, app As Theming.IMASAppTheme, rBase As SKRect, dpi As Single)
            If canvas Is Nothing OrElse app Is Nothing Then Return
            Dim isOpen As Boolean = _isDropdownOpen
            Dim hasFocus As Boolean = HasKeyboardFocus
            Dim state As Architecture.MelneZaState = ResolveComboBoxMelneZaState(Enabled, _pressed, isOpen, _hover, hasFocus)
            If state = Architecture.MelneZaState.Enabled Then Return

            Dim overlay = Architecture.MelneZaResolver.Build(_contract, state, app, General.DRAVOLIOVisualInteractionIntent.Normal)
            If overlay.FillEnabled OrElse overlay.RingEnabled Then
                General.DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas,
                                                              rBase,
                                                              _contract,
                                                              overlay,
                                                              dpi,
                                                              -1.0F,
                                                              -1.0F,
                                                              -1.0F,
                                                              -1.0F)
            End If
        End Sub

        ''' <summary>
        ''' Prefers the layout content rectangle: logical units times dpi, inset on each side by the
        ''' ring path inset, then snapped. For example, logical (10, 5, 110, 37) at dpi 1.5 with a 2
        ''' px inset gives (17, 9.5, 163, 53.5) before snapping. If that is unusable, the rectangle
        ''' is derived from the face with room reserved for the right-hand chevron.
        ''' </summary>
        Private Function ResolveTextContentBoundsPx(rBase As SKRect,
                                                    dpi As Single,
                                                    metricDpi As Single) As SKRect
            Dim layoutContentLogical = GetLayoutContentBoundsLogicalInternal()
            If layoutContentLogical.Width > 1.0F AndAlso layoutContentLogical.Height > 1.0F Then
                Dim layoutContentPx = New SKRect(
                    layoutContentLogical.Left * dpi,
                    layoutContentLogical.Top * dpi,
                    layoutContentLogical.Right * dpi,
                    layoutContentLogical.Bottom * dpi)
                Dim ringM = General.DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
                Dim inset = Math.Max(0.0F, ringM.RingPathInsetPx)
                Dim innerContent = New SKRect(
                    layoutContentPx.Left + inset,
                    layoutContentPx.Top + inset,
                    layoutContentPx.Right - inset,
                    layoutContentPx.Bottom - inset)
                If innerContent.Width > 1.0F AndAlso innerContent.Height > 1.0F Then
                    Return General.PixelSnap.SnapRectHalf(innerContent)
                End If
            End If

            ' The fallback path uses the sanitized metric DPI and the fixed 32.0F argument
            ' together with ComboBoxTokens.TextRightPadDip.
            Dim safeMetricDpi = General.PixelSnap.SafeDpi(metricDpi)

            Dim contentRect = Layout.InputLayoutPrimitives.ComputeInputContentRect(rBase, safeMetricDpi, False, 0.0F)
            Return Layout.InputLayoutPrimitives.ComputeTextBoundsForRightIcon(contentRect, safeMetricDpi, 32.0F, 0.0F, ComboBoxTokens.TextRightPadDip)
        End Function

        ''' <summary>
        ''' Draws one left-aligned line of text, showing "Select..." when nothing is selected;
        ''' nothing is drawn without an input theme.
        ''' </summary>
        Private Sub DrawText(canvas As SKCanvas, ctx As JalriRexContext, rBase As SKRect, dpi As Single, metricDpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return

            Dim theme = ctx.InputTheme
            If theme Is Nothing Then Return

            Dim textBounds = ResolveTextContentBoundsPx(rBase, dpi, metricDpi)
            Dim txt = SelectedText
            Dim shown = If(String.IsNullOrEmpty(txt), "Select...", txt)
            ' The colour resolver receives the raw selected text, not the displayed placeholder,
            ' along with the disabled state.
            Dim textColor = Values.TypographyTextPrimitives.ResolveInputLikeTextColor(theme, Not Enabled, txt)
            Dim align = Values.TypographyTextPrimitives.TextAlign.Left

            Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, shown, textBounds, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.SelectionText, textColor, align,
                                                               False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        Private Sub IMASControlRuntimeServicesConsumer_BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices) Implements Controls.IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
            BindControlRuntimeServices(services)
        End Sub

        ''' <summary>
        ''' Rebinding to different services closes any open dropdown first, because
        ''' ResolveFloatRuntime may now return another runtime. Binding the same instance again does
        ''' nothing.
        ''' </summary>
        Friend Sub BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices)
            If Object.ReferenceEquals(_comboRuntimeServices, services) Then Return
            CloseDropdownSafe()
            _comboRuntimeServices = services
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' A hidden or disabled combo box never takes keyboard focus.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Visible AndAlso Enabled
        End Function

        ''' <summary>
        ''' Disabling closes the popup and clears hover, press and search, so a disabled face never
        ''' appears pressed or open.
        ''' </summary>
        Protected Overrides Sub OnEnabledChanged()
            MyBase.OnEnabledChanged()
            If Not Enabled Then
                CloseDropdownSafe()
                ResetInputAll()
            End If
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Hiding closes the popup and resets input, mirroring the disable path.
        ''' </summary>
        Protected Overrides Sub OnVisibleChanged()
            MyBase.OnVisibleChanged()
            If Not Visible Then
                CloseDropdownSafe()
                ResetInputAll()
            End If
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Repaints so the focus overlay chosen by ResolveComboBoxMelneZaState appears.
        ''' </summary>
        Protected Overrides Sub OnGotKeyboardFocus()
            MyBase.OnGotKeyboardFocus()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Losing keyboard focus closes an open popup; when none is open, only the press state is
        ''' cleared and hover is kept, unlike OnHostLostFocus.
        ''' </summary>
        Protected Overrides Sub OnLostKeyboardFocus()
            MyBase.OnLostKeyboardFocus()
            If _isDropdownOpen Then
                CloseDropdownSafe()
                Return
            End If

            _pressed = False
            StopPressPulse(False)
            InvalidateVisual()
        End Sub

    End Class

End Namespace
