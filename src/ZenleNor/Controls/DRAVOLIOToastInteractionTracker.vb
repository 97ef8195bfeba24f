' Keeps the pointer's hover and press targets for a stack of toasts and turns them into per-item
' flags. UpdateLayouts must run after each arrange so hit tests see the current rectangles,
' topmost toast first. UpdateHover, BeginPress and EndPress then hit-test a point, store the toast
' id and part found there, and rewrite every item's flags through ApplyInteractionState.
' SyncAgainstItems runs before each of them, so a target whose toast has left the list is
' forgotten rather than left highlighted.
Imports SkiaSharp

Namespace ZenleNor.Controls
Friend NotInheritable Class DRAVOLIOToastInteractionTracker

    ''' <summary>
    ''' Targets are kept as a toast id plus a part. Only ApplyInteractionState copies them onto
    ''' items, so changing these fields alone does not change what is drawn.
    ''' </summary>
    Private _hoveredHit As DRAVOLIOToastHitInfo = DRAVOLIOToastHitInfo.Empty
    Private _pressedHit As DRAVOLIOToastHitInfo = DRAVOLIOToastHitInfo.Empty
    Private _lastLayouts As Dictionary(Of Integer, ZenleNor.Rendering.DRAVOLIOToastLayoutInfo) = New Dictionary(Of Integer, ZenleNor.Rendering.DRAVOLIOToastLayoutInfo)()
    ''' <summary>
    ''' Layouts in hit-test order, topmost first. UpdateLayouts rebuilds this list and Reset empties
    ''' it.
    ''' </summary>
    Private _lastLayoutOrder As List(Of ZenleNor.Rendering.DRAVOLIOToastLayoutInfo) = New List(Of ZenleNor.Rendering.DRAVOLIOToastLayoutInfo)()

    Friend ReadOnly Property HoveredHit As DRAVOLIOToastHitInfo
        Get
            Return _hoveredHit
        End Get
    End Property

    Friend ReadOnly Property PressedHit As DRAVOLIOToastHitInfo
        Get
            Return _pressedHit
        End Get
    End Property

    ''' <summary>
    ''' A null items list or arranged map leaves the order empty, so every hit test returns Empty
    ''' until the next valid call. An item with no arranged layout for its id is skipped and cannot
    ''' be hit.
    ''' </summary>
    Friend Sub UpdateLayouts(items As List(Of DRAVOLIOToastItem), arranged As Dictionary(Of Integer, ZenleNor.Rendering.DRAVOLIOToastLayoutInfo))
        _lastLayouts = If(arranged, New Dictionary(Of Integer, ZenleNor.Rendering.DRAVOLIOToastLayoutInfo)())
        _lastLayoutOrder.Clear()

        If items Is Nothing OrElse arranged Is Nothing Then Return

        ' 逆序记录命中顺序：最后添加/最上层的 Toast 优先命中，避免点击穿透到下层。
        For i As Integer = items.Count - 1 To 0 Step -1
            Dim item As DRAVOLIOToastItem = items(i)
            If item Is Nothing Then Continue For

            Dim info As New ZenleNor.Rendering.DRAVOLIOToastLayoutInfo()
            If arranged.TryGetValue(item.Id, info) Then _lastLayoutOrder.Add(info)
        Next
    End Sub

    Friend Function HitTestToast(ptPx As SKPoint) As DRAVOLIOToastHitInfo
        If _lastLayoutOrder Is Nothing OrElse _lastLayoutOrder.Count = 0 Then Return DRAVOLIOToastHitInfo.Empty

        ' The first panel that contains the point decides the result, so a toast underneath is
        ' never tested once a panel above it matches.
        For i As Integer = 0 To _lastLayoutOrder.Count - 1
            Dim info As ZenleNor.Rendering.DRAVOLIOToastLayoutInfo = _lastLayoutOrder(i)
            If Not info.PanelRectPx.Contains(ptPx.X, ptPx.Y) Then Continue For

            ' 子按钮优先于 Panel：点击 Close/UNDO/Action 不应误关整个 Toast。
            If info.CloseRectPx.Width > 1.0F AndAlso info.CloseRectPx.Contains(ptPx.X, ptPx.Y) Then
                Return New DRAVOLIOToastHitInfo() With {.ToastId = info.ToastId, .Part = DRAVOLIOToastHitPart.CloseButton}
            End If

            ' As with Close, a rectangle 1 px wide or narrower counts as no button. Buttons are
            ' checked in the order close, undo, action, so where rectangles overlap the earlier
            ' one wins.
            If info.UndoRectPx.Width > 1.0F AndAlso info.UndoRectPx.Contains(ptPx.X, ptPx.Y) Then
                Return New DRAVOLIOToastHitInfo() With {.ToastId = info.ToastId, .Part = DRAVOLIOToastHitPart.UndoButton}
            End If

            If info.ActionRectPx.Width > 1.0F AndAlso info.ActionRectPx.Contains(ptPx.X, ptPx.Y) Then
                Return New DRAVOLIOToastHitInfo() With {.ToastId = info.ToastId, .Part = DRAVOLIOToastHitPart.ActionButton}
            End If

            ' The point is inside the panel but on no button, so the hit is the toast body.
            Return New DRAVOLIOToastHitInfo() With {.ToastId = info.ToastId, .Part = DRAVOLIOToastHitPart.Body}
        Next

        Return DRAVOLIOToastHitInfo.Empty
    End Function

    Friend Function HitTest(ptPx As SKPoint) As Boolean
        Return Not HitTestToast(ptPx).IsEmpty
    End Function

    Friend Function UpdateHover(items As List(Of DRAVOLIOToastItem), ptPx As SKPoint) As Boolean
        SyncAgainstItems(items)

        Dim hit As DRAVOLIOToastHitInfo = HitTestToast(ptPx)
        ' Returns True only when the toast id or part under the pointer changes. Moving within the
        ' same button returns False and leaves the flags as they are.
        If _hoveredHit.ToastId = hit.ToastId AndAlso _hoveredHit.Part = hit.Part Then Return False

        _hoveredHit = hit
        ApplyInteractionState(items)
        Return True
    End Function

    Friend Function BeginPress(items As List(Of DRAVOLIOToastItem), ptPx As SKPoint) As Boolean
        SyncAgainstItems(items)

        Dim hit As DRAVOLIOToastHitInfo = HitTestToast(ptPx)
        ' A press outside every toast returns False and leaves the stored press target as it was.
        If hit.IsEmpty Then Return False

        _pressedHit = hit
        ApplyInteractionState(items)
        Return True
    End Function

    ''' <summary>
    ''' The stored press is always cleared. pressed gets the target from BeginPress and released
    ''' gets the target under the release point, so a caller can tell whether the pointer was let go
    ''' on the same toast and part. SyncAgainstItems runs first, so a press on a toast removed in
    ''' the meantime comes back Empty and the method returns False.
    ''' </summary>
    Friend Function EndPress(items As List(Of DRAVOLIOToastItem), ptPx As SKPoint, ByRef pressed As DRAVOLIOToastHitInfo, ByRef released As DRAVOLIOToastHitInfo) As Boolean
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

    Friend Sub ClearHover(items As List(Of DRAVOLIOToastItem))
        _hoveredHit = DRAVOLIOToastHitInfo.Empty
        ApplyInteractionState(items)
    End Sub

    Friend Sub ClearPressed(items As List(Of DRAVOLIOToastItem))
        _pressedHit = DRAVOLIOToastHitInfo.Empty
        ApplyInteractionState(items)
    End Sub

    Friend Sub Reset(items As List(Of DRAVOLIOToastItem))
        _hoveredHit = DRAVOLIOToastHitInfo.Empty
        _pressedHit = DRAVOLIOToastHitInfo.Empty
        ApplyInteractionState(items)
        ' Because the layouts are cleared too, hit tests return Empty until UpdateLayouts runs
        ' again.
        _lastLayouts.Clear()
        _lastLayoutOrder.Clear()
    End Sub

    Friend Sub SyncAgainstItems(items As List(Of DRAVOLIOToastItem))
        ' With no items there are no flags to rewrite, so both targets are simply cleared.
        If items Is Nothing OrElse items.Count = 0 Then
            _hoveredHit = DRAVOLIOToastHitInfo.Empty
            _pressedHit = DRAVOLIOToastHitInfo.Empty
            Return
        End If

        Dim hasHovered As Boolean = False
        Dim hasPressed As Boolean = False

        ' A target is kept only if some item still has its toast id. The loop stops early once
        ' both targets are found.
        For Each item As DRAVOLIOToastItem In items
            If item Is Nothing Then Continue For
            If item.Id = _hoveredHit.ToastId Then hasHovered = True
            If item.Id = _pressedHit.ToastId Then hasPressed = True
            If hasHovered AndAlso hasPressed Then Exit For
        Next

        If Not hasHovered Then _hoveredHit = DRAVOLIOToastHitInfo.Empty
        If Not hasPressed Then _pressedHit = DRAVOLIOToastHitInfo.Empty
        ApplyInteractionState(items)
    End Sub

    ''' <summary>
    ''' Each item's flags are first all reset and then set from the two stored targets, so they
    ''' always show exactly the current hover and press. A Body hover sets IsHovered alone, and a
    ''' Body press sets no flag.
    ''' </summary>
    Private Sub ApplyInteractionState(items As List(Of DRAVOLIOToastItem))
        If items Is Nothing Then Return

        For Each item As DRAVOLIOToastItem In items
            If item Is Nothing Then Continue For

            item.IsHovered = False
            item.IsActionHovered = False
            item.IsActionPressed = False
            item.IsUndoHovered = False
            item.IsUndoPressed = False
            item.IsCloseHovered = False
            item.IsClosePressed = False

            If _hoveredHit.ToastId = item.Id Then
                item.IsHovered = True
                Select Case _hoveredHit.Part
                    Case DRAVOLIOToastHitPart.ActionButton
                        item.IsActionHovered = True
                    Case DRAVOLIOToastHitPart.UndoButton
                        item.IsUndoHovered = True
                    Case DRAVOLIOToastHitPart.CloseButton
                        item.IsCloseHovered = True
                End Select
            End If

            If _pressedHit.ToastId = item.Id Then
                Select Case _pressedHit.Part
                    Case DRAVOLIOToastHitPart.ActionButton
                        item.IsActionPressed = True
                    Case DRAVOLIOToastHitPart.UndoButton
                        item.IsUndoPressed = True
                    Case DRAVOLIOToastHitPart.CloseButton
                        item.IsClosePressed = True
                End Select
            End If
        Next
    End Sub


End Class
End Namespace
