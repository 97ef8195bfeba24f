' Turns a viewport into a realization plan. It resolves each item's offset and extent through the
' measurement cache, binary-searches the first and last visible indexes, widens them by overscan
' and gives each index in range a pooled lease id. Leases persist between Update calls in an
' index-to-lease map: indexes still in range keep their lease, and indexes that leave it return
' theirs to the pool before any new ones are acquired. The last viewport, plan and scroll request
' are kept for diagnostics snapshots, and each plan is also reported to the performance system.
Namespace ZenleNor.Virtualization
#Region "Virtualization infrastructure items controller"

''' <summary>
''' Provides deterministic range resolution for a one-dimensional virtualized item surface.
''' The controller is presentation-agnostic and resolves item geometry from immutable options,
''' cached measured extents, and an estimated-extent model for unmeasured items.
''' </summary>
Friend NotInheritable Class DRAVOLIOVirtualizedItemsController
    Private ReadOnly _options As DRAVOLIOVirtualizationOptions
    Private ReadOnly _measurements As DRAVOLIOVirtualizationMeasurementCache
    Private ReadOnly _recyclePool As DRAVOLIOVirtualizationRecyclePool
    ''' <summary>
    ''' Maps each realized item index to the lease id it holds. Every entry is a lease acquired from
    ''' _recyclePool and not yet released, and an entry leaves the map only when its lease is
    ''' released.
    ''' </summary>
    Private ReadOnly _realizedLeaseByIndex As Dictionary(Of Integer, Integer)
    Private _lastViewport As DRAVOLIOVirtualizationViewport
    Private _lastPlan As DRAVOLIOVirtualizationRealizationPlan
    ''' <summary>
    ''' Stays Nothing until the first CreateScrollToIndexRequest, so until then the diagnostics
    ''' snapshot reports its planned-scroll fields as null.
    ''' </summary>
    Private _lastScrollRequest As DRAVOLIOVirtualizationScrollRequest

    Friend Sub New(ByVal options As DRAVOLIOVirtualizationOptions)
        ' Construction fails with ArgumentException unless the gate reports the options as ready,
        ' and no caches or pools are built for rejected options.
        If Not DRAVOLIOVirtualizationGate.Evaluate(options).IsReady Then
            Throw New ArgumentException(
                "DRAVOLIOVirtualizedItemsController requires valid virtualization options.",
                NameOf(options))
        End If

        Me._options = options
        Me._measurements = New DRAVOLIOVirtualizationMeasurementCache()
        Me._recyclePool = New DRAVOLIOVirtualizationRecyclePool()
        Me._realizedLeaseByIndex = New Dictionary(Of Integer, Integer)()
        Me._lastViewport = New DRAVOLIOVirtualizationViewport(0.0F, 0.0F)
        ' Starts with an empty plan, so a diagnostics snapshot taken before the first Update
        ' reports an empty range and zero counts.
        Me._lastPlan = New DRAVOLIOVirtualizationRealizationPlan(
            DRAVOLIOVirtualizationRange.Empty,
            Array.Empty(Of DRAVOLIOVirtualizationItemRequest)(),
            0.0F,
            0,
            0,
            0)
        Me._lastScrollRequest = Nothing
    End Sub

    Friend ReadOnly Property Options As DRAVOLIOVirtualizationOptions
        Get
            Return Me._options
        End Get
    End Property

    Friend ReadOnly Property CreatedLeaseCount As Integer
        Get
            Return Me._recyclePool.CreatedLeaseCount
        End Get
    End Property

    Friend ReadOnly Property ReusedLeaseCount As Integer
        Get
            Return Me._recyclePool.ReusedLeaseCount
        End Get
    End Property

    ''' <summary>
    ''' Builds a new snapshot on every read, so two reads can differ if Update or a measurement call
    ''' runs in between.
    ''' </summary>
    Friend ReadOnly Property DiagnosticsSnapshot As DRAVOLIOVirtualizationDiagnosticsSnapshot
        Get
            Return Me.CreateDiagnosticsSnapshot()
        End Get
    End Property

    ''' <summary>
    ''' Indexes outside 0 to ItemCount-1 are dropped silently and never reach the cache.
    ''' </summary>
    Friend Sub RecordMeasuredExtent(ByVal index As Integer, ByVal extentPx As Single)
        If index < 0 OrElse index >= Me._options.ItemCount Then
            Return
        End If

        Me._measurements.SetMeasuredExtent(index, extentPx)
    End Sub

    ''' <summary>
    ''' Passes the reason to the cache's Clear. The snapshot later reports the cache's
    ''' LastInvalidationReason.
    ''' </summary>
    Friend Sub InvalidateMeasurements(ByVal reason As DRAVOLIOVirtualizationInvalidationReason)
        Me._measurements.Clear(reason)
    End Sub

    ''' <summary>
    ''' Past-the-end indexes are clamped to the last item, so index 50 in a list of 10 items returns
    ''' item 9's offset. A negative index or an empty list gives 0.
    ''' </summary>
    Friend Function ResolveOffsetForIndex(ByVal index As Integer) As Single
        If Me._options.ItemCount <= 0 OrElse index < 0 Then
            Return 0.0F
        End If

        Dim boundedIndex As Integer = Math.Min(Me._options.ItemCount - 1, index)
        Return Me.OffsetForIndex(boundedIndex)
    End Function

    ''' <summary>
    ''' Unlike ResolveOffsetForIndex, this does not clamp: any out-of-range index yields 0.
    ''' </summary>
    Friend Function ResolveExtentForIndex(ByVal index As Integer) As Single
        If Me._options.ItemCount <= 0 OrElse
            index < 0 OrElse
            index >= Me._options.ItemCount Then

            Return 0.0F
        End If

        Return Me.ExtentForIndex(index)
    End Function

    ''' <summary>
    ''' Returns -1 only for an empty list. Otherwise the offset passes through the numeric guard,
    ''' and an offset at or past the total extent resolves to the last index.
    ''' </summary>
    Friend Function ResolveIndexAtOffset(ByVal offsetPx As Single) As Integer
        If Me._options.ItemCount <= 0 Then
            Return -1
        End If

        Return Me.FindFirstVisibleIndex(
            DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(offsetPx))
    End Function

    Friend Function TryGetMeasuredExtent(
        ByVal index As Integer,
        ByRef extentPx As Single) As Boolean

        Return Me._measurements.TryGetMeasuredExtent(index, extentPx)
    End Function

    Friend Function Update(
        ByVal viewport As DRAVOLIOVirtualizationViewport) As DRAVOLIOVirtualizationRealizationPlan

        ' Trims cached measurements to the current item count before any offsets are resolved
        ' below, tagging the trim as an item-collection change.
        Me._measurements.TrimToItemCount(
            Me._options.ItemCount,
            DRAVOLIOVirtualizationInvalidationReason.ItemCollectionChanged)

        ' A missing or invalid viewport, or an empty list, releases every lease and produces an
        ' empty plan that still carries the total extent and the pool counters. An invalid
        ' viewport is stored as it is; only Nothing is replaced by a zero viewport.
        If viewport Is Nothing OrElse
            Not viewport.IsValid OrElse
            Me._options.ItemCount = 0 Then

            Me.ReleaseAllRealizedLeases()
            Me._lastViewport = If(viewport, New DRAVOLIOVirtualizationViewport(0.0F, 0.0F))
            Me._lastPlan = New DRAVOLIOVirtualizationRealizationPlan(
                DRAVOLIOVirtualizationRange.Empty,
                Array.Empty(Of DRAVOLIOVirtualizationItemRequest)(),
                Me.TotalExtentPx(),
                Me._recyclePool.CreatedLeaseCount,
                Me._recyclePool.ReusedLeaseCount,
                0)
            Me.RecordPerformancePlanFacts()
            Return Me._lastPlan
        End If

        Me._lastViewport = viewport

        Dim range As DRAVOLIOVirtualizationRange =
            Me.CalculateRange(viewport)

        ' The set of indexes the new range wants, used next to find leases that fall outside it.
        Dim desiredIndex As New HashSet(Of Integer)()

        If Not range.IsEmpty Then

            For index As Integer = range.FirstIndex To range.LastIndex
                desiredIndex.Add(index)
            Next
        End If

        ' ToArray takes a snapshot of the stale keys first, because removing dictionary entries
        ' while enumerating Keys would throw. Releasing here, before the acquire loop, puts these
        ' leases back in the pool before newly visible indexes ask for one.
        Dim staleIndexes As Integer() = _realizedLeaseByIndex.Keys.Where(Function(index) Not desiredIndex.Contains(index)).ToArray()
        For Each index As Integer In staleIndexes
            Me._recyclePool.Release(_realizedLeaseByIndex(index))
            _realizedLeaseByIndex.Remove(index)
        Next

        Dim requests As New List(Of DRAVOLIOVirtualizationItemRequest)()
        Dim retainedLeaseCount = 0

        If Not range.IsEmpty Then

            For Index As Integer = range.FirstIndex To range.LastIndex

                Dim offsetPx As Single = OffsetForIndex(Index)
                Dim extentPx As Single = ExtentForIndex(Index)

                Dim leaseId As Integer = 0

                ' An index that already holds a lease keeps the same id and counts as retained;
                ' otherwise a lease is taken from the pool and recorded in the map. For example,
                ' moving from range 0..9 to 3..12 retains the 7 leases for 3..9, releases those
                ' for 0..2 and acquires new ones for 10..12.
                Dim isRetained As Boolean = _realizedLeaseByIndex.TryGetValue(Index, leaseId)

                Dim isRecycled As Boolean = False

                If isRetained Then

                    retainedLeaseCount += 1
                Else

                    ' isRecycled is handed to Acquire and recorded on the request as it stands
                    ' afterward. Retained items keep the initial False.
                    leaseId = _recyclePool.Acquire(isRecycled)
                    _realizedLeaseByIndex(Index) = leaseId
                End If

                requests.Add(New DRAVOLIOVirtualizationItemRequest(Index, offsetPx, extentPx, leaseId, isRetained, isRecycled)
                )

            Next
        End If

        ' The created and reused counts are read from the pool as they stand at this point, while
        ' retainedLeaseCount covers only this pass.
        Me._lastPlan = New DRAVOLIOVirtualizationRealizationPlan(
         range, requests, Me.TotalExtentPx(), Me._recyclePool.CreatedLeaseCount, Me._recyclePool.ReusedLeaseCount, retainedLeaseCount)

        Me.RecordPerformancePlanFacts()

        Return Me._lastPlan
    End Function

    Friend Function CreateScrollToIndexRequest(
        ByVal index As Integer,
        ByVal viewport As DRAVOLIOVirtualizationViewport,
        Optional ByVal alignment As DRAVOLIOVirtualizationAlignment = DRAVOLIOVirtualizationAlignment.Nearest) _
        As DRAVOLIOVirtualizationScrollRequest

        ' An alignment value that matches no enum member falls back to Nearest.
        Dim normalizedAlignment As DRAVOLIOVirtualizationAlignment =
            NormalizeAlignment(alignment)

        ' With no items, the request targets index 0 at offset 0 with zero total extent, and it is
        ' still stored as the last scroll request.
        If Me._options.ItemCount = 0 Then
            Me._lastScrollRequest = New DRAVOLIOVirtualizationScrollRequest(0, 0.0F, normalizedAlignment, 0.0F)
            Return Me._lastScrollRequest
        End If

        ' The index is clamped into the list, so -5 becomes 0 and 50 in a list of 10 items becomes
        ' 9.
        Dim targetIndex As Integer =
            Math.Max(0, Math.Min(Me._options.ItemCount - 1, index))

        ' A missing or invalid viewport is replaced by one built from zero and the estimated item
        ' extent, so the alignment math always has a viewport to work with.
        Dim resolvedViewport = If(viewport IsNot Nothing AndAlso viewport.IsValid, viewport, New DRAVOLIOVirtualizationViewport(0.0F, Me._options.EstimatedItemExtentPx))
        Dim itemOffset As Single = Me.OffsetForIndex(targetIndex)
        Dim itemExtent As Single = Me.ExtentForIndex(targetIndex)
        Dim itemEnd As Single = itemOffset + itemExtent
        Dim targetOffset As Single = resolvedViewport.OffsetPx

        Select Case normalizedAlignment
            Case DRAVOLIOVirtualizationAlignment.Start
                targetOffset = itemOffset

            ' Center places the item's midpoint at the viewport's midpoint. An item at 400 with
            ' extent 40 in a 200 px viewport gives 400 - (200 - 40) / 2 = 320.
            Case DRAVOLIOVirtualizationAlignment.Center
                targetOffset =
                itemOffset - ((resolvedViewport.ExtentPx - itemExtent) / 2.0F)

            ' End places the item's end at the viewport's end.
            Case DRAVOLIOVirtualizationAlignment.End
                targetOffset = itemEnd - resolvedViewport.ExtentPx

            ' Nearest moves only when it has to. An item that starts above the viewport is
            ' start-aligned, one that ends below it is end-aligned, and a fully visible item keeps
            ' the current offset. With viewport 100..300 and item 280..320, the target is 320 -
            ' 200 = 120. An item taller than the viewport that starts above it is start-aligned,
            ' because that test runs first.
            Case Else
                If itemOffset < resolvedViewport.OffsetPx Then
                    targetOffset = itemOffset

                ElseIf itemEnd > resolvedViewport.EndPx Then
                    targetOffset = itemEnd - resolvedViewport.ExtentPx
                End If
        End Select

        ' Clamps the target to 0 through total minus viewport extent, so it never scrolls past the
        ' point where the content's end meets the viewport's end. Content shorter than the
        ' viewport always yields 0.
        Dim maxOffset As Single =
            Math.Max(0.0F, Me.TotalExtentPx() - resolvedViewport.ExtentPx)
        targetOffset = Math.Max(0.0F, Math.Min(maxOffset, targetOffset))

        Me._lastScrollRequest = New DRAVOLIOVirtualizationScrollRequest(
            targetIndex,
            targetOffset,
            normalizedAlignment,
            Me.TotalExtentPx())

        Return Me._lastScrollRequest
    End Function

    ''' <summary>
    ''' Recomputed from the cache on every call rather than stored, so it reflects measurements
    ''' recorded since the last Update.
    ''' </summary>
    Friend Function TotalExtentPx() As Single
        Return Me._measurements.ResolveTotalExtent(
            Me._options.ItemCount,
            Me._options.EstimatedItemExtentPx)
    End Function

    ''' <summary>
    ''' Combines the options, the last viewport and plan, the cache and pool counters, and the last
    ''' scroll request into one snapshot.
    ''' </summary>
    Private Function CreateDiagnosticsSnapshot() As DRAVOLIOVirtualizationDiagnosticsSnapshot
        Dim viewportOffsetPx As Single =
            If(Me._lastViewport Is Nothing, 0.0F, Me._lastViewport.OffsetPx)
        Dim viewportExtentPx As Single =
            If(Me._lastViewport Is Nothing, 0.0F, Me._lastViewport.ExtentPx)
        Dim plannedScrollIndex As Integer? = Nothing
        Dim plannedScrollOffsetPx As Single? = Nothing
        Dim plannedScrollAlignment As DRAVOLIOVirtualizationAlignment? = Nothing

        If Me._lastScrollRequest IsNot Nothing Then
            plannedScrollIndex = Me._lastScrollRequest.Index
            plannedScrollOffsetPx = Me._lastScrollRequest.TargetOffsetPx
            plannedScrollAlignment = Me._lastScrollRequest.Alignment
        End If

        Return New DRAVOLIOVirtualizationDiagnosticsSnapshot(
            Me._options.ItemCount,
            Me._options.EstimatedItemExtentPx,
            Me._options.OverscanItemCount,
            Me._options.Axis,
            Me._options.ExtentStrategy,
            If(Me._lastPlan Is Nothing, DRAVOLIOVirtualizationRange.Empty, Me._lastPlan.Range),
            If(Me._lastPlan Is Nothing, 0, Me._lastPlan.RealizedCount),
            Me.TotalExtentPx(),
            viewportOffsetPx,
            viewportExtentPx,
            Me._measurements.Count,
            Me._measurements.Revision,
            Me._recyclePool.CreatedLeaseCount,
            Me._recyclePool.ReusedLeaseCount,
            Me._recyclePool.AvailableLeaseCount,
            plannedScrollIndex,
            plannedScrollOffsetPx,
            plannedScrollAlignment,
            Me._measurements.LastInvalidationReason)
    End Function

    ''' <summary>
    ''' Runs after both the empty-plan path and the normal path of Update, so every plan is reported
    ''' to the performance system.
    ''' </summary>
    Private Sub RecordPerformancePlanFacts()
        Dim plan = Me._lastPlan
        Dim realizedCount As Integer =
            If(plan Is Nothing, 0, plan.RealizedCount)

        ZenleNor.Performance.DRAVOLIOPerformanceSystem.RecordVirtualizationSnapshot(Me._options.ItemCount, realizedCount, Me._measurements.Count, Me._measurements.Revision, Me._recyclePool.CreatedLeaseCount,
            Me._recyclePool.ReusedLeaseCount)
    End Sub

    Private Shared Function NormalizeAlignment(
        ByVal alignment As DRAVOLIOVirtualizationAlignment) As DRAVOLIOVirtualizationAlignment

        If [Enum].IsDefined(GetType(DRAVOLIOVirtualizationAlignment), alignment) Then
            Return alignment
        End If

        Return DRAVOLIOVirtualizationAlignment.Nearest
    End Function

    ''' <summary>
    ''' Finds the visible first and last indexes, then widens each side by OverscanItemCount and
    ''' clamps the result to the list. With visible indexes 2..5, an overscan of 3 and 20 items, the
    ''' range is 0..8.
    ''' </summary>
    Private Function CalculateRange(
        ByVal viewport As DRAVOLIOVirtualizationViewport) As DRAVOLIOVirtualizationRange

        Dim firstIndex As Integer =
            Me.FindFirstVisibleIndex(viewport.OffsetPx)
        Dim lastIndex As Integer =
            Me.FindLastVisibleIndex(viewport.EndPx, firstIndex)

        firstIndex = Math.Max(0, firstIndex - Me._options.OverscanItemCount)
        lastIndex = Math.Min(
            Me._options.ItemCount - 1,
            lastIndex + Me._options.OverscanItemCount)

        ' Returns Empty instead of an inverted range if the widened bounds cross.
        If firstIndex > lastIndex Then
            Return DRAVOLIOVirtualizationRange.Empty
        End If

        Return New DRAVOLIOVirtualizationRange(firstIndex, lastIndex)
    End Function

    ''' <summary>
    ''' Binary search for the lowest index whose end lies strictly past the offset. It relies on
    ''' item ends rising with the index.
    ''' </summary>
    Private Function FindFirstVisibleIndex(ByVal offsetPx As Single) As Integer
        If Me._options.ItemCount <= 0 Then
            Return 0
        End If

        ' Clamps the offset into 0 through the total extent, so negative or oversized offsets
        ' still land on a real item.
        Dim normalizedOffset As Single =
            Math.Max(0.0F, Math.Min(Me.TotalExtentPx(), offsetPx))

        Dim low As Integer = 0
        Dim high As Integer = Me._options.ItemCount - 1
        ' The result starts at the last index, so an offset at or beyond the total extent resolves
        ' to the last item.
        Dim result As Integer = high

        While low <= high
            Dim middle As Integer = low + ((high - low) \ 2)
            Dim itemEnd As Single =
                Me.OffsetForIndex(middle) + Me.ExtentForIndex(middle)

            ' Uses a strict comparison, so an item ending exactly at the offset is not counted as
            ' visible. With 20 px items and offset 40, item 1 ends at 40 and is skipped, so the
            ' result is index 2.
            If itemEnd > normalizedOffset Then
                result = middle
                high = middle - 1

            Else
                low = middle + 1
            End If
        End While

        Return result
    End Function

    ''' <summary>
    ''' Binary search for the lowest index at or after firstIndex whose end reaches endPx. Starting
    ''' from firstIndex keeps the last index from ever coming before the first.
    ''' </summary>
    Private Function FindLastVisibleIndex(
        ByVal endPx As Single,
        ByVal firstIndex As Integer) As Integer

        If Me._options.ItemCount <= 0 Then
            Return 0
        End If

        Dim normalizedEndPx As Single =
            Math.Max(0.0F, Math.Min(Me.TotalExtentPx(), endPx))

        Dim low As Integer =
            Math.Max(0, Math.Min(Me._options.ItemCount - 1, firstIndex))

        Dim high As Integer = Me._options.ItemCount - 1
        Dim result As Integer = high

        While low <= high
            Dim middle As Integer = low + ((high - low) \ 2)
            Dim itemEnd As Single =
                Me.OffsetForIndex(middle) + Me.ExtentForIndex(middle)

            ' Uses >=, so an item ending exactly at the viewport's end is the last visible one.
            ' With 20 px items and endPx 100, item 4 ends at 100 and is the result; with endPx
            ' 105, the result is item 5.
            If itemEnd >= normalizedEndPx Then
                result = middle
                high = middle - 1

            Else
                low = middle + 1
            End If
        End While

        Return result
    End Function

    ''' <summary>
    ''' Every offset in this class comes from this helper and every extent from ExtentForIndex, so
    ''' changing how either resolves shifts ranges, requests and scroll targets together.
    ''' </summary>
    Private Function OffsetForIndex(ByVal index As Integer) As Single
        Return Me._measurements.ResolveOffset(
            index,
            Me._options.ItemCount,
            Me._options.EstimatedItemExtentPx)
    End Function

    Private Function ExtentForIndex(ByVal index As Integer) As Single
        Return Me._measurements.ResolveExtent(
            index,
            Me._options.EstimatedItemExtentPx)
    End Function

    ''' <summary>
    ''' Takes a snapshot of the values with ToArray before releasing, then clears the map, so no
    ''' index keeps a lease that has already gone back to the pool.
    ''' </summary>
    Private Sub ReleaseAllRealizedLeases()
        For Each leaseId As Integer In Me._realizedLeaseByIndex.Values.ToArray()
            Me._recyclePool.Release(leaseId)
        Next

        Me._realizedLeaseByIndex.Clear()
    End Sub
End Class

#End Region

End Namespace
