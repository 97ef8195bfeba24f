' Defines value types for list virtualization (index ranges, viewports, options, per-item
' realization requests, plans, scroll requests and measurements) and two mutable helpers.
' Constructors other than the options class pass pixel values through a numeric guard, so NaN,
' infinity and negatives become zero. The measurement cache stores measured item extents by index.
' It answers offset and total-extent queries by adding a sorted prefix sum of measured deviations
' to an estimated per-item extent, rebuilding that sum lazily after changes. The recycle pool
' hands out integer lease ids, reusing released ones in FIFO order before creating new ones, and
' both helpers report activity to the performance system.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports ZenleNor.Performance

Namespace ZenleNor.Virtualization

    ''' <summary>
    ''' Shared helpers that decide whether a Single is usable as a pixel value and coerce it into a
    ''' safe range; the class cannot be instantiated.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationNumericGuard

        Private Sub New()
        End Sub

        Friend Shared Function IsFinite(ByVal value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value)
        End Function

        Friend Shared Function IsFinitePositive(ByVal value As Single) As Boolean
            Return IsFinite(value) AndAlso value > 0.0F
        End Function

        ''' <summary>
        ''' Collapses NaN, positive or negative infinity, negatives and zero to 0, so callers can
        ''' add or multiply the result without propagating NaN.
        ''' </summary>
        Friend Shared Function NormalizeNonNegative(ByVal value As Single) As Single
            If Not IsFinite(value) OrElse value <= 0.0F Then Return 0.0F
            Return value
        End Function

        ''' <summary>
        ''' Prefers value, then fallback, and returns 0 only when neither is finite and above zero;
        ''' for example (NaN, 24) gives 24 and (-1, 0) gives 0.
        ''' </summary>
        Friend Shared Function NormalizePositiveOrFallback(ByVal value As Single, ByVal fallback As Single) As Single
            If IsFinitePositive(value) Then Return value
            If IsFinitePositive(fallback) Then Return fallback
            Return 0.0F
        End Function

    End Class

    ''' <summary>
    ''' Inclusive index range where any range with LastIndex below FirstIndex counts as empty,
    ''' whatever the actual numbers.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationRange

        ''' <summary>
        ''' The (0, -1) pair makes IsEmpty true and Count 0 without a separate flag; one shared
        ''' instance is returned by Empty.
        ''' </summary>
        Private Shared ReadOnly EmptyRange As DRAVOLIOVirtualizationRange = New DRAVOLIOVirtualizationRange(0, -1)

        Friend Sub New(ByVal firstIndex As Integer, ByVal lastIndex As Integer)
            _FirstIndex = firstIndex
            _LastIndex = lastIndex
        End Sub

        Friend Shared ReadOnly Property Empty As DRAVOLIOVirtualizationRange
            Get
                Return EmptyRange
            End Get
        End Property

        Friend ReadOnly Property FirstIndex As Integer

        Friend ReadOnly Property LastIndex As Integer

        Friend ReadOnly Property IsEmpty As Boolean
            Get
                Return LastIndex < FirstIndex
            End Get
        End Property

        ''' <summary>
        ''' Inclusive count, so the range 3..5 yields 5 - 3 + 1 = 3.
        ''' </summary>
        Friend ReadOnly Property Count As Integer
            Get
                If IsEmpty Then Return 0
                Return LastIndex - FirstIndex + 1
            End Get
        End Property

        Friend Function Contains(ByVal index As Integer) As Boolean
            Return Not IsEmpty AndAlso index >= FirstIndex AndAlso index <= LastIndex
        End Function

        ''' <summary>
        ''' Uses invariant culture so the text form is stable across locales, for example "3..5".
        ''' </summary>
        Public Overrides Function ToString() As String
            If IsEmpty Then Return "Empty"
            Return FirstIndex.ToString(System.Globalization.CultureInfo.InvariantCulture) & ".." & LastIndex.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class

    ''' <summary>
    ''' Visible window along the scroll axis; both values are normalized in the constructor, so
    ''' OffsetPx is always finite and non-negative.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationViewport

        Friend Sub New(ByVal offsetPx As Single, ByVal extentPx As Single)
            _OffsetPx = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(offsetPx)
            _ExtentPx = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(extentPx)
        End Sub

        Friend ReadOnly Property OffsetPx As Single

        Friend ReadOnly Property ExtentPx As Single

        Friend ReadOnly Property EndPx As Single
            Get
                Return OffsetPx + ExtentPx
            End Get
        End Property

        ''' <summary>
        ''' Because the constructor turns bad input into 0, a zero-sized viewport is the only way
        ''' this reports false.
        ''' </summary>
        Friend ReadOnly Property IsValid As Boolean
            Get
                Return DRAVOLIOVirtualizationNumericGuard.IsFinitePositive(ExtentPx) AndAlso
                       DRAVOLIOVirtualizationNumericGuard.IsFinite(OffsetPx)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Holds the raw inputs unchanged; nothing is clamped here, so callers must check IsValid
    ''' before using these values in calculations.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationOptions

        Friend Sub New(ByVal itemCount As Integer,
                       ByVal estimatedItemExtentPx As Single,
                       Optional ByVal overscanItemCount As Integer = 2,
                       Optional ByVal axis As DRAVOLIOVirtualizationAxis = DRAVOLIOVirtualizationAxis.Vertical,
                       Optional ByVal extentStrategy As DRAVOLIOVirtualizationExtentStrategy = DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides)

            _ItemCount = itemCount
            _EstimatedItemExtentPx = estimatedItemExtentPx
            _OverscanItemCount = overscanItemCount
            _Axis = axis
            _ExtentStrategy = extentStrategy
        End Sub

        Friend ReadOnly Property ItemCount As Integer

        Friend ReadOnly Property EstimatedItemExtentPx As Single

        Friend ReadOnly Property OverscanItemCount As Integer

        Friend ReadOnly Property Axis As DRAVOLIOVirtualizationAxis

        Friend ReadOnly Property ExtentStrategy As DRAVOLIOVirtualizationExtentStrategy

        ''' <summary>
        ''' Requires a non-negative count and overscan, a finite positive estimated extent, and enum
        ''' values that are actually defined, rejecting casts of arbitrary integers.
        ''' </summary>
        Friend ReadOnly Property IsValid As Boolean
            Get
                Return ItemCount >= 0 AndAlso
                       DRAVOLIOVirtualizationNumericGuard.IsFinitePositive(EstimatedItemExtentPx) AndAlso
                       OverscanItemCount >= 0 AndAlso
                       [Enum].IsDefined(GetType(DRAVOLIOVirtualizationAxis), Axis) AndAlso
                       [Enum].IsDefined(GetType(DRAVOLIOVirtualizationExtentStrategy), ExtentStrategy)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Describes one item to realize: its index, pixel placement, assigned container lease and
    ''' whether that lease came from the previous plan or the recycle pool.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationItemRequest

        Friend Sub New(ByVal index As Integer,
                       ByVal offsetPx As Single,
                       ByVal extentPx As Single,
                       ByVal containerLeaseId As Integer,
                       ByVal retainedFromPreviousPlan As Boolean,
                       ByVal acquiredFromRecyclePool As Boolean)

            ' Negative indexes and lease ids are clamped to 0; a lease id of 0 is never issued by
            ' the recycle pool, whose ids start at 1.
            _Index = Math.Max(0, index)
            _OffsetPx = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(offsetPx)
            _ExtentPx = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(extentPx)
            _ContainerLeaseId = Math.Max(0, containerLeaseId)
            _RetainedFromPreviousPlan = retainedFromPreviousPlan
            _AcquiredFromRecyclePool = acquiredFromRecyclePool
        End Sub

        Friend ReadOnly Property Index As Integer

        Friend ReadOnly Property OffsetPx As Single

        Friend ReadOnly Property ExtentPx As Single

        Friend ReadOnly Property ContainerLeaseId As Integer

        Friend ReadOnly Property RetainedFromPreviousPlan As Boolean

        Friend ReadOnly Property AcquiredFromRecyclePool As Boolean

        Friend ReadOnly Property EndPx As Single
            Get
                Return OffsetPx + ExtentPx
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Immutable result of a realization pass, bundling the index range, the item requests and
    ''' container bookkeeping counts.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationRealizationPlan

        Private ReadOnly _requests As ReadOnlyCollection(Of DRAVOLIOVirtualizationItemRequest)

        Friend Sub New(ByVal range As DRAVOLIOVirtualizationRange,
                       ByVal requests As IEnumerable(Of DRAVOLIOVirtualizationItemRequest),
                       ByVal totalExtentPx As Single,
                       ByVal createdContainerCount As Integer,
                       ByVal recycledContainerCount As Integer,
                       ByVal retainedContainerCount As Integer)

            ' A null range becomes the shared Empty range, so Range is never Nothing.
            _Range = If(range, DRAVOLIOVirtualizationRange.Empty)
            ' Null entries are dropped and the sequence is copied into an array, so later changes
            ' to the caller's source do not affect the plan.
            _requests = New ReadOnlyCollection(Of DRAVOLIOVirtualizationItemRequest)(
                (If(requests, Enumerable.Empty(Of DRAVOLIOVirtualizationItemRequest)())).Where(
                    Function(item As DRAVOLIOVirtualizationItemRequest) item IsNot Nothing).ToArray())
            _TotalExtentPx = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(totalExtentPx)
            _CreatedContainerCount = Math.Max(0, createdContainerCount)
            _RecycledContainerCount = Math.Max(0, recycledContainerCount)
            _RetainedContainerCount = Math.Max(0, retainedContainerCount)
        End Sub

        Friend ReadOnly Property Range As DRAVOLIOVirtualizationRange

        Friend ReadOnly Property Requests As IReadOnlyList(Of DRAVOLIOVirtualizationItemRequest)
            Get
                Return _requests
            End Get
        End Property

        Friend ReadOnly Property TotalExtentPx As Single

        Friend ReadOnly Property CreatedContainerCount As Integer

        Friend ReadOnly Property RecycledContainerCount As Integer

        Friend ReadOnly Property RetainedContainerCount As Integer

        ''' <summary>
        ''' Counts the requests actually held, which can differ from Range.Count when requests were
        ''' filtered or omitted.
        ''' </summary>
        Friend ReadOnly Property RealizedCount As Integer
            Get
                Return _requests.Count
            End Get
        End Property

        Friend ReadOnly Property IsEmpty As Boolean
            Get
                Return _requests.Count = 0
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Target offsets and totals are normalized to non-negative values; Alignment is stored as
    ''' given and is not checked against the enum.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationScrollRequest

        Friend Sub New(ByVal index As Integer,
                       ByVal targetOffsetPx As Single,
                       ByVal alignment As DRAVOLIOVirtualizationAlignment,
                       ByVal totalExtentPx As Single)

            _Index = Math.Max(0, index)
            _TargetOffsetPx = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(targetOffsetPx)
            _Alignment = alignment
            _TotalExtentPx = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(totalExtentPx)
        End Sub

        Friend ReadOnly Property Index As Integer

        Friend ReadOnly Property TargetOffsetPx As Single

        Friend ReadOnly Property Alignment As DRAVOLIOVirtualizationAlignment

        Friend ReadOnly Property TotalExtentPx As Single

    End Class

    ''' <summary>
    ''' Index is stored unclamped, unlike the request types, so negative indexes survive
    ''' construction and are rejected only by IsValid.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationMeasurement

        Friend Sub New(ByVal index As Integer, ByVal extentPx As Single)
            _Index = index
            _ExtentPx = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(extentPx)
        End Sub

        Friend ReadOnly Property Index As Integer

        Friend ReadOnly Property ExtentPx As Single

        Friend ReadOnly Property IsValid As Boolean
            Get
                ' A non-positive or non-finite extent was already turned into 0 by the
                ' constructor, which this check then rejects.
                Return Index >= 0 AndAlso DRAVOLIOVirtualizationNumericGuard.IsFinitePositive(ExtentPx)
            End Get
        End Property

    End Class

    Friend NotInheritable Class DRAVOLIOVirtualizationMeasurementCache

        ''' <summary>
        ''' Source of truth for measured extents; the two lists below are a derived, index-sorted
        ''' prefix structure rebuilt from this dictionary.
        ''' </summary>
        Private ReadOnly _extentsByIndex As New Dictionary(Of Integer, Single)()
        Private ReadOnly _orderedMeasuredIndexes As New List(Of Integer)()
        ''' <summary>
        ''' Each entry is the running sum of (measured extent minus default extent) up to and
        ''' including the matching entry in _orderedMeasuredIndexes.
        ''' </summary>
        Private ReadOnly _prefixMeasuredDeltas As New List(Of Single)()
        ''' <summary>
        ''' Starts dirty so the first offset query builds the prefix structure.
        ''' </summary>
        Private _prefixDirty As Boolean = True
        Private _prefixDefaultExtentPx As Single = 0.0F
        ''' <summary>
        ''' Incremented on every effective change so consumers can detect that cached layouts are
        ''' stale.
        ''' </summary>
        Private _revision As Integer = 0
        Private _lastInvalidationReason As DRAVOLIOVirtualizationInvalidationReason = DRAVOLIOVirtualizationInvalidationReason.None

        Friend ReadOnly Property Count As Integer
            Get
                Return _extentsByIndex.Count
            End Get
        End Property

        Friend ReadOnly Property Revision As Integer
            Get
                Return _revision
            End Get
        End Property

        Friend ReadOnly Property LastInvalidationReason As DRAVOLIOVirtualizationInvalidationReason
            Get
                Return _lastInvalidationReason
            End Get
        End Property

        ''' <summary>
        ''' Ignores negative indexes and non-positive or non-finite extents. It also returns early
        ''' when the stored value is within 0.0001 px, so re-measuring an unchanged item does not
        ''' bump the revision or force a prefix rebuild.
        ''' </summary>
        Friend Sub SetMeasuredExtent(ByVal index As Integer, ByVal extentPx As Single)
            If index < 0 OrElse Not DRAVOLIOVirtualizationNumericGuard.IsFinitePositive(extentPx) Then Return

            Dim existingExtent As Single = 0.0F
            If _extentsByIndex.TryGetValue(index, existingExtent) AndAlso Math.Abs(existingExtent - extentPx) < 0.0001F Then Return
            _extentsByIndex(index) = extentPx
            MarkChanged(DRAVOLIOVirtualizationInvalidationReason.ItemExtentChanged)
            DRAVOLIOPerformanceSystem.RecordVirtualizationMeasurementWritten(_extentsByIndex.Count, _revision)
        End Sub

        ''' <summary>
        ''' Records a cache hit or miss on every call with a non-negative index; negative indexes
        ''' return false without recording either.
        ''' </summary>
        Friend Function TryGetMeasuredExtent(ByVal index As Integer, ByRef extentPx As Single) As Boolean
            If index < 0 Then
                extentPx = 0.0F
                Return False
            End If

            Dim exists As Boolean = _extentsByIndex.TryGetValue(index, extentPx)
            If exists Then
                DRAVOLIOPerformanceSystem.RecordCacheHit(DRAVOLIOPerformanceCacheKind.VirtualizationMeasurement)
            Else
                DRAVOLIOPerformanceSystem.RecordCacheMiss(DRAVOLIOPerformanceCacheKind.VirtualizationMeasurement)
            End If

            Return exists
        End Function

        ''' <summary>
        ''' A measured extent is always above zero, so a zero result means the item is unmeasured
        ''' and the fallback was unusable.
        ''' </summary>
        Friend Function ResolveExtent(ByVal index As Integer, ByVal fallbackExtentPx As Single) As Single
            Dim measuredExtent As Single = 0.0F
            If TryGetMeasuredExtent(index, measuredExtent) Then Return measuredExtent
            Return DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(fallbackExtentPx)
        End Function

        ''' <summary>
        ''' Offset of an item is index times the fallback plus the accumulated deviation of every
        ''' measured item before it. With fallback 20 and measurements {1: 30, 3: 10}, the prefix
        ''' deltas are [10, 0]. Index 2 yields 2*20 + 10 = 50 and index 4 yields 4*20 + 0 = 80,
        ''' matching 20+30+20+10.
        ''' </summary>
        Friend Function ResolveOffset(ByVal index As Integer, ByVal itemCount As Integer, ByVal fallbackExtentPx As Single) As Single
            ' Clamps the index into 0..itemCount, so an index past the end returns the offset just
            ' after the last item, which equals the total extent.
            Dim safeIndex As Integer = Math.Max(0, Math.Min(Math.Max(0, itemCount), index))
            If safeIndex = 0 Then Return 0.0F

            Dim safeFallback As Single = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(fallbackExtentPx)
            EnsurePrefixIndex(safeFallback)

            ' LowerBound gives how many measured indexes are strictly below safeIndex, so the
            ' entry before it holds the delta of all earlier items and excludes the item itself.
            Dim lowerBoundIndex As Integer = LowerBound(_orderedMeasuredIndexes, safeIndex)
            Dim measuredDelta As Single = 0.0F
            If lowerBoundIndex > 0 Then measuredDelta = _prefixMeasuredDeltas(lowerBoundIndex - 1)
            Return safeIndex * safeFallback + measuredDelta
        End Function

        ''' <summary>
        ''' Same prefix arithmetic as ResolveOffset at position itemCount; measurements at or beyond
        ''' itemCount are excluded by the lower bound even if they are still stored.
        ''' </summary>
        Friend Function ResolveTotalExtent(ByVal itemCount As Integer, ByVal fallbackExtentPx As Single) As Single
            Dim safeCount As Integer = Math.Max(0, itemCount)
            If safeCount = 0 Then Return 0.0F

            Dim safeFallback As Single = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(fallbackExtentPx)
            EnsurePrefixIndex(safeFallback)

            Dim lowerBoundIndex As Integer = LowerBound(_orderedMeasuredIndexes, safeCount)
            Dim measuredDelta As Single = 0.0F
            If lowerBoundIndex > 0 Then measuredDelta = _prefixMeasuredDeltas(lowerBoundIndex - 1)
            Return safeCount * safeFallback + measuredDelta
        End Function

        ''' <summary>
        ''' Returns a sorted snapshot array, so callers can enumerate it while the cache keeps
        ''' changing.
        ''' </summary>
        Friend Function EnumerateMeasurements() As IReadOnlyList(Of DRAVOLIOVirtualizationMeasurement)
            Return (From pair In _extentsByIndex Order By pair.Key Select New DRAVOLIOVirtualizationMeasurement(pair.Key, pair.Value)).ToArray()
        End Function

        ''' <summary>
        ''' Clearing an already empty cache records the reason and reports an invalidation but
        ''' leaves the revision unchanged.
        ''' </summary>
        Friend Sub Clear(Optional ByVal reason As DRAVOLIOVirtualizationInvalidationReason = DRAVOLIOVirtualizationInvalidationReason.ManualReset)
            If _extentsByIndex.Count = 0 Then
                _lastInvalidationReason = reason
                DRAVOLIOPerformanceSystem.RecordVirtualizationMeasurementInvalidated(_extentsByIndex.Count, _revision)
                Return
            End If

            _extentsByIndex.Clear()
            _orderedMeasuredIndexes.Clear()
            _prefixMeasuredDeltas.Clear()
            MarkChanged(reason)
        End Sub

        ''' <summary>
        ''' Drops measurements for indexes that no longer exist; the keys are copied to an array
        ''' first because a dictionary cannot be modified while its keys are enumerated.
        ''' </summary>
        Friend Sub TrimToItemCount(ByVal itemCount As Integer, Optional ByVal reason As DRAVOLIOVirtualizationInvalidationReason = DRAVOLIOVirtualizationInvalidationReason.ItemCollectionChanged)
            Dim safeCount As Integer = Math.Max(0, itemCount)
            Dim removed As Boolean = False
            For Each key In (From existingKey In _extentsByIndex.Keys Where existingKey >= safeCount).ToArray()
                _extentsByIndex.Remove(key)
                removed = True
            Next

            ' Only the dictionary was trimmed; marking changed sets the dirty flag so the sorted
            ' lists are rebuilt before their next use.
            If removed Then MarkChanged(reason)
        End Sub

        ''' <summary>
        ''' Every effective mutation goes through here so the prefix structure, revision and reason
        ''' stay in step.
        ''' </summary>
        Private Sub MarkChanged(ByVal reason As DRAVOLIOVirtualizationInvalidationReason)
            _prefixDirty = True
            _revision += 1
            _lastInvalidationReason = reason
            DRAVOLIOPerformanceSystem.RecordVirtualizationMeasurementInvalidated(_extentsByIndex.Count, _revision)
        End Sub

        ''' <summary>
        ''' Deltas depend on the default extent, so the prefix must be rebuilt not only after
        ''' changes but also when a query uses a different fallback than the last build (beyond a
        ''' 0.0001 px tolerance).
        ''' </summary>
        Private Sub EnsurePrefixIndex(ByVal defaultExtentPx As Single)
            If Not _prefixDirty AndAlso Math.Abs(_prefixDefaultExtentPx - defaultExtentPx) < 0.0001F Then Return

            _orderedMeasuredIndexes.Clear()
            _prefixMeasuredDeltas.Clear()
            Dim runningMeasuredDelta As Single = 0.0F
            ' Sorting by index keeps _orderedMeasuredIndexes ascending, which LowerBound's binary
            ' search requires.
            For Each pair In (From item In _extentsByIndex Order By item.Key)
                _orderedMeasuredIndexes.Add(pair.Key)
                runningMeasuredDelta += pair.Value - defaultExtentPx
                _prefixMeasuredDeltas.Add(runningMeasuredDelta)
            Next

            _prefixDefaultExtentPx = defaultExtentPx
            _prefixDirty = False
            DRAVOLIOPerformanceSystem.RecordVirtualizationPrefixRebuilt(_extentsByIndex.Count, _revision)
        End Sub

        ''' <summary>
        ''' Binary search for the first position whose value is not less than target; it returns
        ''' values.Count when every value is smaller. For [1, 3] and target 2 it returns 1.
        ''' </summary>
        Private Shared Function LowerBound(ByVal values As IList(Of Integer), ByVal target As Integer) As Integer
            Dim low As Integer = 0
            Dim high As Integer = values.Count
            While low < high
                ' Computing the midpoint as low + half the span avoids the overflow that low +
                ' high could cause.
                Dim middle As Integer = low + ((high - low) \ 2)
                If values(middle) < target Then
                    low = middle + 1
                Else
                    high = middle
                End If
            End While
            Return low
        End Function

    End Class

    ''' <summary>
    ''' Allocates integer container lease ids. Released ids wait in a queue and are reused oldest
    ''' first, and new ids are issued only when the queue is empty.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationRecyclePool

        Private ReadOnly _availableLeaseIds As New Queue(Of Integer)()
        ''' <summary>
        ''' Mirrors the queue's contents so Release can reject an id already waiting, without
        ''' scanning the queue.
        ''' </summary>
        Private ReadOnly _availableLeaseIdSet As New HashSet(Of Integer)()
        Private _nextLeaseId As Integer = 1
        Private _createdLeaseCount As Integer
        Private _reusedLeaseCount As Integer

        Friend ReadOnly Property CreatedLeaseCount As Integer
            Get
                Return _createdLeaseCount
            End Get
        End Property

        Friend ReadOnly Property ReusedLeaseCount As Integer
            Get
                Return _reusedLeaseCount
            End Get
        End Property

        Friend ReadOnly Property AvailableLeaseCount As Integer
            Get
                Return _availableLeaseIds.Count
            End Get
        End Property

        ''' <summary>
        ''' The ByRef flag tells the caller whether a recycled id was returned; each call increments
        ''' exactly one of the reused or created counters.
        ''' </summary>
        Friend Function Acquire(ByRef acquiredFromRecyclePool As Boolean) As Integer
            If _availableLeaseIds.Count > 0 Then
                acquiredFromRecyclePool = True
                _reusedLeaseCount += 1
                Dim reusableLeaseId As Integer = _availableLeaseIds.Dequeue()
                ' Kept in step with the queue so the same id can be released again after this
                ' reuse.
                _availableLeaseIdSet.Remove(reusableLeaseId)
                Return reusableLeaseId
            End If

            acquiredFromRecyclePool = False
            ' Fresh ids count up from 1, so 0 and negative values never appear as issued leases.
            Dim newLeaseId As Integer = _nextLeaseId
            _nextLeaseId += 1
            _createdLeaseCount += 1
            Return newLeaseId
        End Function

        Friend Sub Release(ByVal leaseId As Integer)
            ' Non-positive ids and ids already waiting in the pool are ignored, so releasing the
            ' same lease twice queues it only once.
            If leaseId <= 0 OrElse _availableLeaseIdSet.Contains(leaseId) Then Return
            _availableLeaseIdSet.Add(leaseId)
            _availableLeaseIds.Enqueue(leaseId)
        End Sub

    End Class

End Namespace
