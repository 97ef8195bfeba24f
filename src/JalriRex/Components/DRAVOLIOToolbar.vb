' Builds a horizontal toolbar from child controls and lays them out in device-independent units
' each time it renders. Add methods wrap each child in an entry that records id, sizing, alignment
' and width limits, register it as a child and invalidate; the Set methods edit entries found by
' id. Render snaps the bar rectangle and calls ApplySmartLayout, which places left-aligned fixed
' items from the left and right-aligned ones from the right, then splits the leftover width evenly
' among Fill items. Clicks on glyph buttons added here are forwarded as ButtonClicked with the
' item's id, and ClearItems or Dispose detaches, unregisters and disposes every child.
Option Strict On
Option Explicit On

Imports JalriRex.Architecture
Imports JalriRex.Icons
Imports JalriRex.Controls
Imports JalriRex.General
Imports JalriRex.Theming
Imports JalriRex.Diagnostics
Imports SkiaSharp

Namespace JalriRex.Components
''' <summary>
''' Public DRAVOLIO toolbar shell.
''' Supports mixed item types, fixed-width items, and evenly sharing fill items.
''' </summary>
Public Class DRAVOLIOToolbar
    Inherits ControlsBase

    ''' <summary>
    ''' Resolved once, when the type is first used. If this throws, every use of DRAVOLIOToolbar fails.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOToolbar))

    ''' <summary>
    ''' Per-item record kept in _items. WidthDip is the fixed width and is 0 for Fill items, whose
    ''' width comes from the shared pool; MinWidthDip and MaxWidthDip of 0 mean no bound when
    ''' clamped.
    ''' </summary>
    Private NotInheritable Class ToolbarEntry
        Public Id As String = ""
        Public Kind As DRAVOLIOToolbarItemKind = DRAVOLIOToolbarItemKind.Control
        Public Control As ControlsBase
        Public WidthDip As Single
        Public Sizing As DRAVOLIOToolbarItemSizing = DRAVOLIOToolbarItemSizing.Fixed
        Public Alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left
        Public MinWidthDip As Single = 0.0F
        Public MaxWidthDip As Single = 0.0F
    End Class

    ''' <summary>
    ''' Insertion order matters: left items are laid out first to last, right items last to first so
    ''' the last one added sits at the right edge.
    ''' </summary>
    Private ReadOnly _items As New List(Of ToolbarEntry)
    ''' <summary>
    ''' Holds the snapped bar rectangle in pixels that ApplySmartLayout measures against; it is
    ''' rewritten on every render.
    ''' </summary>
    Private _layout As DRAVOLIOToolbarLayout

    ''' <summary>
    ''' Padding applies at both the left and right ends, the inset at top and bottom, and the gap
    ''' between neighbouring visible items.
    ''' </summary>
    Private _horizontalPadding As Single = 10.0F
    Private _verticalInset As Single = 3.0F
    Private _gap As Single = 8.0F
    Private _itemHeight As Single = 28.0F
    ''' <summary>
    ''' Width used when a glyph button is added with a width of 0 or less.
    ''' </summary>
    Private _defaultButtonWidth As Single = 28.0F
    ''' <summary>
    ''' Every separator gets this width, since AddSeparator takes no width.
    ''' </summary>
    Private _defaultSeparatorWidth As Single = 10.0F

    ' Layout properties - stored in DIP units.
    Public Property HorizontalPaddingDip As Single
        Get
            Return _horizontalPadding
        End Get
        Set(value As Single)
            ' Negative values clamp to 0, and an unchanged value returns early so no redraw is
            ' requested.
            value = Math.Max(0.0F, value)
            If _horizontalPadding = value Then Return
            _horizontalPadding = value
            InvalidateVisual()
        End Set
    End Property

    Public Property VerticalInsetDip As Single
        Get
            Return _verticalInset
        End Get
        Set(value As Single)
            value = Math.Max(0.0F, value)
            If _verticalInset = value Then Return
            _verticalInset = value
            InvalidateVisual()
        End Set
    End Property

    Public Property GapDip As Single
        Get
            Return _gap
        End Get
        Set(value As Single)
            value = Math.Max(0.0F, value)
            If _gap = value Then Return
            _gap = value
            InvalidateVisual()
        End Set
    End Property

    Public Property ItemHeightDip As Single
        Get
            Return _itemHeight
        End Get
        Set(value As Single)
            ' Floors at 8 DIP rather than 0; at layout the height is still capped by the bar
            ' height minus both insets.
            value = Math.Max(8.0F, value)
            If _itemHeight = value Then Return
            _itemHeight = value
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Raised only for buttons added through AddIconButtonInternal or AddToolButton, since only
    ''' those get the click handler.
    ''' </summary>
    Public Event ButtonClicked As EventHandler(Of DRAVOLIOToolbarButtonClickedEventArgs)

    Public Sub New()
    End Sub

    Public Shared Function Create() As DRAVOLIOToolbar
        Return New DRAVOLIOToolbar()
    End Function

    Public Sub SetBounds(bounds As SKRect)
        SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
    End Sub

    Public Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
        ' Negative width and height clamp to 0, so the right and bottom edges never fall before
        ' the left and top.
        Me.BoundsLogical = New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height))
    End Sub

    ''' <summary>
    ''' The With forms return the same instance so calls can be chained, e.g.
    ''' Create().WithBounds(r).WithGap(4).
    ''' </summary>
    Public Function WithBounds(bounds As SKRect) As DRAVOLIOToolbar
        SetBounds(bounds)
        Return Me
    End Function

    Public Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOToolbar
        SetBounds(x, y, width, height)
        Return Me
    End Function

    Public Function WithHorizontalPadding(value As Single) As DRAVOLIOToolbar
        HorizontalPaddingDip = value
        Return Me
    End Function

    Public Function WithVerticalInset(value As Single) As DRAVOLIOToolbar
        VerticalInsetDip = value
        Return Me
    End Function

    Public Function WithGap(value As Single) As DRAVOLIOToolbar
        GapDip = value
        Return Me
    End Function

    Public Function WithItemHeight(value As Single) As DRAVOLIOToolbar
        ItemHeightDip = value
        Return Me
    End Function

    Friend Function AddToolButton(
            id As String,
            toolKind As DRAVOLIOToolbarToolKind,
            Optional widthDip As Single = 0.0F,
            Optional alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left) As GlyphButton
        ' Tool kinds with no case in MapToolKindToIconKind produce a button with icon kind None.
        Return AddIconButtonInternal(id, MapToolKindToIconKind(toolKind), widthDip, alignment, DRAVOLIOIconStyle.Outline)
    End Function

    Friend Function AddIconButtonInternal(
            id As String,
            iconKind As DRAVOLIOIconKind,
            Optional widthDip As Single = 0.0F,
            Optional alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left,
            Optional iconStyle As DRAVOLIOIconStyle = DRAVOLIOIconStyle.Outline) As GlyphButton
        Dim button = New GlyphButton() With {
            .Name = SafeName(id),
            .IconKind = iconKind,
            .IconStyle = iconStyle
        }

        ' ClearItems removes this handler again before the button is disposed.
        AddHandler button.Click, AddressOf OnInternalButtonClick
        ' A width of 0 or less falls back to _defaultButtonWidth, so 0 gives a 28 DIP button.
        AddControlInternal(
            id,
            button,
            If(widthDip > 0.0F, widthDip, _defaultButtonWidth),
            DRAVOLIOToolbarItemKind.Control,
            DRAVOLIOToolbarItemSizing.Fixed,
            alignment)
        Return button
    End Function

    Public Function AddSearchBox(
            id As String,
            Optional placeholder As String = "Search...",
            Optional widthDip As Single = 180.0F,
            Optional sizing As DRAVOLIOToolbarItemSizing = DRAVOLIOToolbarItemSizing.Fixed,
            Optional alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left,
            Optional minWidthDip As Single = 90.0F,
            Optional maxWidthDip As Single = 0.0F) As DRAVOLIOSearchTextBox
        Dim search = New DRAVOLIOSearchTextBox() With {.Name = SafeName(id), .Placeholder = If(placeholder, String.Empty)}
        ' Fixed search boxes never go below minWidthDip: width 60 with min 90 stores 90. Any other
        ' sizing stores 0, so for Fill the width comes from the shared pool clamped by min and
        ' max.
        If sizing = DRAVOLIOToolbarItemSizing.Fixed Then
            widthDip = Math.Max(minWidthDip, widthDip)
        Else
            widthDip = 0.0F
        End If

        AddControlInternal(id, search, widthDip, DRAVOLIOToolbarItemKind.Control, sizing, alignment, minWidthDip, maxWidthDip)
        Return search
    End Function

    Public Function AddSeparator(
            Optional id As String = "",
            Optional alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left) As DRAVOLIOToolbarSeparator
        ' The control name falls back to "Separator" when id is blank, but the entry keeps the id
        ' as given; blank ids all share the empty key, so FindEntry returns only the first of
        ' them.
        Dim separator = New DRAVOLIOToolbarSeparator() With {.Name = SafeName(If(String.IsNullOrWhiteSpace(id), "Separator", id))}
        AddControlInternal(
            id,
            separator,
            _defaultSeparatorWidth,
            DRAVOLIOToolbarItemKind.Separator,
            DRAVOLIOToolbarItemSizing.Fixed,
            alignment)
        Return separator
    End Function

    Public Function AddSpacer(
            Optional id As String = "",
            Optional widthDip As Single = 8.0F,
            Optional alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left) As DRAVOLIOToolbarSpacer
        Dim spacer = New DRAVOLIOToolbarSpacer() With {.Name = SafeName(If(String.IsNullOrWhiteSpace(id), "Spacer", id))}
        ' Negative widths become 0, and a spacer under 1 px wide is given empty bounds at layout.
        AddControlInternal(
            id,
            spacer,
            Math.Max(0.0F, widthDip),
            DRAVOLIOToolbarItemKind.Control,
            DRAVOLIOToolbarItemSizing.Fixed,
            alignment)
        Return spacer
    End Function

    Public Function AddFlexibleSpacer(
            Optional id As String = "",
            Optional alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left,
            Optional minWidthDip As Single = 0.0F,
            Optional maxWidthDip As Single = 0.0F) As DRAVOLIOToolbarSpacer
        Dim spacer = New DRAVOLIOToolbarSpacer() With {.Name = SafeName(If(String.IsNullOrWhiteSpace(id), "FlexibleSpacer", id))}
        ' Fill items are placed between the left and right groups whatever their alignment;
        ' ApplySmartLayout checks Sizing before Alignment.
        AddControlInternal(
            id,
            spacer,
            0.0F,
            DRAVOLIOToolbarItemKind.FlexibleSpace,
            DRAVOLIOToolbarItemSizing.Fill,
            alignment,
            minWidthDip,
            maxWidthDip)
        Return spacer
    End Function

    Public Sub AddControl(
            id As String,
            control As ControlsBase,
            widthDip As Single,
            Optional sizing As DRAVOLIOToolbarItemSizing = DRAVOLIOToolbarItemSizing.Fixed,
            Optional alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left,
            Optional minWidthDip As Single = 0.0F,
            Optional maxWidthDip As Single = 0.0F)
        ' Fixed controls need a positive width; Fill discards the given width since it is derived
        ' at layout.
        If sizing = DRAVOLIOToolbarItemSizing.Fixed AndAlso widthDip <= 0.0F Then
            Throw New ArgumentOutOfRangeException(NameOf(widthDip))
        End If

        If sizing = DRAVOLIOToolbarItemSizing.Fill Then
            widthDip = 0.0F
        End If

        AddControlInternal(id, control, widthDip, DRAVOLIOToolbarItemKind.Control, sizing, alignment, minWidthDip, maxWidthDip)
    End Sub

    Public Sub AddFillControl(
            id As String,
            control As ControlsBase,
            Optional minWidthDip As Single = 0.0F,
            Optional maxWidthDip As Single = 0.0F)
        ' Alignment is fixed to Left, which layout does not consult for Fill items.
        AddControlInternal(
            id,
            control,
            0.0F,
            DRAVOLIOToolbarItemKind.Control,
            DRAVOLIOToolbarItemSizing.Fill,
            DRAVOLIOToolbarItemAlignment.Left,
            minWidthDip,
            maxWidthDip)
    End Sub

    ''' <summary>
    ''' Unknown ids are ignored silently, and with duplicate ids only the first entry changes. A
    ''' match switches the item to Fixed, taking a Fill item out of the shared pool.
    ''' </summary>
    Public Sub SetItemWidth(id As String, widthDip As Single)
        Dim item = FindEntry(id)
        If item Is Nothing Then Return
        item.WidthDip = Math.Max(0.0F, widthDip)
        item.Sizing = DRAVOLIOToolbarItemSizing.Fixed
        InvalidateVisual()
    End Sub

    Public Sub SetItemMinWidth(id As String, minWidthDip As Single)
        Dim item = FindEntry(id)
        If item Is Nothing Then Return
        item.MinWidthDip = Math.Max(0.0F, minWidthDip)
        ' Keeps min at or below a set max: min 120 against max 100 raises max to 120. A max of 0
        ' means unbounded and is left alone.
        If item.MaxWidthDip > 0.0F AndAlso item.MinWidthDip > item.MaxWidthDip Then
            item.MaxWidthDip = item.MinWidthDip
        End If

        InvalidateVisual()
    End Sub

    Public Sub SetItemMaxWidth(id As String, maxWidthDip As Single)
        Dim item = FindEntry(id)
        If item Is Nothing Then Return
        item.MaxWidthDip = Math.Max(0.0F, maxWidthDip)
        ' Here the max wins: max 100 against min 120 lowers min to 100.
        If item.MaxWidthDip > 0.0F AndAlso item.MinWidthDip > item.MaxWidthDip Then
            item.MinWidthDip = item.MaxWidthDip
        End If

        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Switching to Fill clears the stored width; switching to Fixed with the default widthDip of 0
    ''' stores 0, and such an item gets empty bounds at layout until a width is set.
    ''' </summary>
    Public Sub SetItemSizing(id As String, sizing As DRAVOLIOToolbarItemSizing, Optional widthDip As Single = 0.0F)
        Dim item = FindEntry(id)
        If item Is Nothing Then Return
        item.Sizing = sizing
        If sizing = DRAVOLIOToolbarItemSizing.Fixed Then
            item.WidthDip = Math.Max(0.0F, widthDip)
        Else
            item.WidthDip = 0.0F
        End If

        InvalidateVisual()
    End Sub

    Public Sub ClearItems()
        ' Each child is detached from the click handler, unregistered and then disposed; a dispose
        ' failure goes to DRAVOLIOExceptionSilencer so the rest of the loop and the final Clear
        ' still run.
        For Each item In _items
            If item Is Nothing OrElse item.Control Is Nothing Then Continue For
            If TypeOf item.Control Is GlyphButton Then
                RemoveHandler DirectCast(item.Control, GlyphButton).Click, AddressOf OnInternalButtonClick
            End If

            UnregisterChild(item.Control)
            Try
                item.Control.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "ClearItems")
            End Try

        Next
        _items.Clear()
        InvalidateVisual()
    End Sub

    Protected Overrides Sub Render(canvas As SKCanvas,
                                   ctx As ThemeContext,
                                   pixelBounds As SKRect)
        ' Layout runs inside Render, so child bounds change only when the toolbar draws; a bar of
        ' 1 px or less in either direction skips layout and leaves children at their previous
        ' bounds.
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

        ' dpi acts as a scale factor: DIP values are multiplied by it to get pixels and pixels
        ' divided by it to get DIP.
        Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
        _layout.BarRectPx = PixelSnap.SnapRectHalf(pixelBounds)
        ' Slots are reset each pass; placement writes bounds straight onto the child controls.
        _layout.Slots = Array.Empty(Of DRAVOLIOToolbarLayoutSlot)()
        ApplySmartLayout(dpi)
    End Sub

    Private Sub ApplySmartLayout(dpi As Single)
        If dpi <= 0.0F Then Return

        ' Every child is emptied first so any item skipped below, being hidden, too narrow or out
        ' of room, ends with empty bounds rather than a stale position from an earlier pass.
        For Each itemReset In _items
            If itemReset IsNot Nothing AndAlso itemReset.Control IsNot Nothing Then
                itemReset.Control.BoundsLogical = SKRect.Empty
            End If
        Next

        If _items.Count = 0 Then
            Return
        End If

        If _layout.BarRectPx.Width <= 1.0F OrElse _layout.BarRectPx.Height <= 1.0F Then
            Return
        End If

        ' Example: a 400 px bar at dpi 1 with 10 DIP padding leaves 380 DIP.
        Dim availableWidthDip = (_layout.BarRectPx.Width / dpi) - (_horizontalPadding * 2.0F)
        If availableWidthDip <= 1.0F Then Return

        Dim leftItems As New List(Of ToolbarEntry)()
        Dim rightItems As New List(Of ToolbarEntry)()
        Dim fillItems As New List(Of ToolbarEntry)()

        ' Fill sizing outranks alignment; other items with Right alignment go right and everything
        ' else goes left.
        For Each item In _items
            If Not IsEntryVisible(item) Then Continue For
            If item.Sizing = DRAVOLIOToolbarItemSizing.Fill Then
                fillItems.Add(item)
            ElseIf item.Alignment = DRAVOLIOToolbarItemAlignment.Right Then
                rightItems.Add(item)
            Else
                leftItems.Add(item)
            End If

        Next
        Dim leftFixedDip = SumFixedWidth(leftItems)
        Dim rightFixedDip = SumFixedWidth(rightItems)
        Dim visibleCount = leftItems.Count + rightItems.Count + fillItems.Count
        If visibleCount = 0 Then Return

        ' Worked: three 28 DIP buttons on the left give 84, a 180 DIP search box on the right, one
        ' fill item, so five visible items make 4 gaps of 8 = 32, and the pool is 380 − 84 − 180 −
        ' 32 = 84 DIP for the fill item.
        Dim totalGapDip = (Math.Max(0, visibleCount - 1)) * _gap
        Dim fillPoolDip = availableWidthDip - leftFixedDip - rightFixedDip - totalGapDip
        ' A negative pool becomes 0; fill items then get only their min width, if any, and are
        ' hidden when that does not fit.
        If fillPoolDip < 0.0F Then fillPoolDip = 0.0F
        Dim perFillWidthDip = 0.0F
        If fillItems.Count > 0 Then perFillWidthDip = fillPoolDip / fillItems.Count
        ' Item height is capped by the bar height minus both insets, e.g. a 30 px bar with 3 DIP
        ' insets at dpi 1 limits items to 24 px; the row is then centred vertically.
        Dim itemHeightPx = Math.Min(_itemHeight * dpi, _layout.BarRectPx.Height - (_verticalInset * 2.0F * dpi))
        If itemHeightPx <= 1.0F Then Return
        Dim yPx = _layout.BarRectPx.Top + ((_layout.BarRectPx.Height - itemHeightPx) * 0.5F)
        Dim leftXPx = _layout.BarRectPx.Left + (_horizontalPadding * dpi)
        Dim rightBoundPx = _layout.BarRectPx.Right - (_horizontalPadding * dpi)
        ' Each left item moves the cursor by its snapped width plus one gap; an item that would
        ' pass the right padding is hidden, but later narrower ones may still fit.
        For Each leftItem In leftItems
            leftXPx = PlaceLeftItem(leftItem, leftXPx, yPx, itemHeightPx, dpi, rightBoundPx)
        Next

        ' Right items fill inward from the right edge and may not cross the end of the left group,
        ' whose leftXPx already includes a trailing gap.
        For i = rightItems.Count - 1 To 0 Step -1
            rightBoundPx = PlaceRightItem(rightItems(i), rightBoundPx, yPx, itemHeightPx, dpi, leftXPx)
        Next

        ' Fill items follow the whole left group in list order, from leftXPx up to rightBoundPx,
        ' which after the right pass is the left edge of the right group minus a gap.
        For Each fillItem In fillItems
            Dim widthDip = ClampWidthDip(perFillWidthDip, fillItem.MinWidthDip, fillItem.MaxWidthDip)
            If widthDip <= 1.0F Then
                fillItem.Control.BoundsLogical = SKRect.Empty
                Continue For
            End If

            Dim widthPx = widthDip * dpi
            ' The 0.5 px tolerance absorbs half-pixel snapping so an item that fits exactly is not
            ' dropped.
            If leftXPx + widthPx > rightBoundPx + 0.5F Then
                fillItem.Control.BoundsLogical = SKRect.Empty
                Continue For
            End If

            Dim rectPx = PixelSnap.SnapRectHalf(New SKRect(leftXPx, yPx, leftXPx + widthPx, yPx + itemHeightPx))
            SetControlBoundsFromPixelRect(fillItem.Control, rectPx, dpi)
            leftXPx = rectPx.Right + (_gap * dpi)
        Next
    End Sub

    ''' <summary>
    ''' Items with no control or a hidden control take no space and are not counted for gaps.
    ''' </summary>
    Private Shared Function IsEntryVisible(item As ToolbarEntry) As Boolean
        If item Is Nothing OrElse item.Control Is Nothing Then Return False
        Return item.Control.Visible
    End Function

    Private Function SumFixedWidth(items As List(Of ToolbarEntry)) As Single
        Dim total As Single = 0.0F
        For Each item In items
            If Not IsEntryVisible(item) Then Continue For
            ' Negative widths count as 0; only the left and right lists reach here, so no Fill
            ' item is summed.
            total += Math.Max(0.0F, item.WidthDip)
        Next

        Return total
    End Function

    ''' <summary>
    ''' Returns the next x cursor; returning xPx unchanged means the item was hidden and used no
    ''' space or gap.
    ''' </summary>
    Private Function PlaceLeftItem(item As ToolbarEntry, xPx As Single, yPx As Single, heightPx As Single, dpi As Single, maxRightPx As Single) As Single
        If Not IsEntryVisible(item) Then Return xPx
        Dim widthPx = Math.Max(0.0F, item.WidthDip) * dpi

        If widthPx <= 1.0F Then
            item.Control.BoundsLogical = SKRect.Empty
            Return xPx
        End If

        If xPx + widthPx > maxRightPx + 0.5F Then
            item.Control.BoundsLogical = SKRect.Empty
            Return xPx
        End If

        Dim rectPx = PixelSnap.SnapRectHalf(New SKRect(xPx, yPx, xPx + widthPx, yPx + heightPx))
        SetControlBoundsFromPixelRect(item.Control, rectPx, dpi)
        Return rectPx.Right + (_gap * dpi)
    End Function

    ''' <summary>
    ''' Mirrors PlaceLeftItem: returns the snapped left edge minus a gap as the next right bound, or
    ''' rightPx unchanged when the item is hidden.
    ''' </summary>
    Private Function PlaceRightItem(item As ToolbarEntry, rightPx As Single, yPx As Single, heightPx As Single, dpi As Single, minLeftPx As Single) As Single
        If Not IsEntryVisible(item) Then Return rightPx
        Dim widthPx = Math.Max(0.0F, item.WidthDip) * dpi

        If widthPx <= 1.0F Then
            item.Control.BoundsLogical = SKRect.Empty
            Return rightPx
        End If

        Dim leftPx = rightPx - widthPx
        ' An item that would cross minLeftPx by more than half a pixel is hidden.
        If leftPx < minLeftPx - 0.5F Then
            item.Control.BoundsLogical = SKRect.Empty
            Return rightPx
        End If

        Dim rectPx = PixelSnap.SnapRectHalf(New SKRect(leftPx, yPx, rightPx, yPx + heightPx))
        SetControlBoundsFromPixelRect(item.Control, rectPx, dpi)
        Return rectPx.Left - (_gap * dpi)
    End Function

    ''' <summary>
    ''' Converts the pixel rect back to DIP by dividing by dpi, e.g. 28 to 56 px at dpi 2 gives 14
    ''' to 28 DIP; rects of 1 px or less give empty bounds.
    ''' </summary>
    Private Shared Sub SetControlBoundsFromPixelRect(control As ControlsBase, rectPx As SKRect, dpi As Single)
        If control Is Nothing OrElse dpi <= 0.0F Then Return

        If rectPx.Width <= 1.0F OrElse rectPx.Height <= 1.0F Then
            control.BoundsLogical = SKRect.Empty
            Return
        End If

        control.BoundsLogical = New SKRect(rectPx.Left / dpi, rectPx.Top / dpi, rectPx.Right / dpi, rectPx.Bottom / dpi)
    End Sub

    ''' <summary>
    ''' A limit of 0 means none. Min is applied before max, so max wins if they conflict. Example:
    ''' 84 with min 90 gives 90; adding max 60 gives 60.
    ''' </summary>
    Private Shared Function ClampWidthDip(value As Single, minWidthDip As Single, maxWidthDip As Single) As Single
        Dim result = Math.Max(0.0F, value)
        If minWidthDip > 0.0F Then
            result = Math.Max(minWidthDip, result)
        End If

        If maxWidthDip > 0.0F Then
            result = Math.Min(maxWidthDip, result)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Ordinal, case-sensitive match; Nothing looks up the empty id, and the first match wins on
    ''' duplicates.
    ''' </summary>
    Private Function FindEntry(id As String) As ToolbarEntry
        Dim key = If(id, String.Empty)
        For Each item In _items
            If item IsNot Nothing AndAlso String.Equals(item.Id, key, StringComparison.Ordinal) Then Return item
        Next

        Return Nothing
    End Function

    Private Shared Function MapToolKindToIconKind(toolKind As DRAVOLIOToolbarToolKind) As DRAVOLIOIconKind
        Select Case toolKind
            Case DRAVOLIOToolbarToolKind.Back : Return DRAVOLIOIconKind.Back
            Case DRAVOLIOToolbarToolKind.Forward : Return DRAVOLIOIconKind.Forward
            Case DRAVOLIOToolbarToolKind.Up : Return DRAVOLIOIconKind.Up
            Case DRAVOLIOToolbarToolKind.Home : Return DRAVOLIOIconKind.Home
            Case DRAVOLIOToolbarToolKind.Refresh : Return DRAVOLIOIconKind.Refresh
            Case DRAVOLIOToolbarToolKind.StopAction : Return DRAVOLIOIconKind.Stopaction
            Case DRAVOLIOToolbarToolKind.Search : Return DRAVOLIOIconKind.Search
            Case DRAVOLIOToolbarToolKind.Filter : Return DRAVOLIOIconKind.Filter
            Case DRAVOLIOToolbarToolKind.Sort : Return DRAVOLIOIconKind.Sort
            Case DRAVOLIOToolbarToolKind.More : Return DRAVOLIOIconKind.More
            Case DRAVOLIOToolbarToolKind.Settings : Return DRAVOLIOIconKind.Settings
            Case DRAVOLIOToolbarToolKind.NewFolder : Return DRAVOLIOIconKind.NewFolder
            Case DRAVOLIOToolbarToolKind.OpenFolder : Return DRAVOLIOIconKind.OpenFolder
            Case DRAVOLIOToolbarToolKind.Save : Return DRAVOLIOIconKind.Save
            Case DRAVOLIOToolbarToolKind.SaveAs : Return DRAVOLIOIconKind.SaveAs
            Case DRAVOLIOToolbarToolKind.Upload : Return DRAVOLIOIconKind.Upload
            Case DRAVOLIOToolbarToolKind.Export : Return DRAVOLIOIconKind.Export
            Case DRAVOLIOToolbarToolKind.Edit : Return DRAVOLIOIconKind.Edit
            Case DRAVOLIOToolbarToolKind.Rename : Return DRAVOLIOIconKind.Rename
            Case DRAVOLIOToolbarToolKind.Delete : Return DRAVOLIOIconKind.Delete
            Case DRAVOLIOToolbarToolKind.Copy : Return DRAVOLIOIconKind.Copy
            Case DRAVOLIOToolbarToolKind.Cut : Return DRAVOLIOIconKind.Cut
            Case DRAVOLIOToolbarToolKind.Paste : Return DRAVOLIOIconKind.Paste
            Case DRAVOLIOToolbarToolKind.Check : Return DRAVOLIOIconKind.Check
            Case DRAVOLIOToolbarToolKind.Clear : Return DRAVOLIOIconKind.Clear
            Case DRAVOLIOToolbarToolKind.GridView : Return DRAVOLIOIconKind.GridView
            Case DRAVOLIOToolbarToolKind.ListView : Return DRAVOLIOIconKind.ListView
            Case DRAVOLIOToolbarToolKind.DetailsView : Return DRAVOLIOIconKind.DetailsView
            Case Else : Return DRAVOLIOIconKind.None
        End Select
    End Function

    Private Sub AddControlInternal(
            id As String,
            control As ControlsBase,
            widthDip As Single,
            Optional kind As DRAVOLIOToolbarItemKind = DRAVOLIOToolbarItemKind.Control,
            Optional sizing As DRAVOLIOToolbarItemSizing = DRAVOLIOToolbarItemSizing.Fixed,
            Optional alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left,
            Optional minWidthDip As Single = 0.0F,
            Optional maxWidthDip As Single = 0.0F)
        ' A null control throws before any state changes.
        If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))

        ' Negative limits clamp to 0, meaning unbounded; if min exceeds a positive max, min is
        ' lowered to max.
        minWidthDip = Math.Max(0.0F, minWidthDip)
        maxWidthDip = Math.Max(0.0F, maxWidthDip)
        If maxWidthDip > 0.0F AndAlso minWidthDip > maxWidthDip Then
            minWidthDip = maxWidthDip
        End If

        Dim entry = New ToolbarEntry() With {
            .Id = If(id, String.Empty),
            .Kind = kind,
            .Control = control,
            .WidthDip = Math.Max(0.0F, widthDip),
            .Sizing = sizing,
            .Alignment = alignment,
            .MinWidthDip = minWidthDip,
            .MaxWidthDip = maxWidthDip
        }

        _items.Add(entry)
        ' ClearItems undoes this registration with UnregisterChild.
        RegisterChild(control)
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Linear search by reference; returns an empty string when the control is not in the toolbar.
    ''' </summary>
    Private Function FindIdByControl(control As ControlsBase) As String
        For Each item In _items
            If item IsNot Nothing AndAlso ReferenceEquals(item.Control, control) Then Return item.Id
        Next

        Return String.Empty
    End Function

    Private Shared Function SafeName(id As String) As String
        If String.IsNullOrWhiteSpace(id) Then Return "ToolbarItem"
        ' Example: " save " becomes "Toolbar_save".
        Return "Toolbar_" & id.Trim()
    End Function

    Private Sub OnInternalButtonClick(sender As Object, e As EventArgs)
        ' A sender that is not a ControlsBase gives Nothing and so an empty id, and the event is
        ' still raised.
        Dim control = TryCast(sender, ControlsBase)
        Dim itemId = FindIdByControl(control)
        RaiseEvent ButtonClicked(Me, New DRAVOLIOToolbarButtonClickedEventArgs(itemId, control))
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Children are cleared only on explicit disposal, before the base class disposes.
        If disposing Then
            ClearItems()
        End If

        MyBase.Dispose(disposing)
    End Sub
End Class

Public NotInheritable Class DRAVOLIOToolbarButtonClickedEventArgs
    Inherits EventArgs

    Public ReadOnly Property Id As String
    Public ReadOnly Property Control As ControlsBase

    Public Sub New(id As String, control As ControlsBase)
        ' A null id is stored as empty so handlers never see Nothing.
        Me.Id = If(id, String.Empty)
        Me.Control = control
    End Sub
End Class
End Namespace
