' Keeps scroll view state for composition parts in one shared dictionary, keyed by trimmed request
' keys and guarded by a single lock. A layout pass calls ApplyRequests, which creates or updates
' one record per request and its SkiaScrollAdapter, then drops every record under the owner's
' prefix that the pass did not request. Input methods find owned records by key prefix, hit-test
' them and forward wheel, down, move, up and leave events to the adapter, with _capturedKey
' routing a drag to one record. RenderIndicators draws scrollbars only for records whose content
' overflows, so records must first be filled by ApplyRequests.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports JalriRex
Imports JalriRex.Theming
Imports JalriRex.Scroll
Imports JalriRex.SkiaScroll
Imports SkiaSharp

Namespace JalriRex.Composition

    ''' <summary>
    ''' Internal runtime bridge that translates ordinary layout-pass scroll requests
    ''' into the existing shared SkiaScrollAdapter. DRAVOLIO composition has no public
    ''' scroll render tree; this class only persists part-owned scroll view state.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCompositionScrollState

        ''' <summary>
        ''' Bar thickness and minimum thumb length, passed to ScrollFactory.Create when a record's
        ''' adapter is first built.
        ''' </summary>
        Private Const COMPOSITION_SCROLL_THICKNESS_DIP As Single = 9.5F
        Private Const COMPOSITION_SCROLL_THUMB_MIN_DIP As Single = 36.0F

        ''' <summary>
        ''' ScrollbarHitRegion takes the larger of this and 15, so the clickable strip is 15 logical
        ''' units wide.
        ''' </summary>
        Friend Const ScrollbarGutterLogical As Single = 13.0F
        'Derived from COMPOSITION_SCROLL_THICKNESS_DIP + a small visual inset.

        Private Shared ReadOnly _sync As New Object()
        ''' <summary>
        ''' One map is shared by all owners. Owners are kept apart only by key prefix, and every
        ''' read or write of this map or _capturedKey happens under _sync.
        ''' </summary>
        Private Shared ReadOnly _records As New Dictionary(Of String, ScrollRecord)(StringComparer.Ordinal)
        ''' <summary>
        ''' At most one record across all owners holds pointer capture at a time. It is cleared on
        ''' pointer up, on record removal, or when the record stops overflowing.
        ''' </summary>
        Private Shared _capturedKey As String = Nothing

        ''' <summary>
        ''' Per-key state. Both heights are stored already sanitized to finite, non-negative values,
        ''' and the adapter stays Nothing until a ThemeContext is supplied.
        ''' </summary>
        Private NotInheritable Class ScrollRecord
            Public Key As String = String.Empty
            Public Viewport As SKRect
            Public ContentHeight As Single
            Public ViewportHeight As Single
            Public Adapter As SkiaScrollAdapter
            Public LastTouchedUtc As DateTime
            ''' <summary>
            ''' Mirrors capture for the record. Event routing itself reads _capturedKey, not this
            ''' flag.
            ''' </summary>
            Public IsCaptured As Boolean
        End Class

        ''' <summary>
        ''' Only shared members exist, so no instances are created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns True only when some adapter's offset moved by more than 0.01 during this pass,
        ''' for example when shrinking content clamps it. Null requests leave the active set empty,
        ''' so every owned record is removed. A blank prefix owns all keys, so records of other
        ''' owners are removed too.
        ''' </summary>
        Public Shared Function ApplyRequests(requests As DRAVOLIOLayoutScrollRequest(),
                                             ownerKeyPrefix As String,
                                             ctx As ThemeContext) As Boolean
            Dim anyChanged As Boolean = False
            Dim active As New HashSet(Of String)(StringComparer.Ordinal)

            If requests IsNot Nothing Then
                For Each request As DRAVOLIOLayoutScrollRequest In requests
                    If request Is Nothing Then Continue For
                    ' Blank keys collapse to one default key. Duplicate keys share one record, and
                    ' the last request wins.
                    Dim requestKey As String = NormalizeKey(request.Key)
                    active.Add(requestKey)
                    If UpdateRegion(requestKey, request.ViewportLogical, request.ContentHeightLogical, request.ViewportHeightLogical, ctx) Then
                        anyChanged = True
                    End If
                Next
            End If

            ' Runs after all updates, so records requested in this pass survive and only stale
            ' owned keys are disposed.
            ClearMissing(ownerKeyPrefix, active)
            Return anyChanged
        End Function

        Private Shared Function UpdateRegion(key As String,
                                             viewport As SKRect,
                                             contentHeight As Single,
                                             viewportHeight As Single,
                                             ctx As ThemeContext) As Boolean
            Dim scrollKey As String = NormalizeKey(key)
            SyncLock _sync
                Dim [record] As ScrollRecord = Nothing
                If Not _records.TryGetValue(scrollKey, [record]) Then
                    [record] = New ScrollRecord()
                    [record].Key = scrollKey
                    _records(scrollKey) = [record]
                End If

                ' Read before the adapter update so the return value can compare offsets across
                ' it. A new record starts from 0.
                Dim previousOffset As Single = If([record].Adapter Is Nothing, 0.0F, [record].Adapter.Offset)
                [record].Viewport = viewport
                [record].ContentHeight = SafeNonNegative(contentHeight)
                [record].ViewportHeight = SafeNonNegative(viewportHeight)
                [record].LastTouchedUtc = DateTime.UtcNow

                ' Without a context, no adapter is built, so the record has no offset (GetOffset
                ' returns 0) and is ignored by input and drawing.
                If ctx IsNot Nothing Then
                    If [record].Adapter Is Nothing Then
                        [record].Adapter = ScrollFactory.Create(ctx, Nothing, COMPOSITION_SCROLL_THICKNESS_DIP, COMPOSITION_SCROLL_THUMB_MIN_DIP)
                    Else
                        [record].Adapter.UpdateThemeContext(ctx)
                    End If
                End If

                If [record].Adapter IsNot Nothing Then
                    ' A missing context, or a NaN, infinite or non-positive DPI, becomes 1.
                    Dim dip As Single = NormalizeDpi(If(ctx Is Nothing, 1.0F, ctx.Dpi))
                    [record].Adapter.Update(viewport, dip, [record].ContentHeight)
                End If

                ' Once content fits, any drag in progress is cancelled and capture is released, so
                ' later moves fall back to broadcast.
                If Not HasOverflow([record]) Then
                    [record].IsCaptured = False
                    If String.Equals(_capturedKey, scrollKey, StringComparison.Ordinal) Then _capturedKey = Nothing
                    If [record].Adapter IsNot Nothing Then [record].Adapter.CancelInteraction()
                End If

                ' Example: an offset of 120 that the adapter clamps to 80 after content shrinks
                ' gives a difference of 40, so this returns True.
                Return Math.Abs(If([record].Adapter Is Nothing, 0.0F, [record].Adapter.Offset) - previousOffset) > 0.01F
            End SyncLock
        End Function

        ''' <summary>
        ''' Unknown keys and records without an adapter read as offset 0. The key is normalized the
        ''' same way as in ApplyRequests.
        ''' </summary>
        Public Shared Function GetOffset(key As String) As Single
            Dim scrollKey As String = NormalizeKey(key)
            SyncLock _sync
                Dim [record] As ScrollRecord = Nothing
                If Not _records.TryGetValue(scrollKey, [record]) OrElse [record] Is Nothing OrElse [record].Adapter Is Nothing Then
                    Return 0.0F
                End If
                Return [record].Adapter.Offset
            End SyncLock
        End Function

        ''' <summary>
        ''' Hit-tests against the whole viewport and scrolls only the smallest overflowing region
        ''' under the point, so nested regions scroll innermost first.
        ''' </summary>
        Public Shared Function TryWheelAt(ownerKeyPrefix As String, pointLogical As SKPoint, delta As Integer) As Boolean
            SyncLock _sync
                Dim [record] As ScrollRecord = FindBestRecordAt(ownerKeyPrefix, pointLogical, False)
                If [record] Is Nothing OrElse [record].Adapter Is Nothing Then Return False
                Return [record].Adapter.MouseWheel(delta, 64.0F)
            End SyncLock
        End Function

        ''' <summary>
        ''' Only presses inside the scrollbar strip of an overflowing record count. A handled press
        ''' takes global capture for the following moves and up.
        ''' </summary>
        Public Shared Function TryPointerDownAt(ownerKeyPrefix As String, pointLogical As SKPoint) As Boolean
            SyncLock _sync
                Dim [record] As ScrollRecord = FindBestRecordAt(ownerKeyPrefix, pointLogical, True)
                If [record] Is Nothing OrElse [record].Adapter Is Nothing Then Return False
                Dim handled As Boolean = [record].Adapter.MouseDown(pointLogical, 48.0F, 0.85F)
                If handled Then
                    _capturedKey = [record].Key
                    [record].IsCaptured = True
                    [record].LastTouchedUtc = DateTime.UtcNow
                End If
                Return handled
            End SyncLock
        End Function

        ''' <summary>
        ''' A captured record owned by this prefix receives every move exclusively. Otherwise each
        ''' owned adapter gets the move, for hover, and the result is True if any handled it.
        ''' </summary>
        Public Shared Function TryPointerMoveAt(ownerKeyPrefix As String, pointLogical As SKPoint) As Boolean
            SyncLock _sync
                If Not String.IsNullOrEmpty(_capturedKey) Then
                    Dim capturedRecord As ScrollRecord = Nothing
                    ' If capture belongs to another prefix, this check fails and the move is
                    ' broadcast to this owner's records instead.
                    If _records.TryGetValue(_capturedKey, capturedRecord) AndAlso capturedRecord IsNot Nothing AndAlso capturedRecord.Adapter IsNot Nothing AndAlso IsOwnedKey(_capturedKey, ownerKeyPrefix) Then
                        Return capturedRecord.Adapter.MouseMove(pointLogical)
                    End If
                End If

                Dim handled As Boolean = False
                For Each pair As KeyValuePair(Of String, ScrollRecord) In _records
                    If Not IsOwnedKey(pair.Key, ownerKeyPrefix) Then Continue For
                    Dim [record] As ScrollRecord = pair.Value
                    If [record] Is Nothing OrElse [record].Adapter Is Nothing Then Continue For
                    If [record].Adapter.MouseMove(pointLogical) Then handled = True
                Next
                Return handled
            End SyncLock
        End Function

        Public Shared Function TryPointerUpAt(ownerKeyPrefix As String, pointLogical As SKPoint) As Boolean
            SyncLock _sync
                Dim handled As Boolean = False
                If Not String.IsNullOrEmpty(_capturedKey) Then
                    Dim capturedRecord As ScrollRecord = Nothing
                    If _records.TryGetValue(_capturedKey, capturedRecord) AndAlso capturedRecord IsNot Nothing AndAlso Not IsOwnedKey(_capturedKey, ownerKeyPrefix) Then Return False
                    If _records.TryGetValue(_capturedKey, capturedRecord) AndAlso capturedRecord IsNot Nothing AndAlso capturedRecord.Adapter IsNot Nothing AndAlso IsOwnedKey(_capturedKey, ownerKeyPrefix) Then
                        handled = capturedRecord.Adapter.MouseUp()
                        capturedRecord.IsCaptured = False
                    End If
                End If
                ' Capture is cleared unless another prefix's record holds it, also when the
                ' captured record no longer exists.
                _capturedKey = Nothing
                Return handled
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns True whenever any owned record has an adapter, whether or not the leave changed
        ''' anything.
        ''' </summary>
        Public Shared Function PointerLeave(ownerKeyPrefix As String) As Boolean
            SyncLock _sync
                Dim handled As Boolean = False
                For Each pair As KeyValuePair(Of String, ScrollRecord) In _records
                    If Not IsOwnedKey(pair.Key, ownerKeyPrefix) Then Continue For
                    Dim [record] As ScrollRecord = pair.Value
                    If [record] Is Nothing OrElse [record].Adapter Is Nothing Then Continue For
                    [record].Adapter.MouseLeave()
                    handled = True
                Next
                Return handled
            End SyncLock
        End Function

        ''' <summary>
        ''' Records are collected under the lock, but Draw runs outside it. Theme changes are
        ''' re-applied just before each draw.
        ''' </summary>
        Friend Shared Sub RenderIndicators(ownerKeyPrefix As String, canvas As SKCanvas, ctx As ThemeContext)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            Dim owned As New List(Of ScrollRecord)()
            SyncLock _sync
                For Each pair As KeyValuePair(Of String, ScrollRecord) In _records
                    If IsOwnedKey(pair.Key, ownerKeyPrefix) Then owned.Add(pair.Value)
                Next
            End SyncLock

            For Each [record] As ScrollRecord In owned
                If [record] Is Nothing OrElse [record].Adapter Is Nothing Then Continue For
                If Not HasOverflow([record]) Then Continue For
                [record].Adapter.UpdateThemeContext(ctx)
                [record].Adapter.Draw(canvas, True)
            Next
        End Sub

        ''' <summary>
        ''' Removes and disposes every record under the prefix. A blank prefix clears all records.
        ''' </summary>
        Public Shared Sub ClearOwner(ownerKeyPrefix As String)
            SyncLock _sync
                Dim removeKeys As New List(Of String)()
                For Each key As String In _records.Keys
                    If IsOwnedKey(key, ownerKeyPrefix) Then removeKeys.Add(key)
                Next
                For Each key As String In removeKeys
                    RemoveRecord(key)
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Caller's lock is re-entered here, which SyncLock allows on the same thread. Keys are
        ''' gathered first because the dictionary cannot change while it is being enumerated.
        ''' </summary>
        Private Shared Sub ClearMissing(ownerKeyPrefix As String, activeKeys As HashSet(Of String))
            SyncLock _sync
                Dim removeKeys As New List(Of String)()
                For Each key As String In _records.Keys
                    If Not IsOwnedKey(key, ownerKeyPrefix) Then Continue For
                    If activeKeys Is Nothing OrElse Not activeKeys.Contains(key) Then removeKeys.Add(key)
                Next
                For Each key As String In removeKeys
                    RemoveRecord(key)
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Must be called while holding _sync. Among matching overflowing records, the smallest
        ''' viewport area wins, and ties keep the first one enumerated.
        ''' </summary>
        Private Shared Function FindBestRecordAt(ownerKeyPrefix As String,
                                                 pointLogical As SKPoint,
                                                 scrollbarOnly As Boolean) As ScrollRecord
            Dim hit As ScrollRecord = Nothing
            Dim hitArea As Single = Single.PositiveInfinity

            For Each pair As KeyValuePair(Of String, ScrollRecord) In _records
                If Not IsOwnedKey(pair.Key, ownerKeyPrefix) Then Continue For
                Dim [record] As ScrollRecord = pair.Value
                If [record] Is Nothing OrElse [record].Adapter Is Nothing OrElse Not HasOverflow([record]) Then Continue For

                Dim matches As Boolean = If(scrollbarOnly,
                                            ScrollbarHitRegion([record]).Contains(pointLogical.X, pointLogical.Y),
                                            [record].Viewport.Contains(pointLogical.X, pointLogical.Y))
                If Not matches Then Continue For

                ' Example: a point inside both an 800x600 area (480000) and a 300x200 area (60000)
                ' picks the latter. The floor of 1 keeps zero-size viewports comparable.
                Dim area As Single = Math.Max(1.0F, [record].Viewport.Width * [record].Viewport.Height)
                If area < hitArea Then
                    hitArea = area
                    hit = [record]
                End If
            Next

            Return hit
        End Function

        ''' <summary>
        ''' Example: a viewport with Right 500 gives a strip from 485 to 500 spanning the full
        ''' viewport height.
        ''' </summary>
        Private Shared Function ScrollbarHitRegion([record] As ScrollRecord) As SKRect
            If [record] Is Nothing OrElse [record].Viewport.IsEmpty Then Return SKRect.Empty
            Dim gutter As Single = Math.Max(ScrollbarGutterLogical, 15.0F)
            Return New SKRect([record].Viewport.Right - gutter, [record].Viewport.Top, [record].Viewport.Right, [record].Viewport.Bottom)
        End Function

        ''' <summary>
        ''' The 0.5 tolerance ignores rounding, for example content 400.4 against viewport 400 does
        ''' not overflow.
        ''' </summary>
        Private Shared Function HasOverflow([record] As ScrollRecord) As Boolean
            If [record] Is Nothing OrElse [record].Viewport.IsEmpty Then Return False
            Return [record].ContentHeight > [record].ViewportHeight + 0.5F
        End Function

        ''' <summary>
        ''' Expects _sync to be held. Dispose errors are swallowed so the record is still removed.
        ''' </summary>
        Private Shared Sub RemoveRecord(key As String)
            Dim [record] As ScrollRecord = Nothing
            If Not _records.TryGetValue(key, [record]) Then Return
            If [record] IsNot Nothing AndAlso [record].Adapter IsNot Nothing Then
                Try
                    [record].Adapter.Dispose()
                Catch
                End Try
            End If
            If String.Equals(_capturedKey, key, StringComparison.Ordinal) Then _capturedKey = Nothing
            _records.Remove(key)
        End Sub

        ''' <summary>
        ''' Matching is an ordinal prefix test, so the prefix "Page1" also owns "Page10.List".
        ''' </summary>
        Private Shared Function IsOwnedKey(key As String, ownerKeyPrefix As String) As Boolean
            If String.IsNullOrWhiteSpace(ownerKeyPrefix) Then Return True
            If key Is Nothing Then Return False
            Return key.StartsWith(ownerKeyPrefix, StringComparison.Ordinal)
        End Function

        Private Shared Function NormalizeKey(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then Return "DRAVOLIOPage.Form.Scroll"
            Return value.Trim()
        End Function

        ''' <summary>
        ''' NaN, infinity and negatives all become 0, so the overflow comparison stays well defined.
        ''' </summary>
        Private Shared Function SafeNonNegative(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

        Private Shared Function NormalizeDpi(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return value
        End Function

    End Class

End Namespace
