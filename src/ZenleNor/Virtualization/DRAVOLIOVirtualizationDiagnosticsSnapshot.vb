Namespace ZenleNor.Virtualization
    ''' <summary>
    ''' Immutable point-in-time copy of virtualization state for diagnostics. Counts and extents are
    ''' clamped on the way in, so readers never see negative values.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationDiagnosticsSnapshot
        Private ReadOnly _ItemCount As Integer
        Private ReadOnly _EstimatedItemExtentPx As Single
        Private ReadOnly _OverscanItemCount As Integer
        Private ReadOnly _Axis As DRAVOLIOVirtualizationAxis
        Private ReadOnly _ExtentStrategy As DRAVOLIOVirtualizationExtentStrategy
        Private ReadOnly _RealizedRange As DRAVOLIOVirtualizationRange
        Private ReadOnly _RealizedCount As Integer
        Private ReadOnly _TotalExtentPx As Single
        Private ReadOnly _ViewportOffsetPx As Single
        Private ReadOnly _ViewportExtentPx As Single
        Private ReadOnly _MeasurementCount As Integer
        Private ReadOnly _MeasurementRevision As Integer
        Private ReadOnly _CreatedLeaseCount As Integer
        Private ReadOnly _ReusedLeaseCount As Integer
        Private ReadOnly _AvailableLeaseCount As Integer
        Private ReadOnly _LastScrollIndex As Integer?
        Private ReadOnly _LastScrollTargetOffsetPx As Single?
        Private ReadOnly _LastScrollAlignment As DRAVOLIOVirtualizationAlignment?
        Private ReadOnly _LastInvalidationReason As DRAVOLIOVirtualizationInvalidationReason

        ''' <summary>
        ''' Every argument is positional, and several neighbours share a type (three lease counts,
        ''' the Single pixel values), so swapped arguments still compile and show up only as wrong
        ''' diagnostics. Callers must keep this exact order.
        ''' </summary>
        Friend Sub New(itemCount As Integer,
                       estimatedItemExtentPx As Single,
                       overscanItemCount As Integer,
                       axis As DRAVOLIOVirtualizationAxis,
                       extentStrategy As DRAVOLIOVirtualizationExtentStrategy,
                       realizedRange As DRAVOLIOVirtualizationRange,
                       realizedCount As Integer,
                       totalExtentPx As Single,
                       viewportOffsetPx As Single,
                       viewportExtentPx As Single,
                       measurementCount As Integer,
                       measurementRevision As Integer,
                       createdLeaseCount As Integer,
                       reusedLeaseCount As Integer,
                       availableLeaseCount As Integer,
                       lastScrollIndex As Integer?,
                       lastScrollTargetOffsetPx As Single?,
                       lastScrollAlignment As DRAVOLIOVirtualizationAlignment?,
                       lastInvalidationReason As DRAVOLIOVirtualizationInvalidationReason)
            ' Counts below zero are stored as zero.
            _ItemCount = Math.Max(0, itemCount)
            ' Pixel values go through the same non-negative normalization that the environment
            ' stamp applies to its viewport extent.
            _EstimatedItemExtentPx = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(estimatedItemExtentPx)
            ' For example, an overscan of -2 is stored as 0 and an overscan of 4 stays 4. A reader
            ' can therefore widen a range by this value without guarding against shrinking it.
            _OverscanItemCount = Math.Max(0, overscanItemCount)
            ' Axis and extent strategy are copied without validation, so any value of the enum
            ' type, defined or not, passes through unchanged.
            _Axis = axis
            _ExtentStrategy = extentStrategy
            ' A missing range becomes the Empty range, so RealizedRange is never Nothing.
            _RealizedRange = If(realizedRange, DRAVOLIOVirtualizationRange.Empty)
            ' The count is clamped on its own and is not checked against the length of the
            ' realized range. The two can disagree, which is why HasRealizedItems tests both.
            _RealizedCount = Math.Max(0, realizedCount)
            ' The total extent, viewport offset and viewport extent are normalized separately.
            ' Nothing here checks offset plus extent against the total, so the offset can lie past
            ' the end of the content.
            _TotalExtentPx = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(totalExtentPx)
            _ViewportOffsetPx = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(viewportOffsetPx)
            _ViewportExtentPx = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(viewportExtentPx)
            _MeasurementCount = Math.Max(0, measurementCount)
            ' The revision is clamped like a count. Any negative revision reads as 0, so two
            ' snapshots built from different negative revisions report the same
            ' MeasurementRevision.
            _MeasurementRevision = Math.Max(0, measurementRevision)
            ' Each lease count is clamped on its own. The constructor enforces no relation among
            ' created, reused and available leases.
            _CreatedLeaseCount = Math.Max(0, createdLeaseCount)
            _ReusedLeaseCount = Math.Max(0, reusedLeaseCount)
            _AvailableLeaseCount = Math.Max(0, availableLeaseCount)
            ' The last-scroll fields are stored as given, without clamping. Each is Nothing when
            ' it was not recorded.
            _LastScrollIndex = lastScrollIndex
            ' This offset skips the NormalizeNonNegative step that the viewport offset gets, so a
            ' negative target offset can still be read back here.
            _LastScrollTargetOffsetPx = lastScrollTargetOffsetPx
            _LastScrollAlignment = lastScrollAlignment
            ' The invalidation reason is not nullable and so always holds some enum value, even
            ' when no invalidation was recorded. Only the three last-scroll fields can mark data
            ' as absent.
            _LastInvalidationReason = lastInvalidationReason
        End Sub

        Friend ReadOnly Property ItemCount As Integer
            Get
                ' Every field is ReadOnly and set only in the constructor, so each getter returns
                ' the same value for the whole life of the snapshot.
                Return _ItemCount
            End Get
        End Property

        Friend ReadOnly Property EstimatedItemExtentPx As Single
            Get
                Return _EstimatedItemExtentPx
            End Get
        End Property

        Friend ReadOnly Property OverscanItemCount As Integer
            Get
                Return _OverscanItemCount
            End Get
        End Property

        Friend ReadOnly Property Axis As DRAVOLIOVirtualizationAxis
            Get
                Return _Axis
            End Get
        End Property

        Friend ReadOnly Property ExtentStrategy As DRAVOLIOVirtualizationExtentStrategy
            Get
                Return _ExtentStrategy
            End Get
        End Property

        Friend ReadOnly Property RealizedRange As DRAVOLIOVirtualizationRange
            Get
                ' A snapshot never returns Nothing here, so callers can use members such as
                ' IsEmpty without a null check.
                Return _RealizedRange
            End Get
        End Property

        Friend ReadOnly Property RealizedCount As Integer
            Get
                Return _RealizedCount
            End Get
        End Property

        Friend ReadOnly Property TotalExtentPx As Single
            Get
                Return _TotalExtentPx
            End Get
        End Property

        Friend ReadOnly Property ViewportOffsetPx As Single
            Get
                Return _ViewportOffsetPx
            End Get
        End Property

        Friend ReadOnly Property ViewportExtentPx As Single
            Get
                Return _ViewportExtentPx
            End Get
        End Property

        Friend ReadOnly Property MeasurementCount As Integer
            Get
                Return _MeasurementCount
            End Get
        End Property

        Friend ReadOnly Property MeasurementRevision As Integer
            Get
                Return _MeasurementRevision
            End Get
        End Property

        Friend ReadOnly Property CreatedLeaseCount As Integer
            Get
                Return _CreatedLeaseCount
            End Get
        End Property

        Friend ReadOnly Property ReusedLeaseCount As Integer
            Get
                Return _ReusedLeaseCount
            End Get
        End Property

        Friend ReadOnly Property AvailableLeaseCount As Integer
            Get
                Return _AvailableLeaseCount
            End Get
        End Property

        Friend ReadOnly Property LastScrollIndex As Integer?
            Get
                ' HasValue only shows that an index was recorded. The value was not clamped, so it
                ' may be negative or lie beyond ItemCount.
                Return _LastScrollIndex
            End Get
        End Property

        Friend ReadOnly Property LastScrollTargetOffsetPx As Single?
            Get
                Return _LastScrollTargetOffsetPx
            End Get
        End Property

        Friend ReadOnly Property LastScrollAlignment As DRAVOLIOVirtualizationAlignment?
            Get
                Return _LastScrollAlignment
            End Get
        End Property

        Friend ReadOnly Property LastInvalidationReason As DRAVOLIOVirtualizationInvalidationReason
            Get
                ' This returns whatever reason the caller passed in. The snapshot does not derive
                ' or update it.
                Return _LastInvalidationReason
            End Get
        End Property

        ''' <summary>
        ''' Both checks are needed. A positive count with an empty range reports no realized items,
        ''' and so does a non-empty range with a count of zero.
        ''' </summary>
        Friend ReadOnly Property HasRealizedItems As Boolean
            Get
                ' Because the constructor clamps, a realized count passed in as -5 reads as 0
                ' here, and the result is False whatever the range holds.
                Return RealizedCount > 0 AndAlso Not RealizedRange.IsEmpty
            End Get
        End Property

        ''' <summary>
        ''' A scroll request counts only when index, target offset and alignment were all recorded.
        ''' If any one is missing, the result is False.
        ''' </summary>
        Friend ReadOnly Property HasScrollRequest As Boolean
            Get
                ' AndAlso stops at the first missing part. For example, index 12 and offset 480
                ' with no alignment give False before the alignment is examined further, and index
                ' Nothing stops the check at once.
                Return LastScrollIndex.HasValue AndAlso
                       LastScrollTargetOffsetPx.HasValue AndAlso
                       LastScrollAlignment.HasValue
            End Get
        End Property
    End Class
End Namespace
