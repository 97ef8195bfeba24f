Imports SkiaSharp

Imports ZenleNor.Diagnostics
Imports ZenleNor.Scroll
Imports ZenleNor.SkiaScroll
Imports ZenleNor.Theming

Namespace ZenleNor.Composition
''' <summary>
''' Skia-owned scroll state hub for composition-tree scrollable regions.
''' Bridges DRAVOLIOLayoutScrollRequest values from the layout pipeline to
''' per-region SkiaScrollAdapter instances, forwards input events (wheel,
''' pointer down/move/up) to the correct adapter, and exposes indicator
''' rendering so scrollable regions can draw native scrollbar geometry.
''' <para>
''' All scroll state operations are scoped to an owner key prefix so
''' scrollable regions of one owner cannot interact with another owner's
''' scroll regions.
''' </para>
''' <para>
''' This class has zero WinForms dependency.  All input arrives as
''' logical-space reports and all indicator output is pure Skia draws.
''' </para>
''' </summary>
Friend NotInheritable Class DRAVOLIOCompositionScrollState
    ' ============================================================
    '  Constants
    ' ============================================================
    ' Scrollbar gutter width; the hit region clamps it to >=15.
    Friend Const ScrollbarGutterLogical As Single = 13.0F

    ' Scrollbar thickness and minimum thumb length passed to new adapters.
    Private Const COMPOSITION_SCROLL_THICKNESS_DIP As Single = 9.5F
    Private Const COMPOSITION_SCROLL_THUMB_MIN_DIP As Single = 36.0F

    ' ============================================================
    '  Inner types
    ' ============================================================
    ''' <summary>
    ''' One active scroll record.  Holds the cached geometry from the
    ''' most recent DRAVOLIOLayoutScrollRequest plus the SkiaScrollAdapter
    ''' that manages physics, hit testing, and indicator draws.
    ''' </summary>
    Private NotInheritable Class ScrollRecord
        Friend Key As String = String.Empty
        Friend LogicalKey As String = String.Empty
        Friend OwnerToken As DRAVOLIOCompositionScrollOwnerToken = DRAVOLIOCompositionScrollOwnerToken.GlobalOwner
        Friend Viewport As SKRect
        Friend ContentHeight As Single
        Friend ViewportHeight As Single
        Friend Adapter As SkiaScrollAdapter
        Friend LastTouchedUtc As Date
        Friend IsCaptured As Boolean
    End Class

    ' ============================================================
    '  State
    ' ============================================================
    Private ReadOnly _sync As New Object()
    ''' <summary>
    ''' Keyed by storage key ("owner::logical"), so the same logical key under two owners gives two
    ''' separate records.
    ''' </summary>
    Private ReadOnly _records As New Dictionary(Of String, ScrollRecord)(StringComparer.Ordinal)
    Private ReadOnly _requestScrollUpdate As Action
    ''' <summary>
    ''' Only one region is captured at a time across all owners. A new capture replaces the old one.
    ''' </summary>
    Private _capturedKey As String = Nothing
    ''' <summary>
    ''' While this is set, adapter invalidation callbacks do not reach _requestScrollUpdate. Callers
    ''' learn about changes from the Boolean the adapter call returns.
    ''' </summary>
    Private _suppressAdapterInvalidation As Boolean

    Friend Sub New(Optional requestScrollUpdate As Action = Nothing)
        _requestScrollUpdate = requestScrollUpdate
    End Sub

    ' ============================================================
    '  Request ingestion
    ' ============================================================

    ''' <summary>
    ''' Synchronizes all scroll regions from the current layout pass.
    ''' New regions allocate a SkiaScrollAdapter, existing regions update
    ''' geometry, and regions absent from the request array are cleared.
    ''' </summary>
    ''' <param name="requests">Full array of pending scroll regions from
    ''' the current layout pass.</param>
    ''' <param name="ownerKeyPrefix">Owner-scope prefix.  Pass
    ''' <c>String.Empty</c> for the global owner.</param>
    ''' <param name="ctx">Current theme context for new adapter creation
    ''' and DPI scaling.  May be Nothing, in which case no new adapter
    ''' is created.</param>
    ''' <returns>True when any scroll offset changed.</returns>
    Friend Function ApplyRequests(requests As DRAVOLIOLayoutScrollRequest(), ownerKeyPrefix As String,
                                   ctx As JalriRexContext) As Boolean
        ' Despite its name, this is set only when a region's scroll offset moved.
        Dim viewportChanged As Boolean = False
        Dim ownerToken As DRAVOLIOCompositionScrollOwnerToken = DRAVOLIOCompositionScrollOwnerToken.FromOwnerKey(ownerKeyPrefix)
        Dim activeKeys As New HashSet(Of String)(StringComparer.Ordinal)

        If requests IsNot Nothing Then
            For Each request As DRAVOLIOLayoutScrollRequest In requests
                If request Is Nothing Then Continue For
                ' A blank request key falls back to the default key, so all blank-keyed requests
                ' share one record. With duplicate keys, the last request wins.
                Dim logicalKey As String = NormalizeKey(request.Key)
                ' For example, owner "W1" with logical key "list" gives "W1::list". The global
                ' owner gives "::list".
                Dim key As String = BuildStorageKey(ownerToken, logicalKey)
                activeKeys.Add(key)
                If UpdateRegion(key, logicalKey, ownerToken, request.ViewportLogical, request.ContentHeightLogical,
                                request.ViewportHeightLogical, ctx) Then
                    viewportChanged = True
                End If
            Next
        End If

        ' This runs even when requests is Nothing, which drops every record of this owner. With
        ' the global owner, every record counts as owned, so unlisted records of all owners are
        ' removed.
        ClearMissing(ownerToken, activeKeys)
        Return viewportChanged
    End Function

    Private Function UpdateRegion(key As String, logicalKey As String, ownerToken As DRAVOLIOCompositionScrollOwnerToken, viewport As SKRect,
                                  contentHeight As Single, viewportHeight As Single,
                                  ctx As JalriRexContext) As Boolean
        Dim normalizedKey As String = NormalizeKey(key)
        SyncLock _sync
            Dim record As ScrollRecord = Nothing
            If Not _records.TryGetValue(normalizedKey, record) Then
                record = New ScrollRecord() With {.Key = normalizedKey}
                _records(normalizedKey) = record
            End If

            record.LogicalKey = NormalizeKey(logicalKey)
            record.OwnerToken = If(ownerToken, DRAVOLIOCompositionScrollOwnerToken.GlobalOwner)
            ' The offset is captured before Update, because the adapter may clamp the offset to
            ' the new content height. The return value reports that clamp as a change.
            Dim previousOffset As Single = If(record.Adapter Is Nothing, 0.0F, record.Adapter.Offset)
            record.Viewport = viewport
            record.ContentHeight = SafeNonNegative(contentHeight)
            record.ViewportHeight = SafeNonNegative(viewportHeight)
            record.LastTouchedUtc = Date.UtcNow

            ' With no ctx, no adapter is created. An existing adapter is still updated below, at
            ' DPI 1.0.
            If ctx IsNot Nothing Then
                If record.Adapter Is Nothing Then
                    record.Adapter = ScrollFactory.Create(ctx, AddressOf RequestAdapterInvalidation,
                                                           COMPOSITION_SCROLL_THICKNESS_DIP,
                                                           COMPOSITION_SCROLL_THUMB_MIN_DIP)

                Else
                    ' Forward theme/DPI changes so the adapter's SkiaStyle
                    ' projection and cached indicator geometry track runtime
                    ' appearance transitions and the latest DPI scale.
                    record.Adapter.UpdateThemeContext(ctx)
                End If
            End If

            If record.Adapter IsNot Nothing Then
                Dim viewportLocal As SKRect = viewport
                Dim dpi As Single = NormalizeDpi(If(ctx Is Nothing, 1.0F, ctx.Dpi))
                ' Update goes through InvokeAdapterInput so that its invalidation callback cannot
                ' request another scroll update during a layout pass.
                InvokeAdapterInput(Function()
                                       record.Adapter.Update(viewportLocal, dpi, record.ContentHeight)
                                       Return False
                                   End Function)
            End If

            ' Once the content fits, the capture and any drag or press are cancelled, so an
            ' interaction cannot continue on a scrollbar that is no longer drawn or hit-tested.
            If Not HasOverflow(record) Then
                record.IsCaptured = False
                If [String].Equals(_capturedKey, normalizedKey, StringComparison.Ordinal) Then
                    _capturedKey = Nothing
                End If
                If record.Adapter IsNot Nothing Then
                    record.Adapter.CancelInteraction()
                End If
            End If

            ' The 0.01 tolerance ignores floating-point jitter in the offset.
            Return Math.Abs((If(record.Adapter Is Nothing, 0.0F, record.Adapter.Offset)) - previousOffset) > 0.01F
        End SyncLock
    End Function

    Private Function InvokeAdapterInput(action As Func(Of Boolean)) As Boolean
        If action Is Nothing Then Return False

        ' The previous value is restored rather than cleared, so nested calls keep the outer
        ' suppression until the outermost call returns.
        Dim previousSuppression As Boolean = _suppressAdapterInvalidation
        _suppressAdapterInvalidation = True
        Try
            Return action()
        Finally
            _suppressAdapterInvalidation = previousSuppression
        End Try
    End Function

    Private Sub RequestAdapterInvalidation()
        If _suppressAdapterInvalidation Then Return

        Dim action = _requestScrollUpdate
        If action Is Nothing Then Return
        ' A failing repaint callback is swallowed so it cannot break adapter input handling.
        Try
            action()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "Composition.Scroll.AdapterInvalidation",
                                                 DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try
    End Sub

    ' ============================================================
    '  Metadata
    ' ============================================================

    Friend Function GetOffset(key As String) As Single
        Dim normalized As String = NormalizeKey(key)

        SyncLock _sync
            Dim record As ScrollRecord = Nothing
            ' A full storage key matches here. If it does not, the key is treated as a logical
            ' key.
            If _records.TryGetValue(normalized, record) AndAlso record IsNot Nothing AndAlso Not record.Adapter Is Nothing Then
                Return record.Adapter.Offset
            End If

            ' This returns the first record in any owner whose logical key matches. If several
            ' owners share the logical key, which one wins depends on dictionary order. With no
            ' match, the result is 0.
            For Each candidate As ScrollRecord In _records.Values
                If candidate Is Nothing Then Continue For
                If [String].Equals(candidate.LogicalKey, normalized, StringComparison.Ordinal) Then
                    If Not candidate.Adapter Is Nothing Then
                        Return candidate.Adapter.Offset
                    End If
                End If
            Next

            Return 0.0F
        End SyncLock
    End Function

    ' ============================================================
    '  Input forwarding
    ' ============================================================

    ''' <summary>
    ''' Routes a mouse wheel event to the SkiaScrollAdapter whose viewport
    ''' contains the point.  Prefers the smallest viewport area overlap to
    ''' handle nested scroll regions correctly.
    ''' </summary>
    ''' <param name="ownerKeyPrefix">Owner-scope prefix for key lookup.</param>
    ''' <returns>True if the adapter consumed or changed the scroll state.</returns>
    Friend Function TryWheelAt(ownerKeyPrefix As String, pointLogical As SKPoint, delta As Integer) As Boolean
        SyncLock _sync
            ' The wheel hit-tests the whole viewport, not just the scrollbar strip.
            Dim record As ScrollRecord = FindBestRecordAt(DRAVOLIOCompositionScrollOwnerToken.FromOwnerKey(ownerKeyPrefix), pointLogical, False)
            If record Is Nothing OrElse record.Adapter Is Nothing Then Return False

            Return InvokeAdapterInput(Function()
                                           Return record.Adapter.MouseWheel(delta, 64.0F)
                                       End Function)
        End SyncLock
    End Function

    ''' <summary>
    ''' Routes a primary mouse button press to the scrollbar region of the
    ''' viewport under the pointer.  The scrollbar strip is the rightmost
    ''' part of the viewport, at least 15 logical pixels wide.
    ''' </summary>
    ''' <param name="ownerKeyPrefix">Owner-scope prefix for key lookup.</param>
    ''' <returns>True if a scrollbar hit region consumed the press.</returns>
    Friend Function TryPointerDownAt(ownerKeyPrefix As String, pointLogical As SKPoint) As Boolean
        SyncLock _sync
            ' A press counts only inside the scrollbar strip, so clicks on content fall through to
            ' other handlers.
            Dim record As ScrollRecord = FindBestRecordAt(DRAVOLIOCompositionScrollOwnerToken.FromOwnerKey(ownerKeyPrefix), pointLogical, True)
            If record Is Nothing OrElse record.Adapter Is Nothing Then Return False

            Dim consumed As Boolean = InvokeAdapterInput(Function()
                                                               Return record.Adapter.MouseDown(pointLogical, 48.0F, 0.85F)
                                                           End Function)
            ' Capture is taken only when the adapter consumed the press.
            If consumed Then
                _capturedKey = record.Key
                record.IsCaptured = True
                record.LastTouchedUtc = Date.UtcNow
            End If
            Return consumed
        End SyncLock
    End Function

    ''' <summary>
    ''' Forwards a pointer move to the captured scroll region or, when no
    ''' region has captured, to hover updates on the owner's scroll regions.
    ''' </summary>
    ''' <param name="ownerKeyPrefix">Owner-scope prefix for key lookup.</param>
    ''' <returns>True when hover or drag feedback needs a repaint.</returns>
    Friend Function TryPointerMoveAt(ownerKeyPrefix As String, pointLogical As SKPoint) As Boolean
        SyncLock _sync
            Dim ownerToken As DRAVOLIOCompositionScrollOwnerToken = DRAVOLIOCompositionScrollOwnerToken.FromOwnerKey(ownerKeyPrefix)
            ' While a region of this owner holds capture, it receives every move exclusively. A
            ' capture held by another owner falls through to hover handling.
            If Not [String].IsNullOrEmpty(_capturedKey) Then
                Dim capturedRecord As ScrollRecord = Nothing
                If _records.TryGetValue(_capturedKey, capturedRecord) AndAlso capturedRecord IsNot Nothing AndAlso Not capturedRecord.Adapter Is Nothing AndAlso
                   IsOwnedRecord(capturedRecord, ownerToken) Then
                    Return InvokeAdapterInput(Function()
                                                   Return capturedRecord.Adapter.MouseMove(pointLogical)
                                               End Function)
                End If
            End If

            Dim changed As Boolean = False
            ' Hover moves reach every owned adapter without a hit test here. The result is True if
            ' any adapter asks for a repaint.
            For Each kv As KeyValuePair(Of String, ScrollRecord) In _records
                If IsOwnedRecord(kv.Value, ownerToken) Then
                    Dim record As ScrollRecord = kv.Value
                    If record IsNot Nothing AndAlso Not record.Adapter Is Nothing AndAlso
                       InvokeAdapterInput(Function()
                                               Return record.Adapter.MouseMove(pointLogical)
                                           End Function) Then
                        changed = True
                    End If
                End If
            Next

            Return changed
        End SyncLock
    End Function

    ''' <summary>
    ''' Releases any pointer capture initiated by TryPointerDownAt.
    ''' Only forwards MouseUp when the released key is still owned by the
    ''' requested owner-scope prefix.
    ''' </summary>
    ''' <param name="ownerKeyPrefix">Owner-scope prefix for key ownership.</param>
    ''' <returns>True if the adapter reported visual change.</returns>
    Friend Function TryPointerUpAt(ownerKeyPrefix As String, pointLogical As SKPoint) As Boolean
        SyncLock _sync
            Dim ownerToken As DRAVOLIOCompositionScrollOwnerToken = DRAVOLIOCompositionScrollOwnerToken.FromOwnerKey(ownerKeyPrefix)
            Dim changed As Boolean = False
            If Not [String].IsNullOrEmpty(_capturedKey) Then
                Dim capturedRecord As ScrollRecord = Nothing
                If _records.TryGetValue(_capturedKey, capturedRecord) AndAlso capturedRecord IsNot Nothing AndAlso
                   Not IsOwnedRecord(capturedRecord, ownerToken) Then Return False
                If _records.TryGetValue(_capturedKey, capturedRecord) AndAlso capturedRecord IsNot Nothing AndAlso Not capturedRecord.Adapter Is Nothing AndAlso
                   IsOwnedRecord(capturedRecord, ownerToken) Then
                    changed = InvokeAdapterInput(Function()
                                                      Return capturedRecord.Adapter.MouseUp()
                                                  End Function)
                    capturedRecord.IsCaptured = False
                End If
            End If

            ' The capture is cleared unless another owner's record holds it, including when its
            ' record is gone.
            _capturedKey = Nothing
            Return changed
        End SyncLock
    End Function

    ' ============================================================
    '  Pointer leave and cancel
    ' ============================================================

    ''' <summary>
    ''' Signals that the pointer has left the owner's viewport.
    ''' All scroll adapters owned by the caller have their hover state
    ''' cleared so that thumb highlight drawing stops immediately.
    ''' </summary>
    ''' <param name="ownerKeyPrefix">Owner-scope prefix for key ownership.</param>
    ''' <returns>True if any adapter reported a visual change.</returns>
    Friend Function PointerLeave(ownerKeyPrefix As String) As Boolean
        SyncLock _sync
            Dim ownerToken As DRAVOLIOCompositionScrollOwnerToken = DRAVOLIOCompositionScrollOwnerToken.FromOwnerKey(ownerKeyPrefix)
            Dim changed As Boolean = False
            For Each kv As KeyValuePair(Of String, ScrollRecord) In _records
                If IsOwnedRecord(kv.Value, ownerToken) Then
                    Dim record As ScrollRecord = kv.Value
                    If record IsNot Nothing AndAlso Not record.Adapter Is Nothing AndAlso
                       InvokeAdapterInput(Function()
                                               ' MouseLeave reports nothing, so any owned adapter
                                               ' present makes this return True.
                                               record.Adapter.MouseLeave()
                                               Return True
                                           End Function) Then
                        changed = True
                    End If
                End If
            Next
            Return changed
        End SyncLock
    End Function

    ''' <summary>
    ''' Cancels any active pointer capture and clears the captured drag state.
    ''' </summary>
    ''' <param name="ownerKeyPrefix">Owner-scope prefix for key ownership.</param>
    ''' <returns>True if a captured scroll region was cancelled.</returns>
    Friend Function CancelPointerCapture(ownerKeyPrefix As String) As Boolean
        SyncLock _sync
            Dim ownerToken As DRAVOLIOCompositionScrollOwnerToken = DRAVOLIOCompositionScrollOwnerToken.FromOwnerKey(ownerKeyPrefix)
            Dim changed As Boolean = False
            If Not [String].IsNullOrEmpty(_capturedKey) Then
                Dim capturedRecord As ScrollRecord = Nothing
                If _records.TryGetValue(_capturedKey, capturedRecord) AndAlso capturedRecord IsNot Nothing AndAlso
                   Not IsOwnedRecord(capturedRecord, ownerToken) Then Return False
                If _records.TryGetValue(_capturedKey, capturedRecord) AndAlso capturedRecord IsNot Nothing AndAlso Not capturedRecord.Adapter Is Nothing AndAlso
                   IsOwnedRecord(capturedRecord, ownerToken) Then
                    changed = InvokeAdapterInput(Function()
                                                      capturedRecord.Adapter.CancelInteraction()
                                                      Return True
                                                  End Function)
                    ' The capture is cleared here and again below, also when the record is gone.
                    ' Another owner's capture is left alone.
                    capturedRecord.IsCaptured = False
                End If
            End If

            _capturedKey = Nothing
            Return changed
        End SyncLock
    End Function

    ' ============================================================
    '  Indicator rendering
    ' ============================================================

    ''' <summary>
    ''' Draws native scrollbar indicators for all overflowing
    ''' SkiaScrollAdapter instances onto the provided SKCanvas.
    ''' No WinForms dependency.
    ''' </summary>
    ''' <param name="ownerKeyPrefix">Owner-scope prefix to filter rendered adapters.</param>
    ''' <param name="canvas">Skia canvas to draw onto.</param>
    ''' <param name="ctx">Current theme context for color and geometry.</param>
    Friend Sub RenderIndicators(ownerKeyPrefix As String, canvas As SKCanvas, ctx As JalriRexContext)
        If canvas Is Nothing OrElse ctx Is Nothing Then Return

        Dim ownerToken As DRAVOLIOCompositionScrollOwnerToken = DRAVOLIOCompositionScrollOwnerToken.FromOwnerKey(ownerKeyPrefix)
        Dim ownedRecords As List(Of ScrollRecord)
        ' Owned records are copied under the lock so that drawing runs without holding _sync.
        SyncLock _sync
            ownedRecords = New List(Of ScrollRecord)()
            For Each kv As KeyValuePair(Of String, ScrollRecord) In _records
                If IsOwnedRecord(kv.Value, ownerToken) Then ownedRecords.Add(kv.Value)
            Next
        End SyncLock

        For Each record As ScrollRecord In ownedRecords
            If record IsNot Nothing AndAlso Not record.Adapter Is Nothing AndAlso HasOverflow(record) Then
                ' The theme is refreshed on every draw, so indicator colors and geometry follow
                ' the ctx passed in.
                record.Adapter.UpdateThemeContext(ctx)
                record.Adapter.Draw(canvas, True)
            End If
        Next
    End Sub

    ' ============================================================
    '  Removal and disposal
    ' ============================================================

    ''' <summary>
    ''' Disposes every adapter and clears all records owned by the given owner.
    ''' </summary>
    ''' <param name="ownerKeyPrefix">Owner-scope prefix for key ownership.</param>
    Friend Sub ClearOwner(ownerKeyPrefix As String)
        SyncLock _sync
            Dim ownerToken As DRAVOLIOCompositionScrollOwnerToken = DRAVOLIOCompositionScrollOwnerToken.FromOwnerKey(ownerKeyPrefix)
            Dim toRemove As New List(Of String)()
            ' Keys are collected first because a Dictionary cannot be modified while it is being
            ' enumerated.
            For Each kv As KeyValuePair(Of String, ScrollRecord) In _records
                If IsOwnedRecord(kv.Value, ownerToken) Then toRemove.Add(kv.Key)
            Next
            For Each key As String In toRemove
                RemoveRecord(key)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes all records whose owner token matches the caller and whose
    ''' composed key is absent from the active set.
    ''' </summary>
    Private Sub ClearMissing(ownerToken As DRAVOLIOCompositionScrollOwnerToken, activeKeys As HashSet(Of String))
        SyncLock _sync
            Dim toRemove As New List(Of String)()
            For Each kv As KeyValuePair(Of String, ScrollRecord) In _records
                If IsOwnedRecord(kv.Value, ownerToken) Then
                    ' A Nothing activeKeys set removes every record of this owner.
                    If activeKeys Is Nothing OrElse Not activeKeys.Contains(kv.Key) Then
                        toRemove.Add(kv.Key)
                    End If
                End If
            Next
            For Each key As String In toRemove
                RemoveRecord(key)
            Next
        End SyncLock
    End Sub

    ' ============================================================
    '  Internal lookup
    ' ============================================================

    ''' <summary>
    ''' Returns the scroll record whose viewport contains the given logical
    ''' point, owned by the caller's scope token, preferring the smallest
    ''' viewport area overlap (innermost region for nested regions).
    ''' </summary>
    Private Function FindBestRecordAt(ownerToken As DRAVOLIOCompositionScrollOwnerToken,
                                       pointLogical As SKPoint,
                                       scrollbarOnly As Boolean) As ScrollRecord
        Dim bestRecord As ScrollRecord = Nothing
        ' The smallest containing viewport wins, which selects the innermost region when regions
        ' are nested. For example, an inner 200x100 (20000) wins over an outer 400x300 (120000).
        ' On a tie, the first record enumerated is kept.
        Dim bestArea As Single = Single.PositiveInfinity

        For Each kv As KeyValuePair(Of String, ScrollRecord) In _records
            If IsOwnedRecord(kv.Value, ownerToken) Then
                Dim record As ScrollRecord = kv.Value
                ' Regions without an adapter or without overflow never receive wheel or press
                ' input.
                If record Is Nothing OrElse record.Adapter Is Nothing OrElse Not HasOverflow(record) Then Continue For

                Dim contains As Boolean = If(scrollbarOnly,
                    ScrollbarHitRegion(record).Contains(pointLogical.X, pointLogical.Y),
                    record.Viewport.Contains(pointLogical.X, pointLogical.Y))
                If contains Then
                    ' The area is clamped to at least 1, so zero-size or negative viewports still
                    ' compare and cannot undercut real ones with 0 or below.
                    Dim area As Single = Math.Max(1.0F, record.Viewport.Width * record.Viewport.Height)
                    If area < bestArea Then
                        bestArea = area
                        bestRecord = record
                    End If
                End If
            End If
        Next

        Return bestRecord
    End Function

    ''' <summary>
    ''' Returns the rightmost strip of the viewport, at least 15 logical
    ''' pixels wide, where a native Skia scrollbar hit region lives.
    ''' </summary>
    Private Function ScrollbarHitRegion(record As ScrollRecord) As SKRect
        If record Is Nothing OrElse record.Viewport.IsEmpty Then Return SKRect.Empty
        ' The gutter is max(13, 15) = 15. For a viewport with Right = 500, the strip spans 485 to
        ' 500 across the full height.
        Dim gutter As Single = Math.Max(ScrollbarGutterLogical, 15.0F)
        Return New SKRect(record.Viewport.Right - gutter,
                           record.Viewport.Top,
                           record.Viewport.Right,
                           record.Viewport.Bottom)
    End Function

    Private Function HasOverflow(record As ScrollRecord) As Boolean
        If record Is Nothing Then Return False
        If record.Viewport.IsEmpty Then Return False
        ' The 0.5 tolerance treats rounding slack as no overflow. For example, content of 300.4 in
        ' a 300 viewport does not scroll.
        Return record.ContentHeight > (record.ViewportHeight + 0.5F)
    End Function

    Private Sub RemoveRecord(key As String)
        Dim record As ScrollRecord = Nothing
        If _records.TryGetValue(key, record) Then
            If record IsNot Nothing AndAlso Not record.Adapter Is Nothing Then
                Try
                    ' A failing Dispose is swallowed so the record is still removed and the
                    ' capture is still cleared.
                    record.Adapter.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                End Try
            End If
            ' Removing the captured record also releases capture, so later moves cannot target a
            ' disposed adapter.
            If [String].Equals(_capturedKey, key, StringComparison.Ordinal) Then _capturedKey = Nothing
            _records.Remove(key)
        End If
    End Sub

    Private Function IsOwnedRecord(record As ScrollRecord, ownerToken As DRAVOLIOCompositionScrollOwnerToken) As Boolean
        ' A global or Nothing token matches every record, including records of other owners.
        If ownerToken Is Nothing OrElse ownerToken.IsGlobal Then Return True
        If record Is Nothing Then Return False
        Return DRAVOLIOCompositionScrollOwnerToken.[Same](record.OwnerToken, ownerToken)
    End Function

    Private Shared Function BuildStorageKey(ownerToken As DRAVOLIOCompositionScrollOwnerToken, logicalKey As String) As String
        Return If(ownerToken Is Nothing, String.Empty, ownerToken.Key) & "::" & NormalizeKey(logicalKey)
    End Function

    Private Shared Function NormalizeKey(value As String) As String
        ' Null or whitespace keys map to one fixed default key. Other keys are only trimmed.
        If [String].IsNullOrWhiteSpace(value) Then Return "DRAVOLIOPage.Form.Scroll"
        Return value.Trim()
    End Function

    Private Shared Function SafeNonNegative(value As Single) As Single
        ' NaN, infinity and negatives become 0, so bad layout values read as no content or an
        ' empty viewport.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
        Return value
    End Function

    Private Shared Function NormalizeDpi(value As Single) As Single
        ' NaN, infinity, zero or negative DPI falls back to a scale of 1.0.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
        Return value
    End Function

End Class
End Namespace
