' A fluent control wraps an internal SelectorItem and forwards rendering, pointer input, state and
' layout measurement to it. The control only guards against disposal and the disabled state, and
' repaints when the inner object reports a change. Setters return Me so calls can be chained. The
' inner SelectorItem's SelectionChanged is re-raised as this control's own event with the control
' as sender. Layout hosts get their sizes from MeasureIntrinsicSize, which combines the widest
' item label with the padding and row-height values stored on the SelectorItem.
Imports System.ComponentModel
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Components
Imports ZenleNor.Composition
Imports ZenleNor.Layout
Imports ZenleNor.Values.DRAVOLIOTypography
Imports ZenleNor.Theming

Namespace ZenleNor.Controls
    Public NotInheritable Class DRAVOLIOSelectorItemControl
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract
        ''' <summary>
        ''' Shared, so it is resolved once for the type when the class is first initialized rather
        ''' than once per instance.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOSelectorItemControl))

        Private ReadOnly _selectorItem As SelectorItem
        ''' <summary>
        ''' Shared across every instance, so the default icon catalog is registered at most once per
        ''' process, whichever control is attached first.
        ''' </summary>
        Private Shared _iconsRegistered As Boolean
        Private _disposed As Boolean

        Public Event SelectionChanged As EventHandler

        Public Sub New()
            Name = "DRAVOLIOSelectorItem"
            ' The SelectorItem gets InvalidateVisual as a callback, so it can request a repaint
            ' without going through this control's forwarding methods.
            _selectorItem = New SelectorItem(AddressOf InvalidateVisual)

            ' The subscription is removed in Dispose before the inner object is disposed.
            AddHandler _selectorItem.SelectionChanged, AddressOf SelectorItem_SelectionChanged
        End Sub

        Public Shared Function Create() As DRAVOLIOSelectorItemControl
            Return New DRAVOLIOSelectorItemControl()
        End Function

        Friend Shared Function [Default]() As DRAVOLIOSelectorItemControl
            Return New DRAVOLIOSelectorItemControl()
        End Function

        Public ReadOnly Property Items As IReadOnlyList(Of DRAVOLIOSelectorItemEntry)
            Get
                Return _selectorItem.Items
            End Get
        End Property

        Public ReadOnly Property SelectedIndex As Integer
            Get
                Return _selectorItem.SelectedIndex
            End Get
        End Property

        Public ReadOnly Property SelectedId As String
            Get
                ' Returns empty both when nothing is selected (index -1) and when the selected
                ' slot holds a null entry, so callers cannot tell these cases apart.
                Dim index = _selectorItem.SelectedIndex
                If index < 0 OrElse index >= _selectorItem.Items.Count Then Return String.Empty

                Dim item = _selectorItem.Items(index)
                Return If(item Is Nothing, String.Empty, item.Id)
            End Get
        End Property

        Public ReadOnly Property SelectedItem As DRAVOLIOSelectorItemEntry
            Get
                Dim index = _selectorItem.SelectedIndex
                ' Guards against a stale index, for example when the item list has shrunk below
                ' SelectedIndex.
                If index < 0 OrElse index >= _selectorItem.Items.Count Then Return Nothing
                Return _selectorItem.Items(index)
            End Get
        End Property

        Public ReadOnly Property SurfaceVisible As Boolean
            Get
                Return _selectorItem.SurfaceVisible
            End Get
        End Property

        Friend Function SetBounds(bounds As SKRect) As DRAVOLIOSelectorItemControl
            SetLocalLayoutBoundsInternal(bounds)
            Return Me
        End Function

        Friend Function SetBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOSelectorItemControl
            ' Converts width and height to the right and bottom edges that SKRect expects, e.g.
            ' (10, 20, 100, 30) becomes left 10, top 20, right 110, bottom 50.
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
            Return Me
        End Function

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOSelectorItemControl
            Return SetBounds(bounds)
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOSelectorItemControl
            Return SetBounds(x, y, width, height)
        End Function

        Public Function WithItems(items As IEnumerable(Of DRAVOLIOSelectorItemEntry)) As DRAVOLIOSelectorItemControl
            _selectorItem.SetItems(items)
            Return Me
        End Function

        Public Function AddItem(item As DRAVOLIOSelectorItemEntry) As DRAVOLIOSelectorItemControl
            If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
            _selectorItem.AddItem(item)
            Return Me
        End Function

        Public Function AddItem(id As String, label As String, count As Integer, glyph As DRAVOLIOSelectorItemGlyphKind, accent As SKColor) As DRAVOLIOSelectorItemControl
            ' The last entry argument is passed as Nothing; use the entry overload to supply it.
            Return AddItem(New DRAVOLIOSelectorItemEntry(id, label, count, glyph, accent, Nothing))
        End Function

        Public Function ClearItems() As DRAVOLIOSelectorItemControl
            _selectorItem.ClearItems()
            Return Me
        End Function

        Public Function WithSelectedIndex(index As Integer) As DRAVOLIOSelectorItemControl
            ' -1 is accepted and means no selection. The upper bound uses the current count, so
            ' with an empty list -1 is the only valid value.
            If index < -1 OrElse index >= _selectorItem.Items.Count Then
                Throw New ArgumentOutOfRangeException(NameOf(index), "Selected index is outside the selector item range.")
            End If

            _selectorItem.SelectedIndex = index
            Return Me
        End Function

        Public Function WithSelectedId(id As String) As DRAVOLIOSelectorItemControl
            ' A null id is treated as empty after trimming and is rejected by the next check, so
            ' ClearSelection is the only way to deselect by this route.
            Dim targetId = If(id, String.Empty).Trim()
            If targetId.Length = 0 Then Throw New ArgumentException("Selector item id cannot be empty.", NameOf(id))

            For i = 0 To _selectorItem.Items.Count - 1
                Dim item = _selectorItem.Items(i)
                ' The comparison is ordinal and ignores case. The loop stops at the first match,
                ' so when ids repeat the lowest index is selected.
                If item IsNot Nothing AndAlso String.Equals(item.Id, targetId, StringComparison.OrdinalIgnoreCase) Then
                    _selectorItem.SelectedIndex = i
                    Return Me
                End If
            Next

            ' The current selection is left unchanged when no id matches.
            Throw New ArgumentException("Selector item id was not found.", NameOf(id))
        End Function

        Public Function ClearSelection() As DRAVOLIOSelectorItemControl
            _selectorItem.SelectedIndex = -1
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithOuterPadding(value As Single) As DRAVOLIOSelectorItemControl
            _selectorItem.OuterPadding = value
            ' Padding also feeds MeasureIntrinsicSize, so changing it can alter the measured size
            ' as well as the drawing.
            InvalidateVisual()
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithContentPaddingX(value As Single) As DRAVOLIOSelectorItemControl
            _selectorItem.ContentPadX = value
            InvalidateVisual()
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithRowHeight(preferredDp As Single) As DRAVOLIOSelectorItemControl
            ' Keeps the preferred height but takes the bounds from SelectorItemTokens; the minimum
            ' also sets the measured minimum size.
            Return WithRowHeight(preferredDp, Values.SelectorItemTokens.MinRowHeight, Values.SelectorItemTokens.MaxRowHeight)
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithRowHeight(preferredDp As Single, minDp As Single, maxDp As Single) As DRAVOLIOSelectorItemControl
            ' The three values are stored as given, and no ordering between min, preferred and max
            ' is enforced here.
            _selectorItem.ChipPreferredRowDp = preferredDp
            _selectorItem.ChipMinRowDp = minDp
            _selectorItem.ChipMaxRowDp = maxDp
            InvalidateVisual()
            Return Me
        End Function

        Public Function WithSurfaceVisible(value As Boolean) As DRAVOLIOSelectorItemControl
            _selectorItem.SurfaceVisible = value
            InvalidateVisual()
            Return Me
        End Function

        Public Function Show() As DRAVOLIOSelectorItemControl
            Visible = True
            Return Me
        End Function

        Public Function Hide() As DRAVOLIOSelectorItemControl
            Visible = False
            Return Me
        End Function

        Public Function Enable() As DRAVOLIOSelectorItemControl
            Enabled = True
            Return Me
        End Function

        Public Function Disable() As DRAVOLIOSelectorItemControl
            Enabled = False
            Return Me
        End Function

        Public Function WithVisible(value As Boolean) As DRAVOLIOSelectorItemControl
            Visible = value
            Return Me
        End Function

        Public Function WithEnabled(value As Boolean) As DRAVOLIOSelectorItemControl
            Enabled = value
            Return Me
        End Function

        Friend Function OnSelectionChanged([handler] As EventHandler) As DRAVOLIOSelectorItemControl
            If [handler] Is Nothing Then Throw New ArgumentNullException(NameOf([handler]))
            AddHandler SelectionChanged, [handler]
            Return Me
        End Function

        Friend Function OnSelectionChanged([handler] As Action(Of DRAVOLIOSelectorItemControl)) As DRAVOLIOSelectorItemControl
            If [handler] Is Nothing Then Throw New ArgumentNullException(NameOf([handler]))
            ' Wraps the action in a new lambda that passes this control instead of the event
            ' sender.
            AddHandler SelectionChanged, Sub(sender, e) [handler](Me)
            Return Me
        End Function

        Friend Function OnSelectedIdChanged([handler] As Action(Of String)) As DRAVOLIOSelectorItemControl
            If [handler] Is Nothing Then Throw New ArgumentNullException(NameOf([handler]))
            ' SelectedId is read when the event fires, so the handler receives the id after the
            ' change.
            AddHandler SelectionChanged, Sub(sender, e) [handler](SelectedId)
            Return Me
        End Function

        Protected Overrides Sub OnAttached()
            MyBase.OnAttached()
            ' The flag is set before the attempt, so a registration that throws is not retried by
            ' later attachments; the exception is passed to the silencer instead of reaching the
            ' host.
            If Not _iconsRegistered Then
                _iconsRegistered = True
                Try
                    ZenleNor.Icons.DRAVOLIOSvgProjectIconProvider.RegisterDefaultCatalog()
                Catch ex As Exception
                    ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
                End Try
            End If
        End Sub

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' After Dispose the inner SelectorItem has been disposed, so nothing is drawn.
            If _disposed Then Return
            _selectorItem.Render(canvas, ctx, pixelBounds)
        End Sub

        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            If _disposed OrElse Not Enabled Then Return
            ' The inner object reports whether hover state changed, so a repaint happens only on
            ' an actual change.
            If _selectorItem.OnMouseMove(ctx, ptPx) Then
                Me.InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If _disposed OrElse Not Enabled Then Return False
            ' Only a pointer that normalizes to 0 reaches the SelectorItem; any other button
            ' returns False so the host can route it elsewhere.
            Dim pointer = NormalizeButton(button)
            If pointer <> 0 Then Return False

            Return _selectorItem.OnMouseDown(ctx, ptPx, pointer)
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If _disposed OrElse Not Enabled Then Return False
            ' Press and release use the same filter, so only a release of a button whose press was
            ' forwarded reaches the inner object.
            If NormalizeButton(button) <> 0 Then Return False

            Return _selectorItem.OnMouseUp(ctx, ptPx)
        End Function

        Friend Overrides Function WantsPointerWheel(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            If _disposed OrElse Not Enabled Then Return False
            ' These wheel queries return False while disabled, so the host does not route wheel
            ' input to a control that will ignore it.
            Return _selectorItem IsNot Nothing AndAlso _selectorItem.WantsMouseWheel(ctx, ptPx)
        End Function

        Friend Overrides Function CanHandlePointerWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint) As Boolean
            If _disposed OrElse Not Enabled Then Return False
            Return _selectorItem IsNot Nothing AndAlso _selectorItem.CanHandleMouseWheel(ctx, ptPx, delta)
        End Function

        Protected Overrides Sub OnMouseWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint)
            If _disposed OrElse Not Enabled Then Return
            If _selectorItem.OnMouseWheel(ctx, ptPx, delta) Then
                Me.InvalidateVisual()
            End If
        End Sub

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            ' Unlike the other pointer handlers, this does not check Enabled, so hover state can
            ' still be cleared after the control is disabled.
            If _disposed Then Return
            If _selectorItem.OnMouseLeave() Then
                Me.InvalidateVisual()
            End If
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            If _disposed Then Return
            If _selectorItem.OnMouseCancel() Then
                Me.InvalidateVisual()
            End If
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            ' Losing host focus is handled like a cancelled pointer gesture, so any state held by
            ' the SelectorItem is reset through OnMouseCancel.
            OnMouseCancel(ctx)
        End Sub

        Private Sub SelectorItem_SelectionChanged(sender As Object, e As EventArgs)
            ' Suppresses notifications that arrive during or after disposal.
            If _disposed Then Return
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            ' A null layout context becomes an unbounded size context; see CreateSizeContext.
            Dim sizeContext = CreateSizeContext(context)

            Return MeasureIntrinsicSize(sizeContext, SizeIntent).DesiredSize
        End Function

        ''' <summary>
        ''' Performs the same full measurement as GetPreferredLayoutSize and keeps only the minimum
        ''' part, so the two layout queries always agree.
        ''' </summary>
        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Dim sizeContext = CreateSizeContext(context)

            Return MeasureIntrinsicSize(sizeContext, SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim sizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim desired = ResolveIntrinsicDesiredSize(sizeContext)
            ' The minimum comes only from the minimum row height and the outer padding, and does
            ' not depend on label text.
            Dim minSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveSelectorItemMinimumSize(
                _selectorItem.ChipMinRowDp,
                _selectorItem.OuterPadding)

            ' The maximum is unbounded in both directions. The content inset follows the outer
            ' padding, and the overflow inset depends on whether the surface is drawn.
            Return DRAVOLIOSizeResolver.FromMeasured(
                desired,
                minSize,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                sizeContext,
                True,
                True,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateSelectorItemContentInset(_selectorItem.OuterPadding),
                DRAVOLIOIntrinsicControlSizeMetrics.CreateSelectorItemVisualOverflowInset(_selectorItem.SurfaceVisible),
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Private Function ResolveIntrinsicDesiredSize(context As DRAVOLIOSizeContext) As SKSize
            ' Tracks the widest label among all non-null entries. With no items it stays 0, and
            ' the result then depends only on padding and row height.
            Dim maximumLabelSlotWidth As Single = 0.0F
            For Each item In _selectorItem.Items
                If item Is Nothing Then Continue For

                ' Each label is measured in the Body text style with unlimited width, so each
                ' width is the label's natural single-run width.
                Dim labelMeasure = DRAVOLIOLayoutTextMeasureGateway.Measure(
                    context.IntegrationContext,
                    item.Label,
                    DRAVOLIOTextStyle.Body,
                    Single.PositiveInfinity,
                    False)
                ' Negative measurements are clamped to zero. For example, labels of widths 40 and
                ' 72.5 leave 72.5.
                maximumLabelSlotWidth = Math.Max(maximumLabelSlotWidth, Math.Max(0.0F, labelMeasure.Size.Width))
            Next

            ' Combines the item count, the widest label and the available width with the padding
            ' and preferred row height to form the desired size.
            Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveSelectorItemDesiredSize(
                _selectorItem.ItemCount,
                maximumLabelSlotWidth,
                context.AvailableSize.Width,
                _selectorItem.OuterPadding,
                _selectorItem.ContentPadX,
                _selectorItem.ChipPreferredRowDp)
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                ' Without a layout context, sizing assumes infinite space, default density, a
                ' scale of 1.0 and no rendering context.
                Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, CType(Nothing, JalriRexContext))
            End If

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Maps a raw button value to 0 (forwarded) or -1 (ignored). Negative values give -1; 0, 1
        ''' and exactly 1048576 give 0. For other values the 2097152 bit is checked first, so
        ''' 3145728 (both bits) gives -1, while 1048576 combined with another bit, except 2097152,
        ''' gives 0.
        ''' </summary>
        Private Shared Function NormalizeButton(button As Integer) As Integer
            Dim pointer = button
            If pointer < 0 Then Return -1
            If pointer = 1048576 Then Return 0
            If pointer = 0 OrElse pointer = 1 Then Return 0
            If (pointer And 2097152) <> 0 Then Return -1
            If (pointer And 1048576) <> 0 Then Return 0

            Return -1
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' A repeated Dispose skips the cleanup but still forwards to the base class.
            If _disposed Then
                MyBase.Dispose(disposing)
                Return
            End If

            ' The flag is set before cleanup, so the guards in the event, render and input
            ' handlers already see the control as disposed during teardown.
            _disposed = True
            If disposing Then
                Try
                    ' Each cleanup step has its own Try, so a failure while unsubscribing still
                    ' lets the SelectorItem be disposed.
                    RemoveHandler _selectorItem.SelectionChanged, AddressOf SelectorItem_SelectionChanged
                Catch ex As Exception
                    ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    _selectorItem.Dispose()
                Catch ex As Exception
                    ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Stores the size intent through the base class's SetSize; MeasureIntrinsicSize receives
        ''' it through SizeIntent.
        ''' </summary>
        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOSelectorItemControl
            SetSize(sizeIntent)
            Return Me
        End Function
    End Class
End Namespace
