' Tracks toast notifications and pointer interaction without drawing them.
' DRAVOLIOToastStateController owns the visible list, a bounded FIFO pending queue and each item's
' open, close and lifetime progress; ShowToast turns a fluent DRAVOLIOToastOptions into a new item
' with a fresh id. Tick advances animations and countdowns, and PurgeClosed removes fully closed
' items, reports their ids and promotes pending ones into the freed slots.
' DRAVOLIOToastInteractionTracker hit-tests pointer positions against the layouts given to
' UpdateLayouts and writes hover and press flags back onto the same item objects. Tick then reads
' those flags and the pressed id to pause the countdown of a toast under the pointer.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports JalriRex.Components
Imports JalriRex.Rendering
Imports SkiaSharp

Namespace JalriRex.Controls

    ''' <summary>
    ''' Result of a pointer hit test. An id of 0 or a Part of None means nothing was hit.
    ''' </summary>
    Friend Structure DRAVOLIOToastHitInfo
        Public ToastId As Integer
        Public Part As DRAVOLIOToastHitPart

        Public Shared ReadOnly Property Empty As DRAVOLIOToastHitInfo
            Get
                Return New DRAVOLIOToastHitInfo() With {.ToastId = 0, .Part = DRAVOLIOToastHitPart.None}
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                ' Ids are handed out from 1 upward, so a non-positive id never names a real toast.
                Return ToastId <= 0 OrElse Part = DRAVOLIOToastHitPart.None
            End Get
        End Property
    End Structure

    Friend NotInheritable Class DRAVOLIOToastInteractionTracker
        Private _hoveredHit As DRAVOLIOToastHitInfo = DRAVOLIOToastHitInfo.Empty
        Private _pressedHit As DRAVOLIOToastHitInfo = DRAVOLIOToastHitInfo.Empty
        Private _lastLayouts As New Dictionary(Of Integer, DRAVOLIOToastLayoutInfo)()
        ''' <summary>
        ''' Layouts in hit-test priority order, rebuilt on each UpdateLayouts.
        ''' </summary>
        Private _lastLayoutOrder As New List(Of DRAVOLIOToastLayoutInfo)()

        Public ReadOnly Property HoveredHit As DRAVOLIOToastHitInfo
            Get
                Return _hoveredHit
            End Get
        End Property

        Public ReadOnly Property PressedHit As DRAVOLIOToastHitInfo
            Get
                Return _pressedHit
            End Get
        End Property

        Public ReadOnly Property PressedToastId As Integer
            Get
                Return _pressedHit.ToastId
            End Get
        End Property

        Public Sub UpdateLayouts(items As List(Of DRAVOLIOToastItem), arranged As Dictionary(Of Integer, DRAVOLIOToastLayoutInfo))
            ' A null dictionary becomes an empty one, and the order list is cleared first, so bad
            ' input leaves no stale layouts behind.
            _lastLayouts = If(arranged, New Dictionary(Of Integer, DRAVOLIOToastLayoutInfo)())
            _lastLayoutOrder.Clear()

            If items Is Nothing OrElse arranged Is Nothing Then Return

            ' Walks the items from last to first, so the later item in the list is tested first
            ' and wins where panels overlap. Items without an arranged layout are skipped.
            For i As Integer = items.Count - 1 To 0 Step -1
                Dim item As DRAVOLIOToastItem = items(i)
                If item Is Nothing Then Continue For

                Dim lay As DRAVOLIOToastLayoutInfo = Nothing
                If arranged.TryGetValue(item.Id, lay) Then
                    _lastLayoutOrder.Add(lay)
                End If
            Next
        End Sub

        Public Function HitTestToast(ptPx As SKPoint) As DRAVOLIOToastHitInfo
            If _lastLayoutOrder Is Nothing OrElse _lastLayoutOrder.Count = 0 Then
                Return DRAVOLIOToastHitInfo.Empty
            End If

            For i As Integer = 0 To _lastLayoutOrder.Count - 1
                Dim lay As DRAVOLIOToastLayoutInfo = _lastLayoutOrder(i)
                If lay.PanelRectPx.Contains(ptPx.X, ptPx.Y) Then
                    ' Rectangles 1 px wide or narrower count as absent buttons. Close is tested
                    ' before action, so it wins if the two overlap, and any other point inside the
                    ' panel is the body.
                    If lay.CloseRectPx.Width > 1.0F AndAlso lay.CloseRectPx.Contains(ptPx.X, ptPx.Y) Then
                        Return New DRAVOLIOToastHitInfo() With {.ToastId = lay.ToastId, .Part = DRAVOLIOToastHitPart.CloseButton}
                    End If

                    If lay.ActionRectPx.Width > 1.0F AndAlso lay.ActionRectPx.Contains(ptPx.X, ptPx.Y) Then
                        Return New DRAVOLIOToastHitInfo() With {.ToastId = lay.ToastId, .Part = DRAVOLIOToastHitPart.ActionButton}
                    End If

                    Return New DRAVOLIOToastHitInfo() With {.ToastId = lay.ToastId, .Part = DRAVOLIOToastHitPart.Body}
                End If
            Next

            Return DRAVOLIOToastHitInfo.Empty
        End Function

        Public Function HitTest(ptPx As SKPoint) As Boolean
            Return Not HitTestToast(ptPx).IsEmpty
        End Function

        ''' <summary>
        ''' Syncing first drops hover on toasts that are gone. The method returns true whenever the
        ''' id or the part changes, so moving from a toast's body onto its close button counts as a
        ''' change.
        ''' </summary>
        Public Function UpdateHover(items As List(Of DRAVOLIOToastItem), ptPx As SKPoint) As Boolean
            SyncAgainstItems(items)

            Dim nextHit As DRAVOLIOToastHitInfo = HitTestToast(ptPx)
            If _hoveredHit.ToastId = nextHit.ToastId AndAlso _hoveredHit.Part = nextHit.Part Then
                Return False
            End If

            _hoveredHit = nextHit
            ApplyInteractionState(items)
            Return True
        End Function

        ''' <summary>
        ''' A press on empty space returns false and leaves the pressed state as it was.
        ''' </summary>
        Public Function BeginPress(items As List(Of DRAVOLIOToastItem), ptPx As SKPoint) As Boolean
            SyncAgainstItems(items)

            Dim hit As DRAVOLIOToastHitInfo = HitTestToast(ptPx)
            If hit.IsEmpty Then Return False

            _pressedHit = hit
            ApplyInteractionState(items)
            Return True
        End Function

        ''' <summary>
        ''' The pressed hit is always returned and cleared. Released is whatever lies under the
        ''' pointer now, so comparing the two tells whether the release landed on the same toast and
        ''' part: pressed on close of toast 3, released on its body, gives differing parts.
        ''' </summary>
        Public Function EndPress(items As List(Of DRAVOLIOToastItem), ptPx As SKPoint, ByRef pressed As DRAVOLIOToastHitInfo, ByRef released As DRAVOLIOToastHitInfo) As Boolean
            SyncAgainstItems(items)

            pressed = _pressedHit
            _pressedHit = DRAVOLIOToastHitInfo.Empty

            If pressed.IsEmpty Then
                released = DRAVOLIOToastHitInfo.Empty
                ApplyInteractionState(items)
                Return False
            End If

            released = HitTestToast(ptPx)
            ApplyInteractionState(items)
            Return True
        End Function

        Public Sub ClearHover(items As List(Of DRAVOLIOToastItem))
            _hoveredHit = DRAVOLIOToastHitInfo.Empty
            ApplyInteractionState(items)
        End Sub

        Public Sub ClearPressed(items As List(Of DRAVOLIOToastItem))
            _pressedHit = DRAVOLIOToastHitInfo.Empty
            ApplyInteractionState(items)
        End Sub

        ''' <summary>
        ''' Flags are cleared on the items before the layouts are forgotten, so later hit tests
        ''' return Empty until UpdateLayouts runs again.
        ''' </summary>
        Public Sub Reset(items As List(Of DRAVOLIOToastItem))
            _hoveredHit = DRAVOLIOToastHitInfo.Empty
            _pressedHit = DRAVOLIOToastHitInfo.Empty
            ApplyInteractionState(items)
            _lastLayouts.Clear()
            _lastLayoutOrder.Clear()
        End Sub

        ''' <summary>
        ''' Drops hover or press state whose toast id is no longer in the list, matching by id only.
        ''' An already empty hit, with id 0, matches no item and stays empty.
        ''' </summary>
        Public Sub SyncAgainstItems(items As List(Of DRAVOLIOToastItem))
            ' With no items there are no flags to rewrite, so both hits are simply cleared.
            If items Is Nothing OrElse items.Count = 0 Then
                _hoveredHit = DRAVOLIOToastHitInfo.Empty
                _pressedHit = DRAVOLIOToastHitInfo.Empty
                Return
            End If

            Dim hoveredExists As Boolean = False
            Dim pressedExists As Boolean = False

            For Each item As DRAVOLIOToastItem In items
                If item Is Nothing Then Continue For
                If item.Id = _hoveredHit.ToastId Then hoveredExists = True
                If item.Id = _pressedHit.ToastId Then pressedExists = True
                ' Stops scanning once both ids have been found.
                If hoveredExists AndAlso pressedExists Then Exit For
            Next

            If Not hoveredExists Then _hoveredHit = DRAVOLIOToastHitInfo.Empty
            If Not pressedExists Then _pressedHit = DRAVOLIOToastHitInfo.Empty
            ApplyInteractionState(items)
        End Sub

        ''' <summary>
        ''' Every flag is reset before being set again, so stale flags cannot survive. Hovering any
        ''' part sets IsHovered; pressing the body sets no pressed flag, because only the buttons
        ''' have one.
        ''' </summary>
        Private Sub ApplyInteractionState(items As List(Of DRAVOLIOToastItem))
            If items Is Nothing Then Return

            For Each item As DRAVOLIOToastItem In items
                If item Is Nothing Then Continue For

                item.IsHovered = False
                item.IsActionHovered = False
                item.IsActionPressed = False
                item.IsCloseHovered = False
                item.IsClosePressed = False

                If _hoveredHit.ToastId = item.Id Then
                    item.IsHovered = True
                    Select Case _hoveredHit.Part
                        Case DRAVOLIOToastHitPart.ActionButton
                            item.IsActionHovered = True
                        Case DRAVOLIOToastHitPart.CloseButton
                            item.IsCloseHovered = True
                    End Select
                End If

                If _pressedHit.ToastId = item.Id Then
                    Select Case _pressedHit.Part
                        Case DRAVOLIOToastHitPart.ActionButton
                            item.IsActionPressed = True
                        Case DRAVOLIOToastHitPart.CloseButton
                            item.IsClosePressed = True
                    End Select
                End If
            Next
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIOToastStateController
        ''' <summary>
        ''' Visible items in arrival order, including ones still playing their close animation.
        ''' </summary>
        Private ReadOnly _items As New List(Of DRAVOLIOToastItem)()
        ''' <summary>
        ''' Items waiting for a visible slot, promoted oldest first.
        ''' </summary>
        Private ReadOnly _pending As New Queue(Of DRAVOLIOToastItem)()
        Private _nextId As Integer = 1
        ''' <summary>
        ''' Ids removed by ReplaceOldestVisible, held so the next PurgeClosed or ClearAllImmediate
        ''' reports them.
        ''' </summary>
        Private ReadOnly _evictedIds As New List(Of Integer)()

        Public ReadOnly Property Items As List(Of DRAVOLIOToastItem)
            Get
                Return _items
            End Get
        End Property

        Public ReadOnly Property PendingCount As Integer
            Get
                Return _pending.Count
            End Get
        End Property

        Public ReadOnly Property HasAnyToast As Boolean
            Get
                Return _items.Count > 0 OrElse _pending.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' Three paths: add when below maxVisible, queue when full and queueing is on, otherwise
        ''' evict the oldest open toast. The id is returned even when a zero-size queue discards the
        ''' new item.
        ''' </summary>
        Public Function ShowToast(options As DRAVOLIOToastOptions, maxVisible As Integer, maxQueue As Integer, queueWhenFull As Boolean) As Integer
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))

            maxVisible = Math.Max(1, maxVisible)
            maxQueue = Math.Max(0, maxQueue)

            Dim item As DRAVOLIOToastItem = CreateToastItem(options)

            If _items.Count < maxVisible Then
                _items.Add(item)
            ElseIf queueWhenFull Then
                EnqueuePending(item, maxQueue)
            Else
                ReplaceOldestVisible(item)
            End If

            ' Fills any slots that opened, for example after the caller raised maxVisible.
            PromotePendingIfNeeded(maxVisible)
            Return item.Id
        End Function

        Public Function FindItem(id As Integer) As DRAVOLIOToastItem
            For Each item As DRAVOLIOToastItem In _items
                If item IsNot Nothing AndAlso item.Id = id Then
                    Return item
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' A visible toast only starts closing and stays in the list until PurgeClosed sees its
        ''' animation finish. A pending toast is removed at once, and its queue is re-checked for
        ''' promotion.
        ''' </summary>
        Public Function Dismiss(toastId As Integer, maxVisible As Integer) As Boolean
            If toastId <= 0 Then Return False

            Dim item As DRAVOLIOToastItem = FindItem(toastId)
            If item IsNot Nothing Then
                StartClosing(item)
                Return True
            End If

            If RemovePendingById(toastId) Then
                PromotePendingIfNeeded(Math.Max(1, maxVisible))
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Visible items are marked fully closed so PurgeClosed removes them all. The queue is
        ''' emptied first so nothing is promoted in their place. PurgeClosed's own list is discarded
        ''' because these ids, and the evicted ones, were already collected.
        ''' </summary>
        Public Function ClearAllImmediate() As List(Of Integer)
            Dim removedIds As New List(Of Integer)()

            For Each item As DRAVOLIOToastItem In _items
                If item Is Nothing Then Continue For
                item.IsClosing = True
                item.CloseProgress = 1.0F
                removedIds.Add(item.Id)
            Next

            removedIds.AddRange(_evictedIds)
            _pending.Clear()
            PurgeClosed(1)
            Return removedIds
        End Function

        Public Sub StartClosing(item As DRAVOLIOToastItem)
            ' Repeated calls do not restart an animation already under way.
            If item Is Nothing OrElse item.IsClosing Then Return
            item.IsClosing = True
            item.CloseProgress = 0.0F
        End Sub

        ''' <summary>
        ''' Advances every visible item by one frame and returns whether anything changed.
        ''' Non-positive animation time counts as 16 ms, and lifetime time defaults to the animation
        ''' time.
        ''' </summary>
        Public Function Tick(animationDtMs As Double, lifetimeDtMs As Double, pressedToastId As Integer, maxVisible As Integer) As Boolean
            Dim needsRepaint As Boolean = False

            maxVisible = Math.Max(1, maxVisible)
            PromotePendingIfNeeded(maxVisible)

            If animationDtMs <= 0.0R Then animationDtMs = 16.0R
            If lifetimeDtMs <= 0.0R Then lifetimeDtMs = animationDtMs

            For Each item As DRAVOLIOToastItem In _items
                If item Is Nothing Then Continue For

                If Not item.IsClosing Then
                    ' Opening takes 180 ms: a 16 ms frame adds about 0.089, so it finishes in
                    ' about 12 frames.
                    Dim newOpen As Single = item.OpenProgress + CSng(animationDtMs / 180.0R)
                    If newOpen > 1.0F Then newOpen = 1.0F
                    If Math.Abs(newOpen - item.OpenProgress) > 0.0001F Then
                        item.OpenProgress = newOpen
                        needsRepaint = True
                    End If

                    ' The countdown pauses for persistent toasts (duration 0), hovered ones and
                    ' the pressed one. Every counting frame asks for a repaint so the lifetime bar
                    ' can move.
                    If item.DurationMs > 0 AndAlso Not item.IsHovered AndAlso item.Id <> pressedToastId Then
                        item.RemainingMs -= lifetimeDtMs
                        If item.RemainingMs <= 0.0R Then
                            StartClosing(item)
                            needsRepaint = True
                        Else
                            needsRepaint = True
                        End If
                    End If
                Else
                    ' Closing takes 150 ms; an item that reaches 1 waits for PurgeClosed to remove
                    ' it.
                    Dim newClose As Single = item.CloseProgress + CSng(animationDtMs / 150.0R)
                    If newClose > 1.0F Then newClose = 1.0F
                    If Math.Abs(newClose - item.CloseProgress) > 0.0001F Then
                        item.CloseProgress = newClose
                        needsRepaint = True
                    End If
                End If
            Next

            Return needsRepaint
        End Function

        ''' <summary>
        ''' Starts with the evicted ids, then walks backwards so RemoveAt does not shift items still
        ''' to be visited. Null entries are dropped without being reported, and freed slots are
        ''' refilled from the queue.
        ''' </summary>
        Public Function PurgeClosed(maxVisible As Integer) As List(Of Integer)
            Dim removedIds As New List(Of Integer)(_evictedIds)
            _evictedIds.Clear()

            For i As Integer = _items.Count - 1 To 0 Step -1
                Dim item As DRAVOLIOToastItem = _items(i)
                If item Is Nothing Then
                    _items.RemoveAt(i)
                ElseIf item.IsClosing AndAlso item.CloseProgress >= 1.0F Then
                    removedIds.Add(item.Id)
                    _items.RemoveAt(i)
                End If
            Next

            PromotePendingIfNeeded(Math.Max(1, maxVisible))
            Return removedIds
        End Function

        ''' <summary>
        ''' Leaves _nextId alone, so ids keep rising after a clear.
        ''' </summary>
        Public Sub Clear()
            _items.Clear()
            _pending.Clear()
        End Sub

        ''' <summary>
        ''' Title, message and action text are trimmed. When both title and message are blank, the
        ''' message becomes "Toast". A negative duration becomes 0, and the countdown starts at the
        ''' full duration.
        ''' </summary>
        Private Function CreateToastItem(options As DRAVOLIOToastOptions) As DRAVOLIOToastItem
            Dim title As String = If(options.Title, String.Empty).Trim()
            Dim msg As String = If(options.Message, String.Empty).Trim()
            If title.Length = 0 AndAlso msg.Length = 0 Then msg = "Toast"

            Dim id As Integer = _nextId
            _nextId += 1

            Dim duration As Integer = options.DurationMs
            If duration < 0 Then duration = 0

            Return New DRAVOLIOToastItem() With {
                .Id = id,
                .Title = title,
                .Message = msg,
                .Tone = options.Tone,
                .DurationMs = duration,
                .RemainingMs = duration,
                .Dismissible = options.Dismissible,
                .ActionText = If(options.ActionText, String.Empty).Trim(),
                .ActionCallback = options.ActionCallback,
                .ShowLifetimeBar = options.ShowLifetimeBar,
                .OpenProgress = 0.0F,
                .CloseProgress = 0.0F,
                .IsClosing = False,
                .IsHovered = False
            }
        End Function

        ''' <summary>
        ''' Promoted items get their animation and interaction flags reset, so they open from 0 with
        ''' no leftover state. Null entries are consumed without taking a slot.
        ''' </summary>
        Private Sub PromotePendingIfNeeded(maxVisible As Integer)
            maxVisible = Math.Max(1, maxVisible)
            While _items.Count < maxVisible AndAlso _pending.Count > 0
                Dim item As DRAVOLIOToastItem = _pending.Dequeue()
                If item Is Nothing Then Continue While

                item.OpenProgress = 0.0F
                item.CloseProgress = 0.0F
                item.IsClosing = False
                item.IsHovered = False
                item.IsActionHovered = False
                item.IsActionPressed = False
                item.IsCloseHovered = False
                item.IsClosePressed = False
                _items.Add(item)
            End While
        End Sub

        ''' <summary>
        ''' When the queue is full, the oldest waiting items are dropped: with maxQueue 2 and A, B
        ''' waiting, adding C leaves B, C. A limit of 0 discards the new item.
        ''' </summary>
        Private Sub EnqueuePending(item As DRAVOLIOToastItem, maxQueue As Integer)
            If item Is Nothing Then Return
            If maxQueue <= 0 Then Return

            While _pending.Count >= maxQueue
                _pending.Dequeue()
            End While

            _pending.Enqueue(item)
        End Sub

        ''' <summary>
        ''' Marks the oldest open toast fully closed and purges right away. PurgeClosed also removes
        ''' any other toast whose close animation has already finished. Its ids go back into
        ''' _evictedIds, because the purge emptied that list while copying it, and the new item is
        ''' appended last.
        ''' </summary>
        Private Sub ReplaceOldestVisible(item As DRAVOLIOToastItem)
            If item Is Nothing Then Return

            For i As Integer = 0 To _items.Count - 1
                Dim existing As DRAVOLIOToastItem = _items(i)
                If existing Is Nothing OrElse existing.IsClosing Then Continue For
                existing.IsClosing = True
                existing.CloseProgress = 1.0F
                Exit For
            Next

            _evictedIds.AddRange(PurgeClosed(1))
            _items.Add(item)
        End Sub

        ''' <summary>
        ''' Rebuilds the queue in its original order without the first item whose id matches; null
        ''' entries are dropped along the way.
        ''' </summary>
        Private Function RemovePendingById(toastId As Integer) As Boolean
            If toastId <= 0 OrElse _pending.Count = 0 Then Return False

            Dim removed As Boolean = False
            Dim keep As New Queue(Of DRAVOLIOToastItem)()

            While _pending.Count > 0
                Dim item As DRAVOLIOToastItem = _pending.Dequeue()
                If item Is Nothing Then Continue While

                If Not removed AndAlso item.Id = toastId Then
                    removed = True
                Else
                    keep.Enqueue(item)
                End If
            End While

            While keep.Count > 0
                _pending.Enqueue(keep.Dequeue())
            End While

            Return removed
        End Function
    End Class

    ''' <summary>
    ''' Carries the id of the toast that an event refers to.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOToastEventArgs
        Inherits EventArgs

        Public Sub New(toastId As Integer)
            Me.ToastId = toastId
        End Sub

        Public ReadOnly Property ToastId As Integer
    End Class

    ''' <summary>
    ''' Defaults: Info tone, a 4200 ms lifetime, dismissible, lifetime bar shown. The properties
    ''' accept any value; CreateToastItem clamps negative durations and trims the text.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOToastOptions

        Public Property Title As String = String.Empty
        Public Property Message As String = String.Empty
        Public Property Tone As ToastTone = ToastTone.Info
        Public Property DurationMs As Integer = 4200
        Public Property Dismissible As Boolean = True
        Public Property ActionText As String = String.Empty
        Public Property ActionCallback As Action = Nothing
        Public Property ShowLifetimeBar As Boolean = True

        Public Shared Function Create() As DRAVOLIOToastOptions
            Return New DRAVOLIOToastOptions()
        End Function

        ''' <summary>
        ''' Null text becomes an empty string through WithTitle and WithMessage; the four tone
        ''' factories differ only in the tone they set.
        ''' </summary>
        Public Shared Function Info(message As String, Optional title As String = "") As DRAVOLIOToastOptions
            Return Create().WithTitle(title).WithMessage(message).WithTone(ToastTone.Info)
        End Function

        Public Shared Function Success(message As String, Optional title As String = "") As DRAVOLIOToastOptions
            Return Create().WithTitle(title).WithMessage(message).WithTone(ToastTone.Success)
        End Function

        Public Shared Function Warning(message As String, Optional title As String = "") As DRAVOLIOToastOptions
            Return Create().WithTitle(title).WithMessage(message).WithTone(ToastTone.Warning)
        End Function

        Public Shared Function Danger(message As String, Optional title As String = "") As DRAVOLIOToastOptions
            Return Create().WithTitle(title).WithMessage(message).WithTone(ToastTone.Danger)
        End Function

        Public Function WithTitle(text As String) As DRAVOLIOToastOptions
            Me.Title = If(text, String.Empty)
            Return Me
        End Function

        Public Function WithMessage(text As String) As DRAVOLIOToastOptions
            Me.Message = If(text, String.Empty)
            Return Me
        End Function

        Public Function WithTone(value As ToastTone) As DRAVOLIOToastOptions
            Me.Tone = value
            Return Me
        End Function

        ''' <summary>
        ''' Negative input becomes 0, which matches Persistent: no countdown runs.
        ''' </summary>
        Public Function WithDuration(milliseconds As Integer) As DRAVOLIOToastOptions
            Me.DurationMs = Math.Max(0, milliseconds)
            Return Me
        End Function

        Public Function Persistent() As DRAVOLIOToastOptions
            Me.DurationMs = 0
            Return Me
        End Function

        Public Function WithDismissible(Optional value As Boolean = True) As DRAVOLIOToastOptions
            Me.Dismissible = value
            Return Me
        End Function

        Public Function NotDismissible() As DRAVOLIOToastOptions
            Me.Dismissible = False
            Return Me
        End Function

        ''' <summary>
        ''' The text is trimmed later by CreateToastItem; a null callback is stored as given.
        ''' </summary>
        Public Function WithAction(text As String, callback As Action) As DRAVOLIOToastOptions
            Me.ActionText = If(text, String.Empty)
            Me.ActionCallback = callback
            Return Me
        End Function

        Public Function WithLifetimeBar(Optional visible As Boolean = True) As DRAVOLIOToastOptions
            Me.ShowLifetimeBar = visible
            Return Me
        End Function

        Public Function WithoutLifetimeBar() As DRAVOLIOToastOptions
            Me.ShowLifetimeBar = False
            Return Me
        End Function
    End Class

End Namespace
