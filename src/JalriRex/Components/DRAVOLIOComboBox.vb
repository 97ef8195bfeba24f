' A combo box that keeps a string list and a selected index, paints its closed face with shared
' surface painters, and shows its list as a popup hosted by a float runtime instead of drawing it
' inside its own bounds. Render snaps and stores the base pixel rectangle, and ToggleDropdown
' later sizes and places the popup against that stored rectangle, so the control must have been
' rendered at a usable size before mouse or keyboard input can open the list. Opening goes through
' a dropdown service built from three callbacks over the current float runtime, and the popup
' content reports a pick back by setting SelectedIndex and closing. Hover, pressed, open and focus
' flags feed one state resolver that picks the overlay, and an 80 ms timer turns each click or key
' activation into a short pressed pulse.
Option Strict On
Option Explicit On

Imports JalriRex.Architecture
Imports JalriRex.Components.ListPopup
Imports JalriRex.Controls
Imports JalriRex.Diagnostics
Imports JalriRex.FloatRuntime
Imports JalriRex.General
Imports JalriRex.Layout
Imports JalriRex.Rendering
Imports JalriRex.Theming
Imports JalriRex.Values
Imports SkiaSharp

Namespace JalriRex.Components
    ''' <summary>
    ''' High-level DRAVOLIO combo box control.
    ''' 
    ''' Responsibilities:
    ''' - owns items + selected index,
    ''' - owns open/closed state,
    ''' - renders closed control,
    ''' - opens an anchored float popup that displays a DRAVOLIODropDownListFloatContent,
    ''' - propagates selection back to this ComboBox.
    ''' 
    ''' Design:
    ''' The dropdown list is not drawn inside the ComboBox itself.
    ''' It is hosted by the float runtime and positioned against
    ''' the last rendered pixel bounds of the control.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOComboBox
        Inherits ControlsBase

        ' Optional host-provided surface size for popup placement.
        ' Leave Nothing when no stable surface size is available.
        Public Property SurfaceSizeProvider As Func(Of SKSizeI) = Nothing

        ''' <summary>
        ''' Resolved once for the type and shared by all instances; Render's consumability check,
        ''' every painter and the overlay resolver all read this same contract.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOComboBox))

#Region "Factory API"
        ''' <summary>
        ''' Factory: tạo ComboBox mặc định.
        ''' </summary>
        Public Shared Function Create() As DRAVOLIOComboBox
            Return New DRAVOLIOComboBox()
        End Function

        ''' <summary>
        ''' Factory alias: style RadiusButton.Default().WithText("...")
        ''' </summary>
        Public Shared Function [Default]() As DRAVOLIOComboBox
            Return Create()
        End Function

        ''' <summary>
        ''' Fluent: SetBounds
        ''' Set BoundsLogical theo kiểu method chain.
        ''' </summary>
        Public Function SetBounds(bounds As SKRect) As DRAVOLIOComboBox
            BoundsLogical = bounds
            Return Me
        End Function

        ''' <summary>
        ''' Fluent: WithBounds
        ''' Chuẩn style DRAVOLIO theo RadiusButton.
        ''' </summary>
        Public Function WithBounds(bounds As SKRect) As DRAVOLIOComboBox
            Return SetBounds(bounds)
        End Function

        ''' <summary>
        ''' Fluent: WithBounds(x, y, width, height)
        ''' </summary>
        Public Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOComboBox
            ' Negative sizes are clamped to zero, so WithBounds(10, 20, -5, 30) gives a zero-width
            ' rectangle from (10,20) to (10,50) rather than an inverted one.
            BoundsLogical = New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height))
            Return Me
        End Function

        ''' <summary>
        ''' Fluent: WithItems
        ''' Set item list theo kiểu method chain.
        ''' </summary>
        Public Function WithItems(items As IEnumerable(Of String)) As DRAVOLIOComboBox
            ' SetItems moves the selection to the first item, or to -1 for an empty list, without
            ' raising SelectionChanged.
            SetItems(items)
            Return Me
        End Function

        ''' <summary>
        ''' Fluent alias: AddItems
        ''' </summary>
        Public Function AddRange(items As IEnumerable(Of String)) As DRAVOLIOComboBox
            ' Appends without clearing; the selection only moves when it was -1.
            AddItems(items)
            Return Me
        End Function

        ''' <summary>
        ''' Fluent: Clear
        ''' Xoá toàn bộ item.
        ''' </summary>
        Public Function Clear() As DRAVOLIOComboBox
            ' Goes through ClearItems, which also closes an open dropdown.
            ClearItems()
            Return Me
        End Function

        ''' <summary>
        ''' Fluent: SelectIndex
        ''' Set selected index. Nếu không nằm trong range thì SelectedIndex sẽ về -1.
        ''' </summary>
        Public Function SelectIndex(index As Integer) As DRAVOLIOComboBox
            ' Goes through the SelectedIndex setter, so out-of-range values become -1 and
            ' SelectionChanged fires only when the stored index actually changes.
            SelectedIndex = index
            Return Me
        End Function

        ''' <summary>
        ''' Fluent: SelectFirstItem
        ''' </summary>
        Public Function SelectFirstItem() As DRAVOLIOComboBox
            SelectFirst()
            Return Me
        End Function

        ''' <summary>
        ''' Fluent: WithSurfaceSizeProvider
        ''' Provides real host/surface size for popup placement.
        ''' </summary>
        Public Function WithSurfaceSizeProvider(provider As Func(Of SKSizeI)) As DRAVOLIOComboBox
            SurfaceSizeProvider = provider
            Return Me
        End Function

        Friend Function WithFloatRuntime(runtime As DRAVOLIOFloatRuntime) As DRAVOLIOComboBox
            ' Assigning through the FloatRuntime property rather than the field closes any
            ' dropdown opened on the previous runtime before switching.
            FloatRuntime = runtime
            Return Me
        End Function

        ''' <summary>
        ''' Fluent: OnSelectionChanged(handler)
        ''' Đăng ký event dạng EventHandler.
        ''' </summary>
        Public Function OnSelectionChanged(handler As EventHandler) As DRAVOLIOComboBox
            ' A Nothing handler is ignored and the chain still returns the control.
            If handler IsNot Nothing Then
                AddHandler SelectionChanged, handler
            End If
            Return Me
        End Function

        ''' <summary>
        ''' Fluent: OnSelectionChanged(action(control,index,text))
        ''' Interop-friendly, ngắn gọn để attach từ host/cửa sổ.
        ''' </summary>
        Public Function OnSelectionChanged(action As Action(Of DRAVOLIOComboBox, Integer, String)) As DRAVOLIOComboBox
            If action Is Nothing Then Return Me
            ' The wrapper ignores the event's sender and arguments and reads SelectedIndex and
            ' SelectedText when the event is raised, so the action sees the new selection.
            AddHandler SelectionChanged,
                Sub(sender, e)
                    action(Me, Me.SelectedIndex, Me.SelectedText)
                End Sub
            Return Me
        End Function
#End Region

#Region "Public events"

        ''' <summary>
        ''' Raised whenever SelectedIndex changes (user click or programmatic assignment).
        ''' </summary>
        Public Event SelectionChanged As EventHandler
#End Region

#Region "State fields"

        ''' <summary>
        ''' Item texts in display order; SetItems and AddItems store String.Empty in place of
        ''' Nothing entries.
        ''' </summary>
        Private ReadOnly _items As New List(Of String)
        ''' <summary>
        ''' -1 means no selection; the setter clamps any out-of-range value to -1.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        ''' <summary>
        ''' Hover and pressed are transient visual flags used only for the overlay; ResetInputAll
        ''' clears both.
        ''' </summary>
        Private _hover As Boolean
        Private _pressed As Boolean

        ''' <summary>
        ''' Tracks whether the dropdown owned by this control is considered open.
        ''' </summary>
        Private _isDropdownOpen As Boolean

        ''' <summary>
        ''' Last snapped pixel bounds used to position the dropdown.
        ''' </summary>
        Private _lastPixelBounds As SKRect

        ''' <summary>
        ''' Optional float runtime used to host the dropdown list.
        ''' </summary>
        Private _floatRuntime As DRAVOLIOFloatRuntime

        ' A short press pulse timer so keyboard-triggered clicks can still
        ' produce a brief "pressed" visual state.
        Private ReadOnly _pressPulseTimer As New Timer() With {
            .Interval = 80
        }

        ' Dropdown service: checks, closes and shows the popup owned by this control
        ' through the float runtime.
        Private ReadOnly _ddService As New DropDownService(
            Function(handle) As Boolean
                ' Without a runtime or a handle there is nothing that can be open, so the check
                ' reports closed.
                If _floatRuntime Is Nothing Then Return False
                If handle Is Nothing Then Return False
                Try
                    ' Any exception from the runtime is read as closed and, unlike the close
                    ' callback below, is not passed to the silencer.
                    Return _floatRuntime.IsOpen(handle)
                Catch
                    Return False
                End Try
            End Function,
            Function(handle) As Boolean
                If _floatRuntime Is Nothing Then Return False
                If handle Is Nothing Then Return False
                Try
                    ' Closes with the Programmatic reason; a failure is swallowed and reported as
                    ' not closed.
                    Return _floatRuntime.Close(handle, DRAVOLIOFloatCloseReason.Programmatic)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                    Return False
                End Try
            End Function,
            Function(ownerKey, content, boundsPx) ShowDropDownFloat(ownerKey, content, boundsPx)
        )

        Public Sub New()
            ' Hooks the pulse tick once per instance; Dispose removes this same handler.
            AddHandler _pressPulseTimer.Tick, AddressOf OnPulseTick
        End Sub

#End Region

#Region "Shared effect / caching"

        ''' <summary>
        ''' Painters owned by this instance and disposed in Dispose.
        ''' </summary>
        Private ReadOnly _shadowPainter As New SurfaceShadowPainter()
        Private ReadOnly _primitives As New SurfacePrimitivesPainter()

#End Region

#Region "Items API"

        ''' <summary>
        ''' Replaces the whole list, mapping Nothing entries to String.Empty, and writes
        ''' _selectedIndex directly, so SelectionChanged is not raised even when the selection
        ''' moves, say from 3 to 0. A Nothing argument leaves an empty list with no selection.
        ''' </summary>
        Public Sub SetItems(items As IEnumerable(Of String))
            _items.Clear()

            If items IsNot Nothing Then

                For Each it In items
                    _items.Add(If(it, String.Empty))
                Next
            End If

            ' Default selection: first item if available, otherwise none.
            If _items.Count > 0 Then
                _selectedIndex = 0
            Else
                _selectedIndex = -1
            End If

            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Appends to the existing list; a Nothing argument returns at once without even a repaint.
        ''' An existing selection is kept, and a -1 selection becomes 0 once the list is non-empty,
        ''' again without raising SelectionChanged.
        ''' </summary>
        Public Sub AddItems(items As IEnumerable(Of String))
            If items Is Nothing Then Return

            For Each it In items
                _items.Add(If(it, String.Empty))
            Next

            ' If nothing selected and we just added items, select the first one.
            If _selectedIndex = -1 AndAlso _items.Count > 0 Then
                _selectedIndex = 0
            End If

            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Empties the list and clears the selection by writing the field, so no SelectionChanged
        ''' is raised, then closes any open dropdown.
        ''' </summary>
        Public Sub ClearItems()
            _items.Clear()
            _selectedIndex = -1
            CloseDropdownSafe()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Unlike SetItems, this goes through the SelectedIndex setter, so SelectionChanged fires
        ''' when the index changes, for example from 2 to 0.
        ''' </summary>
        Public Sub SelectFirst()
            If _items.Count > 0 Then
                SelectedIndex = 0
            Else
                SelectedIndex = -1
            End If
        End Sub

        ''' <summary>
        ''' Returns the backing list itself; adding or removing through it does not adjust the
        ''' selection, close the dropdown or repaint, and SelectedIndex is only checked against the
        ''' count on its next assignment.
        ''' </summary>
        Public ReadOnly Property Items As IList(Of String)
            Get
                Return _items
            End Get
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get

            Set(value As Integer)
                ' Anything below -1 or at or beyond the count collapses to -1; with 3 items, both
                ' 5 and -7 give -1 while 2 is kept.
                If value < -1 OrElse value >= _items.Count Then
                    value = -1
                End If

                ' Repaint and event happen only on a real change, so assigning the current index
                ' again does nothing.
                If _selectedIndex <> value Then
                    _selectedIndex = value
                    InvalidateVisual()
                    RaiseEvent SelectionChanged(Me, EventArgs.Empty)
                End If
            End Set
        End Property

        Public ReadOnly Property SelectedText As String
            Get
                ' An index left beyond the list after it shrank through Items, or -1, returns
                ' String.Empty, as does a Nothing entry.
                If _selectedIndex >= 0 AndAlso _selectedIndex < _items.Count Then
                    Return If(_items(_selectedIndex), String.Empty)
                End If
                Return String.Empty
            End Get
        End Property

#End Region

#Region "Lifecycle / focus contract"

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            ' Focus is offered only while the control can be both seen and used.
            Return Visible AndAlso Enabled
        End Function

        Protected Overrides Sub OnEnabledChanged()
            MyBase.OnEnabledChanged()

            ' Becoming disabled closes the popup and drops hover and pressed, so a later re-enable
            ' starts from the neutral look.
            If Not Enabled Then
                CloseDropdownSafe()
                ResetInputAll()
            End If

            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnVisibleChanged()
            MyBase.OnVisibleChanged()

            ' The same cleanup runs when the control is hidden.
            If Not Visible Then
                CloseDropdownSafe()
                ResetInputAll()
            End If

            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnGotKeyboardFocus()
            MyBase.OnGotKeyboardFocus()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Clears only the pressed pulse; hover is kept and an open dropdown is not closed here.
        ''' </summary>
        Protected Overrides Sub OnLostKeyboardFocus()
            MyBase.OnLostKeyboardFocus()

            ' Clear temporary keyboard visual state when focus is lost.
            _pressed = False

            Try
                _pressPulseTimer.Stop()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            InvalidateVisual()
        End Sub

#End Region

#Region "Render"

        ''' <summary>
        ''' Paints in a fixed order, each layer over the previous: shadow, acrylic skin, state
        ''' overlay, chevron, then text, so the text ends up on top.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As ThemeContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Anything at or under one pixel on either axis is skipped before any painting or
            ' anchor update.
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Call _contract.AssertConsumable()

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)

            Dim app = ctx.Theme

            If app Is Nothing Then Return
            Dim s = app.Surface
            If s Is Nothing Then Return

            ' --- base rect ---
            ' Một ComboBox nhỏ vẫn nên ăn cùng language với DRAVOLIOCard nhưng được rút gọn hơn.
            Dim ring = SurfaceRing.GetMetrics(dpi)
            ' The ring metrics snap the base rectangle, and the size is checked again on the
            ' snapped result before it is stored as the popup anchor.
            Dim rBase = SurfaceRing.SnapBaseRect(pixelBounds, ring)
            If rBase.Width <= 1.0F OrElse rBase.Height <= 1.0F Then Return

            ' Store base pixel bounds so the dropdown anchor can be computed precisely.
            _lastPixelBounds = rBase

            ' --- shadow (compact, phù hợp unit control như Button/ComboBox nhỏ) ---
            If Enabled Then
                ' The shadow is drawn only while enabled; a disabled control still gets skin,
                ' chevron and text.
                _shadowPainter.DrawLayeredShadow(canvas,
                                                 rBase,
                                                 _contract,
                                                 dpi,
                                                 s)
            End If

            ' --- skin ---
            _primitives.DrawAcrylicSurface(canvas, ctx, rBase, dpi, _contract)

            ' --- interaction overlay ---
            DrawInteractionOverlay(canvas, app, rBase, dpi)

            ' --- chevron ---
            Dim glyph = SurfacePrimitivesPainter.ComputeChevronDownGlyphRect(rBase, dpi)
            ' The last argument asks for the chevron's disabled look.
            _primitives.DrawChevronDown(canvas, ctx, glyph, dpi, Not Enabled)

            ' --- text ---
            DrawText(canvas, ctx, rBase, dpi)
        End Sub

        Private Sub DrawInteractionOverlay(canvas As SKCanvas, app As IAppTheme, rBase As SKRect, dpi As Single)
            If canvas Is Nothing OrElse app Is Nothing Then Return

            ' Builds the state from the current flags; the priority order lives in
            ' ResolveComboBoxMelneZaState.
            Dim interactionState As MelneZaState = ResolveComboBoxMelneZaState(
            Enabled,
            _pressed,
            _isDropdownOpen,
            _hover,
            HasKeyboardFocus)

            ' The plain enabled state draws no overlay at all, so an idle control shows only its
            ' skin.
            If interactionState = MelneZaState.Enabled Then Return

            Dim overlay = MelneZaResolver.Build(
            _contract,
            interactionState,
            app,
            InteractionIntent.Normal)

            ' Drawn only when the resolver enabled at least a fill or a ring for this state.
            If overlay.FillEnabled OrElse overlay.RingEnabled Then

                SurfaceRing.DrawOverlay(canvas, rBase, _contract, overlay, dpi)

            End If
        End Sub

        Private Sub DrawText(canvas As SKCanvas, ctx As ThemeContext, rBase As SKRect, dpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return

            Dim inputTheme = ctx.InputTheme
            If inputTheme Is Nothing Then Return

            Dim content = InputLayoutPrimitives.ComputeInputContentRect(rBase, dpi, False, 0.0F)

            ' Chừa chỗ cho chevron để không vẽ chồng lên chữ nếu text chạm toàn bộ rect.
            Dim textBounds = InputLayoutPrimitives.ComputeTextBoundsForRightIcon(content, dpi, 34.0F, 0.0F, 4.0F)

            ' --- text ---
            Dim actual = SelectedText
            ' With no selection or an empty item text, the placeholder is shown instead.
            Dim display = If(String.IsNullOrEmpty(actual), "Select...", actual)
            ' The color is resolved from the real selected text, not the placeholder, together
            ' with the disabled flag.
            Dim textColor = TypographyTextPrimitives.ResolveInputLikeTextColor(inputTheme, Not Enabled, actual)

            TypographyTextPrimitives.DrawSingleLineText(
                                                            canvas,
                                                            ctx,
                                                            display,
                                                            textBounds,
                                                            dpi,
                                                            Typography.TextStyle.SelectionText,
        textColor)
        End Sub

#End Region

#Region "Input handling"

#Region "Input runtime"

        Protected Overrides Sub OnMouseMove(ctx As ThemeContext, ptPx As SKPoint)
            If Not Enabled Then Return

            ' Hit testing uses GetPixelBounds for this context, not the stored _lastPixelBounds
            ' that anchors the popup.
            Dim rBase = GetPixelBounds(ctx)

            Dim nowHover = rBase.Contains(ptPx.X, ptPx.Y)
            ' Repaints only when hover actually flips, so moves within the control request no
            ' repaint.
            If nowHover <> _hover Then
                _hover = nowHover
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function OnMouseDown(ctx As ThemeContext,
                                                 ptPx As SKPoint,
                                                 button As Integer) As Boolean
            If Not Enabled Then Return False

            ' Only the left button opens the list; other buttons are reported as unhandled.
            If button <> CInt(MouseButtons.Left) Then Return False

            Dim rBase = GetPixelBounds(ctx)
            If Not rBase.Contains(ptPx.X, ptPx.Y) Then Return False

            ' Take keyboard focus so the combo box can listen to arrow keys / Enter / Esc.
            RequestFocus()

            ' Pulse + toggle popup.
            PulsePress()
            ' Hover is set directly so the overlay is right even without a preceding move event.
            _hover = True
            InvalidateVisual()
            ' Opens when closed and closes when open; True is returned even if ToggleDropdown
            ' bailed out on one of its guards.
            ToggleDropdown(ctx)

            Return True
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As ThemeContext)
            ' Reset transient visual state when pointer leaves.
            If _hover OrElse _pressed Then
                _hover = False
                _pressed = False
                InvalidateVisual()
            End If

            Try
                _pressPulseTimer.Stop()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Clears hover and pressed and stops the pulse, but leaves the dropdown's open state
        ''' alone.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ctx As ThemeContext)
            _pressed = False
            _hover = False

            Try
                _pressPulseTimer.Stop()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Same reset when the host loses focus; an open dropdown is not closed here.
        ''' </summary>
        Protected Overrides Sub OnHostLostFocus(ctx As ThemeContext)
            _pressed = False
            _hover = False

            Try
                _pressPulseTimer.Stop()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As ThemeContext,
                                               keyCode As Keys) As Boolean
            If Not Enabled Then Return False

            ' Enter and Space toggle, Down opens or steps forward, Up only steps back while open,
            ' and Escape only closes; every other key returns False.
            Select Case keyCode
                Case Keys.Enter, Keys.Space
                    RequestFocus()
                    PulsePress()
                    ToggleDropdown(ctx)
                    Return True

                Case Keys.Down
                    RequestFocus()
                    ' An empty list consumes the arrow key without doing anything.
                    If _items.Count <= 0 Then Return True
                    If Not _isDropdownOpen Then
                        ToggleDropdown(ctx)
                    Else
                        ' Stops at the last item: with 3 items and index 2, Down leaves it at 2,
                        ' while from -1 it moves to 0. Each step goes through the setter, so
                        ' SelectionChanged fires once per step.
                        If _selectedIndex < _items.Count - 1 Then
                            SelectedIndex += 1
                        End If
                    End If
                    Return True

                Case Keys.Up
                    RequestFocus()
                    If _items.Count <= 0 Then Return True
                    ' Up does nothing while closed and stops at 0; from -1 it also does nothing
                    ' because -1 is not above 0.
                    If _isDropdownOpen AndAlso _selectedIndex > 0 Then
                        SelectedIndex -= 1
                    End If
                    Return True

                Case Keys.Escape
                    ' Escape is consumed only when it actually closes the list, and otherwise is
                    ' left for the host.
                    If _isDropdownOpen Then
                        CloseDropdownSafe()
                        Return True
                    End If
            End Select

            Return False
        End Function

#End Region

#End Region

#Region "Dropdown popup"

        ''' <summary>
        ''' Float runtime that hosts the dropdown popup.
        ''' Changing it closes any open dropdown first.
        ''' </summary>
        Friend Property FloatRuntime As DRAVOLIOFloatRuntime
            Get
                Return _floatRuntime
            End Get
            Set(value As DRAVOLIOFloatRuntime)
                ' Closing comes first, while _floatRuntime still points at the old runtime,
                ' because the dropdown service's close callback reads this field; reassigning
                ' first would send the close to the new runtime.
                If Not ReferenceEquals(_floatRuntime, value) Then
                    CloseDropdownSafe()
                    _floatRuntime = value
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Opens the combo popup through the dropdown service, or closes it when already open.
        ''' </summary>
        Private Sub ToggleDropdown(ctx As ThemeContext)
            ' Each guard returns silently: no context, no runtime, or a disabled or hidden control
            ' means nothing happens.
            If ctx Is Nothing Then Return
            If _floatRuntime Is Nothing Then Return
            If Not Enabled OrElse Not Visible Then Return

            ' An empty combo box should not enter the dropdown flow.
            If _items.Count <= 0 Then
                ' An empty list closes any leftover dropdown rather than opening one.
                CloseDropdownSafe()
                Return
            End If

            ' Use the last rendered anchor rectangle in pixels.
            If _lastPixelBounds.Width <= 1.0F OrElse _lastPixelBounds.Height <= 1.0F Then Return

            ' If already open then toggle closed.
            If _isDropdownOpen Then
                ' A second activation closes; this is how Enter, Space and a repeated click act as
                ' a toggle.
                CloseDropdownSafe()
                InvalidateVisual()
                Return
            End If

            ' Keep one dropdown open at a time.
            _ddService.CloseAny()
            ' The open flag is set before the popup is shown, so the next repaint already uses the
            ' Focused track.
            _isDropdownOpen = True

            InvalidateVisual()

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim itemsCopy = _items
            ' The selected index is captured by value at opening time and handed to the list
            ' content.
            Dim selectedIndexCopy = _selectedIndex

            ' Content callbacks in order: a pick sets SelectedIndex, firing SelectionChanged on a
            ' change, then closes; the second marks hover; the third clears open, pressed and
            ' hover and stops the pulse; then the layout builder, the context, and a function
            ' returning the host's current context or Nothing without a host.
            Dim contentFactory As IMASFloatContent =
            New DRAVOLIODropDownListFloatContent(
                itemsCopy,
                selectedIndexCopy,
                Sub(index, text)
                    SelectedIndex = index
                    CloseDropdownSafe()
                End Sub,
                Sub()
                    _hover = True
                    InvalidateVisual()
                End Sub,
                Sub()
                    _isDropdownOpen = False
                    _pressed = False
                    _hover = False

                    Try
                        _pressPulseTimer.Stop()
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.Swallow(ex)
                    End Try

                    InvalidateVisual()
                End Sub,
                Function(contract, innerWidth, innerHeight, dpi2, total)
                    Return ListPopupLayout.Build(contract, innerWidth, innerHeight, dpi2, total)
                End Function,
                ctx,
                Function()
                    Return If(Host Is Nothing, Nothing, Host.TryGetContext())
                End Function)

            ' Width is the control's width but at least 120 logical units: at dpi 1.5 a 150 px
            ' control is 100 logical, raised to 120, giving 180 px, while a 300 px control keeps
            ' 300 px. Height is a fixed 260 logical units, 390 px at dpi 1.5.
            Dim contentWidth As Single = Math.Max(120.0F, _lastPixelBounds.Width / dpi) * dpi
            Dim contentHeight As Single = 260.0F * dpi

            ' Placement uses the anchor, the requested size, dpi, a 6-logical-unit value scaled to
            ' pixels (9 px at dpi 1.5) and the optional surface size provider.
            Dim ddBounds As SKRect =
            DropDownPositionPolicy.Calculate(
                _lastPixelBounds,
                New SKSize(contentWidth, contentHeight),
                dpi,
                6.0F * dpi,
                SurfaceSizeProvider)

            ' This control is passed as owner with the content and computed bounds; the service's
            ' show callback is ShowDropDownFloat.
            _ddService.ShowOwned(Me, contentFactory, ddBounds)
        End Sub

        ''' <summary>
        ''' Compatibility helper only.
        ''' Closes popup through owner guard.
        ''' </summary>
        Private Sub CloseDropdownSafe()
            ' The flag is cleared before the service call and input is reset even when nothing was
            ' open, so a repeated call only resets input and repaints without reaching the
            ' service.
            Dim wasOpen As Boolean = _isDropdownOpen
            _isDropdownOpen = False
            ResetInputAll()
            If wasOpen Then
                _ddService.CloseIfOwnedBy(Me)
            End If
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Builds a float request for the popup and returns the runtime's handle, or Nothing when
        ''' there is no runtime, no content, or bounds of one pixel or less on either axis.
        ''' </summary>
        Private Function ShowDropDownFloat(ownerKey As String,
                                           content As IMASFloatContent,
                                           boundsPx As SKRect) As DRAVOLIOFloatHandle
            If _floatRuntime Is Nothing Then Return Nothing
            If content Is Nothing Then Return Nothing
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return Nothing

            ' A blank owner key falls back to a fixed key so the request always carries one.
            If String.IsNullOrWhiteSpace(ownerKey) Then ownerKey = "DRAVOLIO.ComboBox.DropDown"

            ' The computed dropdown rectangle serves as both anchor and initial bounds; the
            ' presentation is an 80 ms fade in and out with no background dimming.
            Dim request As New DRAVOLIOFloatRequest() With {
            .FloatKey = "DRAVOLIO.DropDownMenu",
            .OwnerKey = ownerKey,
            .Content = content,
            .RequestedSlot = DRAVOLIOFloatSlot.Popup,
            .RequestedScope = DRAVOLIOFloatScope.Owner,
            .RequestedLayer = DRAVOLIOFloatLayerLevel.Interactive,
            .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
            .AnchorRectPx = boundsPx,
            .InitialBoundsPx = boundsPx,
            .AvailableBoundsPx = ResolveAvailableBoundsPx(boundsPx),
            .RequestedPresentation = New DRAVOLIOFloatPresentation() With {
                .Placement = DRAVOLIOFloatPlacement.Fullscreen,
                .Transition = DRAVOLIOFloatTransitionKind.Fade,
                .CloseTransition = DRAVOLIOFloatTransitionKind.Fade,
                .DurationMs = 80,
                .Easing = DRAVOLIOFloatEasing.Standard,
                .DimBackground = False,
                .DimOpacity = 0.0F
            }
        }

            Return _floatRuntime.Show(request)
        End Function

        Private Function ResolveAvailableBoundsPx(fallbackBoundsPx As SKRect) As SKRect
            ' A provider size is used only when both sides exceed 1; a throwing provider is
            ' swallowed and treated as absent.
            If SurfaceSizeProvider IsNot Nothing Then
                Try
                    Dim size = SurfaceSizeProvider.Invoke()
                    If size.Width > 1 AndAlso size.Height > 1 Then
                        Return New SKRect(0.0F, 0.0F, size.Width, size.Height)
                    End If
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
            End If

            ' The fallback spans from the origin to 4 px past the popup's far edges: for bounds
            ' (10,20)-(190,410), right is max(194, 180) = 194 and bottom is max(414, 390) = 414.
            Return New SKRect(
            0.0F,
            0.0F,
            Math.Max(fallbackBoundsPx.Right + 4.0F, fallbackBoundsPx.Width),
            Math.Max(fallbackBoundsPx.Bottom + 4.0F, fallbackBoundsPx.Height))
        End Function

#End Region

#Region "Interaction keyboard pulse"

        ''' <summary>
        ''' Resolve canonical DRAVOLIO interaction state for DRAVOLIOComboBox.
        ''' Priority:
        '''   Disabled > Pressed > Open (Focused track) > Focused > Hovered > Enabled
        ''' 
        ''' Notes:
        ''' - Keyboard focus wins over hover so arrow/Enter/Space interactions remain visible.
        ''' - Open dropdown intentionally stays on the Focused interaction track
        '''   to avoid introducing a duplicate "sub-selected" state.
        ''' </summary>
        Private Shared Function ResolveComboBoxMelneZaState(isEnabled As Boolean, isPressed As Boolean, isOpen As Boolean, isHover As Boolean, hasFocus As Boolean) As MelneZaState
            ' Checked in priority order; for example enabled, not pressed, open and hovered
            ' resolves to Focused, and a pressed control reads Pressed even while open.
            If Not isEnabled Then Return MelneZaState.Disabled
            If isPressed Then Return MelneZaState.Pressed
            If isOpen Then Return MelneZaState.Focused
            If hasFocus Then Return MelneZaState.Focused
            If isHover Then Return MelneZaState.Hovered
            Return MelneZaState.Enabled
        End Function

        ''' <summary>
        ''' Marks pressed and restarts the timer, so the pulse lasts a full interval from the latest
        ''' activation before the next tick clears it.
        ''' </summary>
        Private Sub PulsePress()
            ' Quick visual feedback for clicks and keyboard activation.
            _pressed = True

            Try
                _pressPulseTimer.Stop()
                _pressPulseTimer.Start()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Acts once: the timer is stopped on its first tick, pressed is cleared and a repaint is
        ''' requested.
        ''' </summary>
        Private Sub OnPulseTick(sender As Object, e As EventArgs)
            Try
                _pressPulseTimer.Stop()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            _pressed = False
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Clears only the transient visuals; it neither touches _isDropdownOpen nor requests a
        ''' repaint.
        ''' </summary>
        Private Sub ResetInputAll()
            _hover = False
            _pressed = False

            Try
                _pressPulseTimer.Stop()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub

#End Region

#Region "Dispose"

        ''' <summary>
        ''' Closes the popup while the runtime is still set, then unhooks and disposes the timer and
        ''' painters, each in its own guarded block so one failure does not skip the rest, and only
        ''' then drops the provider and runtime references.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                ' Close popup & release popup resources when the control is removed from visual tree.
                CloseDropdownSafe()

                Try
                    RemoveHandler _pressPulseTimer.Tick, AddressOf OnPulseTick
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    _pressPulseTimer.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    _shadowPainter.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    _primitives.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                SurfaceSizeProvider = Nothing
                _floatRuntime = Nothing
            End If

            MyBase.Dispose(disposing)
        End Sub

#End Region

    End Class
End Namespace
