' Owns the visible toast list, a first-in-first-out queue of waiting toasts and the id counter,
' and drives each toast's open, lifetime and close progress. ShowToast shows a toast, queues it,
' or replaces an open visible one when the visible limit is reached. Dismiss starts a close
' animation or drops a queued toast. Tick advances animations and countdowns and starts closing
' expired toasts, but only PurgeClosed removes finished ones, so a host must call both. Freed
' slots are filled from the queue in arrival order.
Imports ZenleNor.Motion

Namespace ZenleNor.Controls
Friend NotInheritable Class DRAVOLIOToastStateController

    ''' <summary>
    ''' Visible toasts in arrival order, oldest first. ReplaceOldestVisible relies on this order to
    ''' pick the oldest toast.
    ''' </summary>
    Private ReadOnly _items As List(Of DRAVOLIOToastItem)
    ''' <summary>
    ''' Toasts waiting for a visible slot. Tick never visits them, so a promoted toast starts its
    ''' countdown from the full duration.
    ''' </summary>
    Private ReadOnly _pending As Queue(Of DRAVOLIOToastItem)
    Private _nextId As Integer

    Public Sub New()
        _items = New List(Of DRAVOLIOToastItem)()
        _pending = New Queue(Of DRAVOLIOToastItem)()
        _nextId = 1
    End Sub

    Friend ReadOnly Property Items As List(Of DRAVOLIOToastItem)
        Get
            Return _items
        End Get
    End Property

    Friend ReadOnly Property PendingCount As Integer
        Get
            Return _pending.Count
        End Get
    End Property

    Friend ReadOnly Property HasAnyToast As Boolean
        Get
            Return _items.Count > 0 OrElse _pending.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' The returned id is valid even when the toast was queued instead of shown. Closed toasts are
    ''' purged first so their slots count as free.
    ''' </summary>
    Friend Function ShowToast(options As DRAVOLIOToastOptions, maxVisible As Integer, maxQueue As Integer, queueWhenFull As Boolean) As Integer
        If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))

        maxVisible = DRAVOLIOToastVisualLifecyclePolicy.NormalizeMaxVisible(maxVisible)
        maxQueue = DRAVOLIOToastVisualLifecyclePolicy.NormalizeMaxQueue(maxQueue)

        PurgeClosed(maxVisible)

        Dim item As DRAVOLIOToastItem = CreateToastItem(options)
        If _items.Count < maxVisible Then
            _items.Add(item)
        ElseIf Not queueWhenFull OrElse Not EnqueuePending(item, maxQueue) Then
            ReplaceOldestVisible(item, maxVisible)
        End If

        PromotePendingIfNeeded(maxVisible)
        Return item.Id
    End Function

    ''' <summary>
    ''' Searches only visible toasts, so a queued toast is not found here.
    ''' </summary>
    Friend Function FindItem(id As Integer) As DRAVOLIOToastItem
        For Each item As DRAVOLIOToastItem In _items
            If item IsNot Nothing AndAlso item.Id = id Then Return item
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A visible toast is not removed here: it only starts closing and leaves the list in a later
    ''' PurgeClosed. True is also returned for a toast that is already closing. A queued toast is
    ''' taken out of the queue at once.
    ''' </summary>
    Friend Function Dismiss(toastId As Integer, maxVisible As Integer) As Boolean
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
    ''' Every visible toast is marked fully closed so that PurgeClosed(1) removes all of them. The
    ''' queue is emptied first so that purge promotes nothing. Only ids of visible toasts are
    ''' returned.
    ''' </summary>
    Friend Function ClearAllImmediate() As List(Of Integer)
        Dim closedIds As New List(Of Integer)()

        For Each item As DRAVOLIOToastItem In _items
            If item Is Nothing Then Continue For
            item.IsClosing = True
            item.CloseProgress = 1.0F
            closedIds.Add(item.Id)
        Next

        _pending.Clear()
        PurgeClosed(1)
        Return closedIds
    End Function

    Friend Sub StartClosing(item As DRAVOLIOToastItem)
        ' Repeated calls are ignored, so a second dismiss does not restart a close animation
        ' already under way.
        If item Is Nothing OrElse item.IsClosing Then Return
        item.IsClosing = True
        item.CloseProgress = 0.0F
        item.CloseElapsedMs = 0
    End Sub

    Friend Function Tick(animationDtMs As Double, lifetimeDtMs As Double, maxVisible As Integer) As Boolean
        Dim changed As Boolean = False
        maxVisible = DRAVOLIOToastVisualLifecyclePolicy.NormalizeMaxVisible(maxVisible)

        PromotePendingIfNeeded(maxVisible)

        ' A frame time of zero or less falls back to 16 ms, and a lifetime step of zero or less
        ' reuses the animation step.
        If animationDtMs <= 0 Then animationDtMs = 16.0
        If lifetimeDtMs <= 0 Then lifetimeDtMs = animationDtMs

        For Each item As DRAVOLIOToastItem In _items
            If item Is Nothing Then Continue For

            If Not item.IsClosing Then
                ' CInt rounds to the nearest integer, so a 16.67 ms frame advances the animation
                ' by 17 ms. The elapsed count is copied out, passed to AdvanceScalarProgress and
                ' stored back, so whatever that call leaves in it carries over to the next tick.
                Dim openDt As Integer = CInt(animationDtMs)
                Dim openElapsed As Integer = item.OpenElapsedMs
                Dim nextOpen As Single = DRAVOLIOMotionSystem.AdvanceScalarProgress(DRAVOLIOMotionTokenId.FloatOpen, openElapsed, openDt)
                item.OpenElapsedMs = openElapsed

                ' Changes below 0.0001 are not reported, so a finished animation stops asking for
                ' repaints. The end value 1 is always taken, or the last eased step (0.99996 at
                ' 176 of 180 ms) would leave the toast opening, and repainting, forever.
                If Math.Abs(nextOpen - item.OpenProgress) > 0.0001F OrElse (nextOpen >= 1.0F AndAlso item.OpenProgress < 1.0F) Then
                    item.OpenProgress = nextOpen
                    changed = True
                End If

                ' The countdown reports a change on every tick it runs, so anything drawn from
                ' RemainingMs keeps repainting. When it reaches zero the toast starts closing.
                If item.DurationMs > 0 AndAlso DRAVOLIOToastVisualLifecyclePolicy.ShouldAdvanceLifetime(item) Then
                    item.RemainingMs -= lifetimeDtMs
                    If item.RemainingMs <= 0 Then
                        StartClosing(item)
                        changed = True
                    Else
                        changed = True
                    End If
                End If
            Else
                Dim closeDt As Integer = CInt(animationDtMs)
                Dim closeElapsed As Integer = item.CloseElapsedMs
                Dim nextClose As Single = DRAVOLIOMotionSystem.AdvanceScalarProgress(DRAVOLIOMotionTokenId.FloatClose, closeElapsed, closeDt)
                item.CloseElapsedMs = closeElapsed

                If Math.Abs(nextClose - item.CloseProgress) > 0.0001F Then
                    item.CloseProgress = nextClose
                    changed = True
                End If
            End If
        Next

        Return changed
    End Function

    ''' <summary>
    ''' Returns True while a queued toast could be promoted, an open or close animation is
    ''' unfinished, or a countdown has time left. The countdown check does not consult
    ''' ShouldAdvanceLifetime.
    ''' </summary>
    Friend Function HasActiveMotion(maxVisible As Integer) As Boolean
        maxVisible = Math.Max(1, maxVisible)

        If _pending.Count > 0 AndAlso _items.Count < maxVisible Then Return True

        For Each item As DRAVOLIOToastItem In _items
            If item Is Nothing Then Continue For

            If item.IsClosing AndAlso item.CloseProgress < 1.0F Then Return True
            If Not item.IsClosing AndAlso item.OpenProgress < 1.0F Then Return True
            If Not item.IsClosing AndAlso item.DurationMs > 0 AndAlso item.RemainingMs > 0 Then Return True
        Next

        Return False
    End Function

    Friend Function PurgeClosed(maxVisible As Integer) As List(Of Integer)
        Dim closedIds As New List(Of Integer)()

        ' Walking backwards keeps RemoveAt from shifting the indices still to be visited. Null
        ' entries are dropped without being reported, and the returned ids are in reverse list
        ' order.
        For i As Integer = _items.Count - 1 To 0 Step -1
            Dim item As DRAVOLIOToastItem = _items(i)
            If item Is Nothing Then
                _items.RemoveAt(i)
            ElseIf item.IsClosing AndAlso item.CloseProgress >= 1.0F Then
                closedIds.Add(item.Id)
                _items.RemoveAt(i)
            End If
        Next

        PromotePendingIfNeeded(Math.Max(1, maxVisible))
        Return closedIds
    End Function

    Friend Sub Clear()
        _items.Clear()
        _pending.Clear()
    End Sub

    Private Function CreateToastItem(options As DRAVOLIOToastOptions) As DRAVOLIOToastItem
        Dim normalizedTitle As String = DRAVOLIOToastVisualLifecyclePolicy.NormalizeTitle(options.Title)
        Dim displayMessage As String = DRAVOLIOToastVisualLifecyclePolicy.ResolveMessageText(normalizedTitle, options.Message)
        ' The id is allocated before the caller decides whether the toast is shown, queued or used
        ' as a replacement.
        Dim newId As Integer = AllocateToastId()
        Dim duration As Integer = DRAVOLIOToastVisualLifecyclePolicy.NormalizeDurationMs(options.DurationMs)

        Dim item As New DRAVOLIOToastItem()
        item.Id = newId
        item.Title = normalizedTitle
        item.Message = displayMessage
        item.Tone = DRAVOLIOToastVisualLifecyclePolicy.NormalizeTone(options.Tone)
        item.DurationMs = duration
        item.RemainingMs = duration
        item.Dismissible = options.Dismissible
        item.ActionText = DRAVOLIOToastVisualLifecyclePolicy.NormalizeActionText(options.ActionText)
        item.ActionCallback = options.ActionCallback
        item.UndoCallback = options.UndoCallback
        item.ShowLifetimeBar = options.ShowLifetimeBar
        item.SurfaceMaterialKey = DRAVOLIOToastVisualLifecyclePolicy.NormalizeSurfaceMaterial(options.SurfaceMaterial)
        item.OpenProgress = 0.0F
        item.CloseProgress = 0.0F
        item.OpenElapsedMs = 0
        item.CloseElapsedMs = 0
        item.IsClosing = False
        item.IsHovered = False
        Return item
    End Function

    ''' <summary>
    ''' Ids count up from 1 and wrap from Integer.MaxValue back to 1, so they stay positive, as
    ''' Dismiss and RemovePendingById require. With _nextId at Integer.MaxValue, that value is
    ''' returned and the next call gives 1.
    ''' </summary>
    Private Function AllocateToastId() As Integer
        If _nextId <= 0 Then _nextId = 1

        Dim newId As Integer = _nextId
        If _nextId >= Integer.MaxValue Then
            _nextId = 1
        Else
            _nextId += 1
        End If

        Return newId
    End Function

    ''' <summary>
    ''' Takes queued toasts in arrival order until the visible limit is reached, skipping nulls.
    ''' Animation and interaction state are reset, so a promoted toast opens from zero with no
    ''' leftover highlight.
    ''' </summary>
    Private Sub PromotePendingIfNeeded(maxVisible As Integer)
        maxVisible = Math.Max(1, maxVisible)

        While _items.Count < maxVisible AndAlso _pending.Count > 0
            Dim item As DRAVOLIOToastItem = _pending.Dequeue()
            If item Is Nothing Then Continue While

            item.OpenProgress = 0.0F
            item.CloseProgress = 0.0F
            item.OpenElapsedMs = 0
            item.CloseElapsedMs = 0
            item.IsClosing = False
            item.IsHovered = False
            item.IsActionHovered = False
            item.IsActionPressed = False
            item.IsUndoHovered = False
            item.IsUndoPressed = False
            item.IsCloseHovered = False
            item.IsClosePressed = False
            _items.Add(item)
        End While
    End Sub

    Private Function EnqueuePending(item As DRAVOLIOToastItem, maxQueue As Integer) As Boolean
        If item Is Nothing Then Return False
        If maxQueue <= 0 Then Return False

        ' When the queue is full, the oldest waiting toasts are discarded to make room. With a
        ' limit of 2 and two toasts waiting, the first is dropped and the new one goes last.
        While _pending.Count >= maxQueue
            _pending.Dequeue()
        End While

        _pending.Enqueue(item)
        Return True
    End Function

    Private Sub ReplaceOldestVisible(item As DRAVOLIOToastItem, maxVisible As Integer)
        If item Is Nothing Then Return
        maxVisible = Math.Max(1, maxVisible)

        ' The toast to replace is the first null entry or the first toast not already closing.
        ' Because toasts are appended, that is the oldest open one. If every toast is closing,
        ' index 0 is used.
        Dim replaceIndex As Integer = -1
        For i As Integer = 0 To _items.Count - 1
            Dim existing As DRAVOLIOToastItem = _items(i)
            If existing Is Nothing Then
                replaceIndex = i
                Exit For
            End If

            If Not existing.IsClosing Then
                replaceIndex = i
                Exit For
            End If
        Next

        If replaceIndex < 0 AndAlso _items.Count >= maxVisible Then replaceIndex = 0

        If replaceIndex >= 0 AndAlso replaceIndex < _items.Count Then
            _items.RemoveAt(replaceIndex)
        End If

        ' Trims from the front until a slot is free, which also handles a list already above the
        ' limit. With a limit of 2 and [A, B, C, D] all open, A is removed first, then B and C,
        ' leaving [D] before the new toast is appended.
        While _items.Count >= maxVisible AndAlso _items.Count > 0
            _items.RemoveAt(0)
        End While

        _items.Add(item)
    End Sub

    ''' <summary>
    ''' Rebuilds the queue in its original order without the first toast that has this id. Null
    ''' entries are dropped along the way.
    ''' </summary>
    Private Function RemovePendingById(toastId As Integer) As Boolean
        If toastId <= 0 OrElse _pending.Count = 0 Then Return False

        Dim removed As Boolean = False
        Dim remaining As New Queue(Of DRAVOLIOToastItem)()
        While _pending.Count > 0
            Dim item As DRAVOLIOToastItem = _pending.Dequeue()
            If item Is Nothing Then Continue While
            If Not removed AndAlso item.Id = toastId Then
                removed = True
            Else
                remaining.Enqueue(item)
            End If
        End While

        While remaining.Count > 0
            _pending.Enqueue(remaining.Dequeue())
        End While

        Return removed
    End Function

    Friend Function CreateToastReadinessManifest() As DRAVOLIOToastReadinessManifest
        Return DRAVOLIOToastReadinessManifest.CreateCurrent()
    End Function

End Class
End Namespace
