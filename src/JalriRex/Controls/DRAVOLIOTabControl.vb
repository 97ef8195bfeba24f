' Implements a Skia-drawn horizontal tab strip and a card control. DRAVOLIOTabControl keeps a list
' of DRAVOLIOTabItem entries along with selection, hover, press and scroll state. Its pointer and
' key handlers update that state and call InvalidateVisual, while drawing and hit testing of tabs
' and nav buttons go to a DRAVOLIOTabRenderer that receives the control itself. Scrolling is
' animated by a WinForms timer that eases the current offset toward a clamped target, and
' selection changes raise a pending flag read through Friend members to scroll the selected tab
' into view. DRAVOLIOCard clears its surface and hands drawing to a CardPainter with the chosen
' visual style.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports SkiaSharp
Imports JalriRex.Controls
Imports JalriRex.Components
Imports JalriRex.Theming
Imports JalriRex.Architecture

Namespace JalriRex.Controls

''' <summary>
''' DRAVOLIO Tab Control control.
''' 
''' Covers:
''' - data model
''' - selection behavior
''' - keyboard navigation
''' - tooltip lookup by tab index
''' - thin Control shell above the native tab renderer/layout
''' </summary>
Public NotInheritable Class DRAVOLIOTabControl
    Inherits ControlsBase

    ''' <summary>
    ''' Resolved once per type, when the class is first used. The constructor asserts it before
    ''' building anything, and Render passes it to the renderer on every draw.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTabControl))

    Public Sub New()
        ' This runs first, so a contract that is not consumable stops construction before the
        ' renderer or timer exist.
        _contract.AssertConsumable()

        _renderer = New DRAVOLIOTabRenderer(New JalriRex.Rendering.SurfacePrimitivesPainter())

        ' A 15 ms tick drives the scroll easing in OnAnimTimerTick. The timer is only started by
        ' AnimateScrollTo.
        _animTimer = New Timer() With {
            .Interval = 15
        }
        AddHandler _animTimer.Tick, AddressOf OnAnimTimerTick

        ' Default logical size is 320 by 40 until SetBounds or WithBounds replaces it.
        BoundsLogical = New SKRect(0, 0, 320, 40)
    End Sub

    Public Shared Function Create() As DRAVOLIOTabControl
        Return New DRAVOLIOTabControl()
    End Function

    ''' <summary>
    ''' Converts the rectangle's left, top, width and height into the four-value overload, so both
    ''' overloads share the same clamping.
    ''' </summary>
    Public Sub SetBounds(ByVal bounds As SKRect)
        SetBounds(bounds.Left,
                  bounds.Top,
                  bounds.Width,
                  bounds.Height)
    End Sub

    Public Sub SetBounds(ByVal x As Single,
                         ByVal y As Single,
                         ByVal width As Single,
                         ByVal height As Single)

        ' Negative sizes collapse to zero instead of flipping the rectangle. For example,
        ' SetBounds(10, 20, -5, 30) gives left 10, top 20, right 10 and bottom 50.
        BoundsLogical = New SKRect(
            x,
            y,
            x + Math.Max(0.0F, width),
            y + Math.Max(0.0F, height))
    End Sub

    Public Function WithBounds(ByVal bounds As SKRect) As DRAVOLIOTabControl
        SetBounds(bounds)
        Return Me
    End Function

    Public Function WithBounds(ByVal x As Single,
                               ByVal y As Single,
                               ByVal width As Single,
                               ByVal height As Single) As DRAVOLIOTabControl
        SetBounds(x, y, width, height)
        Return Me
    End Function

    ''' <summary>
    ''' Fluent form of AddTab. It returns the control rather than the new item, so calls can be
    ''' chained.
    ''' </summary>
    Public Function WithTab(ByVal text As String,
                            Optional ByVal key As String = "",
                            Optional ByVal enabled As Boolean = True) As DRAVOLIOTabControl
        AddTab(text, key, enabled)
        Return Me
    End Function

    ''' <summary>
    ''' Goes through the SelectedIndex setter, so a disabled or out-of-range index clears the
    ''' selection rather than being stored.
    ''' </summary>
    Public Function WithSelectedIndex(ByVal value As Integer) As DRAVOLIOTabControl
        SelectedIndex = value
        Return Me
    End Function

    ''' <summary>
    ''' Holds the tab data in display order; indices into this list are what the renderer's HitIndex
    ''' and SelectedIndex refer to. Items exposes it as a mutable IList, so callers can add or
    ''' remove entries without going through AddTab, and selection is not adjusted when they do.
    ''' </summary>
    Private ReadOnly _items As New List(Of DRAVOLIOTabItem)
    Private ReadOnly _renderer As DRAVOLIOTabRenderer
    Private ReadOnly _animTimer As Timer

    ''' <summary>
    ''' -1 means no selection, no hovered tab or no pressed tab. Every reader checks this against
    ''' the range of _items before indexing.
    ''' </summary>
    Private _selectedIndex As Integer = -1
    Private _hoverIndex As Integer = -1
    Private _pressedIndex As Integer = -1

    Private _hoverNav As DRAVOLIOTabNavButtonKind = DRAVOLIOTabNavButtonKind.None
    Private _pressedNav As DRAVOLIOTabNavButtonKind = DRAVOLIOTabNavButtonKind.None

    ''' <summary>
    ''' _scrollOffsetPx is the offset currently drawn and _targetScrollOffsetPx is where the
    ''' animation is heading. Both are kept within 0 and _maxScrollOffsetPx by ClampScroll.
    ''' </summary>
    Private _scrollOffsetPx As Single = 0.0F
    Private _targetScrollOffsetPx As Single = 0.0F
    Private _maxScrollOffsetPx As Single = 0.0F
    Private _viewportWidthPx As Single = 0.0F
    ''' <summary>
    ''' Set when the selection changes and read through ConsumeEnsureSelectedVisibleRequest. Only
    ''' RequestEnsureSelectedVisible and ClearTabs reset it.
    ''' </summary>
    Private _pendingEnsureSelectedVisible As Boolean = False

    Public Event SelectedIndexChanged As EventHandler
    Public Event SelectedItemChanged As EventHandler

    Public ReadOnly Property Items As IList(Of DRAVOLIOTabItem)
        Get
            Return _items
        End Get
    End Property

    Public ReadOnly Property HoverIndex As Integer
        Get
            Return _hoverIndex
        End Get
    End Property

    Public ReadOnly Property PressedIndex As Integer
        Get
            Return _pressedIndex
        End Get
    End Property

    Friend ReadOnly Property HoverNavButton As DRAVOLIOTabNavButtonKind
        Get
            Return _hoverNav
        End Get
    End Property

    Friend ReadOnly Property PressedNavButton As DRAVOLIOTabNavButtonKind
        Get
            Return _pressedNav
        End Get
    End Property

    Friend ReadOnly Property ScrollOffsetPx As Single
        Get
            Return _scrollOffsetPx
        End Get
    End Property

    Public Property SelectedIndex As Integer
        Get
            Return _selectedIndex
        End Get
        Set(value As Integer)
            ' Any index that is out of range or points at a null or disabled item becomes -1. With
            ' three tabs, setting 5 clears the selection and raises both events if a tab was
            ' selected before.
            Dim normalized As Integer = NormalizeSelectableIndex(value)

            ' Events fire only on a real change, so setting the current index again raises nothing
            ' and leaves the scroll request alone.
            If _selectedIndex <> normalized Then
                _selectedIndex = normalized
                _pendingEnsureSelectedVisible = True

                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
                RaiseEvent SelectedItemChanged(Me, EventArgs.Empty)

                InvalidateVisual()
            End If
        End Set
    End Property

    Public ReadOnly Property SelectedItem As DRAVOLIOTabItem
        Get
            ' Range-checked because Items can be changed directly, which can leave _selectedIndex
            ' past the end of the list.
            If _selectedIndex < 0 OrElse _selectedIndex >= _items.Count Then
                Return Nothing
            End If

            Return _items(_selectedIndex)
        End Get
    End Property

    ''' <summary>
    ''' Builds an item whose null text or key become empty strings, then appends it.
    ''' </summary>
    Public Function AddTab(ByVal text As String,
                           Optional ByVal key As String = "",
                           Optional ByVal enabled As Boolean = True) As DRAVOLIOTabItem

        Dim item As New DRAVOLIOTabItem(text, key, enabled)
        _items.Add(item)

        ' The first enabled tab is auto-selected by writing the field directly, so no
        ' SelectedIndexChanged or SelectedItemChanged event fires. Disabled tabs are never
        ' auto-selected; adding disabled A and then enabled B selects index 1.
        If _selectedIndex < 0 AndAlso enabled Then
            _selectedIndex = _items.Count - 1
            _pendingEnsureSelectedVisible = True
        End If

        InvalidateVisual()
        Return item
    End Function

    ''' <summary>
    ''' Resets every index, nav state and scroll metric, and stops any running scroll animation. No
    ''' selection events are raised even when a tab was selected.
    ''' </summary>
    Public Sub ClearTabs()
        _items.Clear()
        _selectedIndex = -1
        _hoverIndex = -1
        _pressedIndex = -1
        _hoverNav = DRAVOLIOTabNavButtonKind.None
        _pressedNav = DRAVOLIOTabNavButtonKind.None
        _scrollOffsetPx = 0.0F
        _targetScrollOffsetPx = 0.0F
        _maxScrollOffsetPx = 0.0F
        _viewportWidthPx = 0.0F
        _pendingEnsureSelectedVisible = False
        StopAnimation()
        InvalidateVisual()
    End Sub

    Protected Overrides Sub Render(canvas As SKCanvas,
                                   ctx As JalriRex.Theming.ThemeContext,
                                   pixelBounds As SKRect)

        _renderer.Render(canvas, ctx, Me, _contract, pixelBounds)
    End Sub

    ''' <summary>
    ''' The whole control rectangle counts as a hit, including empty space past the last tab. This
    ''' lets mouse moves there clear the hover state.
    ''' </summary>
    Protected Overrides Function HitTest(ctx As JalriRex.Theming.ThemeContext, ptPx As SKPoint) As Boolean
        Return GetPixelBounds(ctx).Contains(ptPx.X, ptPx.Y)
    End Function

    Protected Overrides Sub OnMouseMove(ctx As JalriRex.Theming.ThemeContext, ptPx As SKPoint)
        Dim pixelBounds As SKRect = GetPixelBounds(ctx)
        ' Nav buttons are tested before tabs, so where a button overlaps a tab, the button wins
        ' and no tab is hovered.
        Dim navKind As DRAVOLIOTabNavButtonKind = _renderer.HitNavButton(ctx, pixelBounds, ptPx, Me)

        _hoverNav = navKind

        If navKind <> DRAVOLIOTabNavButtonKind.None Then
            _hoverIndex = -1
        Else
            _hoverIndex = _renderer.HitIndex(ctx, pixelBounds, ptPx, Me)
        End If

        InvalidateVisual()
    End Sub

    Protected Overrides Function OnMouseDown(ctx As JalriRex.Theming.ThemeContext,
                                             ptPx As SKPoint,
                                             button As Integer) As Boolean

        ' Only the left button starts a press. Other buttons return False without taking focus.
        If button <> CInt(MouseButtons.Left) Then Return False
        RequestFocus()

        Dim pixelBounds As SKRect = GetPixelBounds(ctx)
        ' A press on a nav button clears any pressed tab, so only one of the two press states is
        ' ever set.
        _pressedNav = _renderer.HitNavButton(ctx, pixelBounds, ptPx, Me)

        If _pressedNav <> DRAVOLIOTabNavButtonKind.None Then
            _pressedIndex = -1
            InvalidateVisual()
            Return True
        End If

        _pressedIndex = _renderer.HitIndex(ctx, pixelBounds, ptPx, Me)
        InvalidateVisual()

        ' Returns True only when the press landed on a tab or a nav button. A press on empty strip
        ' space still takes focus but reports False.
        Return _pressedIndex >= 0
    End Function

    Protected Overrides Function OnMouseUp(ctx As JalriRex.Theming.ThemeContext,
                                           ptPx As SKPoint,
                                           button As Integer) As Boolean

        ' A release of any other button cancels the pending press instead of completing it.
        If button <> CInt(MouseButtons.Left) Then
            _pressedIndex = -1
            _pressedNav = DRAVOLIOTabNavButtonKind.None
            InvalidateVisual()
            Return False
        End If

        Dim pixelBounds As SKRect = GetPixelBounds(ctx)
        Dim navKind As DRAVOLIOTabNavButtonKind = _renderer.HitNavButton(ctx, pixelBounds, ptPx, Me)
        ' The press is copied before being cleared, so the comparison below sees the value that
        ' OnMouseDown stored.
        Dim pressedNav As DRAVOLIOTabNavButtonKind = _pressedNav

        _pressedNav = DRAVOLIOTabNavButtonKind.None

        ' A nav button acts only when press and release hit the same button. Pressing Left and
        ' releasing over Right does nothing.
        If navKind <> DRAVOLIOTabNavButtonKind.None AndAlso navKind = pressedNav Then
            ScrollByNav(navKind)
            Return True
        End If

        Dim index As Integer = _renderer.HitIndex(ctx, pixelBounds, ptPx, Me)
        Dim pressedIndex As Integer = _pressedIndex
        _pressedIndex = -1

        ' A tab click needs press and release on the same index. Disabled tabs are still filtered
        ' out by SelectIndexIfEnabled.
        If index >= 0 AndAlso index = pressedIndex Then
            SelectIndexIfEnabled(index)
            EnsureSelectedVisible()
            Return True
        End If

        InvalidateVisual()
        ' A release over a tab or button that does not match the press is still reported as
        ' handled.
        Return index >= 0 OrElse navKind <> DRAVOLIOTabNavButtonKind.None
    End Function

    Protected Overrides Sub OnMouseLeave(ctx As JalriRex.Theming.ThemeContext)
        _hoverIndex = -1
        _pressedIndex = -1
        _hoverNav = DRAVOLIOTabNavButtonKind.None
        _pressedNav = DRAVOLIOTabNavButtonKind.None
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Like OnMouseLeave, but it also stops the scroll animation, leaving the offset wherever the
    ''' last tick put it.
    ''' </summary>
    Protected Overrides Sub OnMouseCancel(ctx As JalriRex.Theming.ThemeContext)
        _hoverIndex = -1
        _pressedIndex = -1
        _hoverNav = DRAVOLIOTabNavButtonKind.None
        _pressedNav = DRAVOLIOTabNavButtonKind.None
        StopAnimation()
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnHostLostFocus(ctx As JalriRex.Theming.ThemeContext)
        _hoverIndex = -1
        _pressedIndex = -1
        _hoverNav = DRAVOLIOTabNavButtonKind.None
        _pressedNav = DRAVOLIOTabNavButtonKind.None
        InvalidateVisual()
    End Sub

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return True
    End Function

    Protected Overrides Function OnKeyDown(ctx As JalriRex.Theming.ThemeContext,
                                           keyCode As Keys) As Boolean

        ' With no tabs, no key is handled, including PageUp and PageDown.
        If _items.Count <= 0 Then Return False

        Select Case keyCode
            Case Keys.Left
                MoveSelection(-1)
                EnsureSelectedVisible()
                Return True

            Case Keys.Right
                MoveSelection(1)
                EnsureSelectedVisible()
                Return True

            Case Keys.Home
                SelectFirstEnabled()
                EnsureSelectedVisible()
                Return True

            Case Keys.End
                SelectLastEnabled()
                EnsureSelectedVisible()
                Return True

            Case Keys.PageUp
                ' PageUp and PageDown step from the target rather than the drawn offset, so
                ' repeated presses add up. With a 500 px viewport the step is 360 px; with 40 px,
                ' 0.72 gives 28.8, so the 36 px minimum applies.
                AnimateScrollTo(_targetScrollOffsetPx - Math.Max(36.0F, _viewportWidthPx * 0.72F))
                Return True

            Case Keys.PageDown
                AnimateScrollTo(_targetScrollOffsetPx + Math.Max(36.0F, _viewportWidthPx * 0.72F))
                Return True

            ' Enter and Space only repaint and report handled when a tab is selected. Otherwise
            ' they fall through and return False.
            Case Keys.Enter, Keys.Space
                If _selectedIndex >= 0 Then
                    InvalidateVisual()
                    Return True
                End If
        End Select

        Return False
    End Function

    ''' <summary>
    ''' The search wraps around both ends and skips null and disabled items. It runs Count times, so
    ''' it can come back to the starting tab.
    ''' </summary>
    Private Sub MoveSelection(ByVal delta As Integer)
        If _items.Count <= 0 Then Return

        ' With no selection the search starts from index 0, so Right first lands on index 1 and
        ' Left wraps to the last tab.
        Dim candidate As Integer = If(_selectedIndex >= 0, _selectedIndex, 0)

        ' Example with tabs [A enabled, B disabled, C enabled], A selected and delta -1: the
        ' candidate goes to -1, wraps to 2, and C is selected. If A were the only enabled tab, the
        ' loop would end back on A and no event would fire.
        For i As Integer = 0 To _items.Count - 1
            candidate += delta

            If candidate < 0 Then
                candidate = _items.Count - 1
            End If

            If candidate >= _items.Count Then
                candidate = 0
            End If

            If _items(candidate) IsNot Nothing AndAlso _items(candidate).Enabled Then
                SelectedIndex = candidate
                Exit For
            End If
        Next
    End Sub

    Private Sub SelectFirstEnabled()
        For i As Integer = 0 To _items.Count - 1
            If _items(i) IsNot Nothing AndAlso _items(i).Enabled Then
                SelectedIndex = i
                Exit For
            End If
        Next
    End Sub

    Private Sub SelectLastEnabled()
        For i As Integer = _items.Count - 1 To 0 Step -1
            If _items(i) IsNot Nothing AndAlso _items(i).Enabled Then
                SelectedIndex = i
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rejected indices still repaint, so hover or press visuals cleared by the caller are redrawn.
    ''' </summary>
    Private Sub SelectIndexIfEnabled(ByVal index As Integer)
        If index < 0 OrElse index >= _items.Count Then
            InvalidateVisual()
            Return
        End If

        Dim item As DRAVOLIOTabItem = _items(index)
        If item Is Nothing OrElse Not item.Enabled Then
            InvalidateVisual()
            Return
        End If

        SelectedIndex = index
    End Sub

    ''' <summary>
    ''' Applies the same enabled check as mouse and keyboard selection, so SelectedIndex can never
    ''' hold a disabled or null tab.
    ''' </summary>
    Private Function NormalizeSelectableIndex(ByVal index As Integer) As Integer
        If _items.Count <= 0 Then Return -1
        If index < 0 OrElse index >= _items.Count Then Return -1

        Dim item As DRAVOLIOTabItem = _items(index)
        If item Is Nothing OrElse Not item.Enabled Then
            Return -1
        End If

        Return index
    End Function

    Private Sub ScrollByNav(ByVal kind As DRAVOLIOTabNavButtonKind)
        ' Nav buttons use a 40 px minimum where PageUp and PageDown use 36 px. Both scroll 72% of
        ' the viewport otherwise.
        Dim pageStep As Single = Math.Max(40.0F, _viewportWidthPx * 0.72F)

        Select Case kind
            Case DRAVOLIOTabNavButtonKind.LeftButton
                AnimateScrollTo(_targetScrollOffsetPx - pageStep)

            Case DRAVOLIOTabNavButtonKind.RightButton
                AnimateScrollTo(_targetScrollOffsetPx + pageStep)
        End Select
    End Sub

    ''' <summary>
    ''' Only raises the pending flag and repaints. The scroll itself happens when
    ''' RequestEnsureSelectedVisible is called with a target.
    ''' </summary>
    Private Sub EnsureSelectedVisible()
        _pendingEnsureSelectedVisible = True
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' The target is clamped first, so requests past either end stop at 0 or _maxScrollOffsetPx.
    ''' </summary>
    Private Sub AnimateScrollTo(ByVal targetPx As Single)
        _targetScrollOffsetPx = ClampScroll(targetPx)

        ' A move of a quarter pixel or less snaps at once without starting the timer.
        If Math.Abs(_targetScrollOffsetPx - _scrollOffsetPx) <= 0.25F Then
            _scrollOffsetPx = _targetScrollOffsetPx
            StopAnimation()
            InvalidateVisual()
            Return
        End If

        If Not _animTimer.Enabled Then
            _animTimer.Start()
        End If

        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Each tick closes 22% of the remaining distance. A 100 px gap moves 22 px on the first tick
    ''' and leaves 78 px, then 60.84 px, and so on, until the gap is at most 0.25 px and it snaps.
    ''' </summary>
    Private Sub OnAnimTimerTick(ByVal sender As Object, ByVal e As EventArgs)
        Dim delta As Single = _targetScrollOffsetPx - _scrollOffsetPx

        If Math.Abs(delta) <= 0.25F Then
            _scrollOffsetPx = _targetScrollOffsetPx
            StopAnimation()
            InvalidateVisual()
            Return
        End If

        _scrollOffsetPx += delta * 0.22F

        ' Checked again after the step, so the timer stops on the tick that lands close enough
        ' rather than one tick later.
        If Math.Abs(_targetScrollOffsetPx - _scrollOffsetPx) <= 0.25F Then
            _scrollOffsetPx = _targetScrollOffsetPx
            StopAnimation()
        End If

        InvalidateVisual()
    End Sub

    Private Sub StopAnimation()
        ' Null check because Dispose calls this after a possible failure, and Stop is only called
        ' when the timer is running.
        If _animTimer IsNot Nothing AndAlso _animTimer.Enabled Then
            _animTimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Negative inputs become zero. The drawn and target offsets are re-clamped, so shrinking
    ''' content pulls them back: a maximum falling from 300 to 120 with an offset of 200 gives 120.
    ''' </summary>
    Friend Sub UpdateScrollMetrics(ByVal maxScrollOffsetPx As Single,
                                   ByVal viewportWidthPx As Single)

        _maxScrollOffsetPx = Math.Max(0.0F, maxScrollOffsetPx)
        _viewportWidthPx = Math.Max(0.0F, viewportWidthPx)
        _scrollOffsetPx = ClampScroll(_scrollOffsetPx)
        _targetScrollOffsetPx = ClampScroll(_targetScrollOffsetPx)
    End Sub

    ''' <summary>
    ''' Clears the pending flag and animates toward the given offset, which AnimateScrollTo clamps.
    ''' </summary>
    Friend Sub RequestEnsureSelectedVisible(ByVal targetOffsetPx As Single)
        _pendingEnsureSelectedVisible = False
        AnimateScrollTo(targetOffsetPx)
    End Sub

    ''' <summary>
    ''' Returns the flag without clearing it, so it stays set until RequestEnsureSelectedVisible or
    ''' ClearTabs runs.
    ''' </summary>
    Friend Function ConsumeEnsureSelectedVisibleRequest() As Boolean
        Return _pendingEnsureSelectedVisible
    End Function

    ''' <summary>
    ''' Uses the latest _maxScrollOffsetPx from UpdateScrollMetrics. Before any update the maximum
    ''' is 0, so every value clamps to 0.
    ''' </summary>
    Friend Function ClampScroll(ByVal value As Single) As Single
        If value < 0.0F Then Return 0.0F
        If value > _maxScrollOffsetPx Then Return _maxScrollOffsetPx
        Return value
    End Function

    ''' <summary>
    ''' Takes client coordinates in logical units and reports the trimmed tab text as the tooltip.
    ''' Always sets text, to empty on failure, before returning.
    ''' </summary>
    Public Function TryGetTooltipTextAt(ByVal clientX As Single,
                                        ByVal clientY As Single,
                                        ByRef text As String) As Boolean

        text = String.Empty

        If _items Is Nothing OrElse _items.Count = 0 Then
            Return False
        End If

        If Me.Host Is Nothing Then
            Return False
        End If

        Dim ctx As JalriRex.Theming.ThemeContext = Nothing
        Try
            ' A failing context lookup is treated the same as no context: no tooltip.
            ctx = Me.Host.TryGetContext()
        Catch
            ctx = Nothing
        End Try

        If ctx Is Nothing Then
            Return False
        End If

        Dim dpiScale As Single = ctx.Dpi
        ' A zero, negative, NaN or infinite DPI falls back to 1, so the point is never scaled into
        ' an invalid value.
        If dpiScale <= 0.0F OrElse Single.IsNaN(dpiScale) OrElse Single.IsInfinity(dpiScale) Then
            dpiScale = 1.0F
        End If

        ' Scales to pixels to match GetPixelBounds and the renderer hit tests. Client point (10,
        ' 4) at DPI 1.5 becomes (15, 6).
        Dim ptPx As New SKPoint(clientX * dpiScale, clientY * dpiScale)
        Dim pixelBounds As SKRect = GetPixelBounds(ctx)

        If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
            Return False
        End If

        If Not pixelBounds.Contains(ptPx.X, ptPx.Y) Then
            Return False
        End If

        ' Nav buttons have no tooltip, even where they sit over a tab.
        If _renderer.HitNavButton(ctx, pixelBounds, ptPx, Me) <> DRAVOLIOTabNavButtonKind.None Then
            Return False
        End If

        Dim index As Integer = _renderer.HitIndex(ctx, pixelBounds, ptPx, Me)
        If index < 0 OrElse index >= _items.Count Then
            Return False
        End If

        Dim item As DRAVOLIOTabItem = _items(index)
        If item Is Nothing Then
            Return False
        End If

        ' Tabs whose text is empty or only whitespace give no tooltip.
        Dim normalized As String = If(item.Text, String.Empty).Trim()
        If normalized.Length = 0 Then
            Return False
        End If

        text = normalized
        Return True
    End Function

    ''' <summary>
    ''' Stops scrolling and clears pointer state, but keeps the items, the selection and the scroll
    ''' offsets.
    ''' </summary>
    Protected Overrides Sub OnDetached()
        MyBase.OnDetached()

        StopAnimation()
        _hoverIndex = -1
        _pressedIndex = -1
        _hoverNav = DRAVOLIOTabNavButtonKind.None
        _pressedNav = DRAVOLIOTabNavButtonKind.None
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' Each cleanup step has its own Try, so a failure in one does not skip the rest, and
            ' the base Dispose always runs.
            Try
                StopAnimation()
            Catch ex As System.Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                If _animTimer IsNot Nothing Then
                    ' The handler is removed before the timer is disposed, so no tick can call
                    ' back into a disposed control.
                    RemoveHandler _animTimer.Tick, AddressOf OnAnimTimerTick
                    _animTimer.Dispose()
                End If
            Catch ex As System.Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                _renderer.Dispose()
            Catch ex As System.Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End If

        MyBase.Dispose(disposing)
    End Sub

End Class

''' <summary>
''' A mutable tab entry. The constructor and the WithText and WithKey setters turn null into an
''' empty string, but the Text and Key properties accept null when set directly.
''' </summary>
Public NotInheritable Class DRAVOLIOTabItem
    Public Sub New(ByVal text As String,
                   Optional ByVal key As String = "",
                   Optional ByVal enabled As Boolean = True)

        Me.Text = If(text, String.Empty)
        Me.Key = If(key, String.Empty)
        Me.Enabled = enabled
    End Sub

    Public Property Text As String

    Public Property Key As String

    ''' <summary>
    ''' The default only matters before the constructor runs, because the constructor always assigns
    ''' the enabled argument.
    ''' </summary>
    Public Property Enabled As Boolean = True

    Public Shared Function Create(ByVal text As String,
                                  Optional ByVal key As String = "",
                                  Optional ByVal enabled As Boolean = True) As DRAVOLIOTabItem
        Return New DRAVOLIOTabItem(text, key, enabled)
    End Function

    Public Function WithText(ByVal text As String) As DRAVOLIOTabItem
        Me.Text = If(text, String.Empty)
        Return Me
    End Function

    Public Function WithKey(ByVal key As String) As DRAVOLIOTabItem
        Me.Key = If(key, String.Empty)
        Return Me
    End Function

    ''' <summary>
    ''' Sets Enabled to the given value, True by default. Changing it does not change a selection
    ''' that already holds this tab.
    ''' </summary>
    Public Function EnabledItem(Optional ByVal value As Boolean = True) As DRAVOLIOTabItem
        Me.Enabled = value
        Return Me
    End Function

    Public Function DisabledItem() As DRAVOLIOTabItem
        Me.Enabled = False
        Return Me
    End Function
End Class

''' <summary>
''' DRAVOLIO Surface Card control (WinForms host, Skia presenter).
''' Responsibilities:
''' - Renders by delegating to CardPainter with CardVisualStyle
''' </summary>
<ToolboxItem(True)>
<DefaultEvent("Click")>
<DefaultProperty("VisualStyle")>
Public NotInheritable Class DRAVOLIOCard
    Inherits DRAVOLIOWinControlBase
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOCard))

    Public Sub New()
        Me.Margin = New Padding(8)
        Me.Padding = New Padding(16)
        Me.BackColor = Color.Transparent
    End Sub

    Public Shared Function Create() As DRAVOLIOCard
        Return New DRAVOLIOCard()
    End Function

    Public Sub SetBounds(ByVal bounds As SKRect)
        SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
    End Sub

    ''' <summary>
    ''' CInt rounds to the nearest integer, with halves going to the even number: 10.5 gives 10 and
    ''' 11.5 gives 12. Negative sizes become 0 before rounding.
    ''' </summary>
    Public Sub SetBounds(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single)
        MyBase.SetBounds(
            CInt(x),
            CInt(y),
            CInt(Math.Max(0.0F, width)),
            CInt(Math.Max(0.0F, height)))
    End Sub

    Public Function WithBounds(ByVal bounds As SKRect) As DRAVOLIOCard
        ' Both overloads end in the four-value SetBounds, so rounding and clamping are the same
        ' for each.
        Return WithBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
    End Function

    Public Function WithBounds(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single) As DRAVOLIOCard
        SetBounds(x, y, width, height)
        Return Me
    End Function

    Public Function WithVisualStyle(ByVal value As CardVisualStyle) As DRAVOLIOCard
        VisualStyle = value
        Return Me
    End Function

    Private _visualStyle As CardVisualStyle = CardVisualStyle.Default

    Private ReadOnly _painter As CardPainter = New CardPainter()

    <Category("JalriRex")>
    <Description("Card visual style.")>
    <DefaultValue(GetType(CardVisualStyle), "Default")>
    Public Property VisualStyle As CardVisualStyle
        Get
            Return _visualStyle
        End Get
        Set(value As CardVisualStyle)
            ' Repaints only on an actual change, so setting the current style again does nothing.
            If _visualStyle <> value Then
                _visualStyle = value
                RequestSurfaceInvalidate()
            End If
        End Set
    End Property

    Protected Overrides Sub RenderControl(canvas As SKCanvas, info As SKImageInfo, ctx As JalriRex.Theming.ThemeContext)

        If canvas Is Nothing Then Exit Sub
        ' Surfaces of one pixel or less, or a missing canvas or context, draw nothing at all, not
        ' even the transparent clear.
        If info.Width <= 1 OrElse info.Height <= 1 Then Exit Sub
        If ctx Is Nothing Then Exit Sub

        canvas.Clear(SKColors.Transparent)

        ' Draws in surface pixel space from the origin, and passes ctx.Dpi so the painter can
        ' scale its sizes.
        Dim bounds As New SKRect(0, 0, info.Width, info.Height)
        _painter.Draw(canvas, ctx, bounds, ctx.Dpi, _visualStyle)
    End Sub

    Private _disposed As Boolean

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Once disposed, later calls only forward to the base, so the painter is disposed at most
        ' once.
        If _disposed Then
            MyBase.Dispose(disposing)
            Exit Sub
        End If

        If disposing Then
            Try
                _painter.Dispose()
            Catch ex As System.Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End If

        _disposed = True
        MyBase.Dispose(disposing)
    End Sub

End Class

End Namespace
