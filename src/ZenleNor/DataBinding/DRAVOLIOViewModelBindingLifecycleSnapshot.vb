' Holds a read-only picture of a view-model binding session's lifecycle and derives readiness
' checks from it. The constructor copies the incoming records without null entries and clamps
' every count to zero or more, so no property below needs to guard against Nothing records or
' negative values. The Has… properties each test one kind of evidence in the records and counts,
' and ReadyForLifecycleHardening combines them. Nothing changes after construction, and Records
' hands out a copy so callers cannot alter the stored array.
Namespace ZenleNor.DataBinding

    Friend NotInheritable Class DRAVOLIOViewModelBindingLifecycleSnapshot

        ''' <summary>
        ''' Never Nothing and never contains a Nothing element, because the constructor filters it.
        ''' </summary>
        Private ReadOnly _records As DRAVOLIOViewModelBindingLifecycleRecord()
        Private _BindingCount As Integer
        Private _CommandBindingCount As Integer
        Private _IsDisposed As Boolean
        Private _SourceNotificationActive As Boolean
        Private _BlockedReentrantRefreshCount As Integer
        Private _BlockedReentrantPushCount As Integer
        Private _ReflectionCacheEntryCount As Integer
        Private _ReflectionCacheHitCount As Integer
        Private _ReflectionCacheMissCount As Integer

        Friend Sub New(records As DRAVOLIOViewModelBindingLifecycleRecord(),
                       bindingCount As Integer,
                       commandBindingCount As Integer,
                       isDisposed As Boolean,
                       sourceNotificationActive As Boolean,
                       blockedReentrantRefreshCount As Integer,
                       blockedReentrantPushCount As Integer,
                       reflectionCacheEntryCount As Integer,
                       reflectionCacheHitCount As Integer,
                       reflectionCacheMissCount As Integer)
            ' A Nothing array becomes an empty one, and Nothing entries are dropped, so {r1,
            ' Nothing, r2} is stored as two records and RecordCount reports 2.
            _records = (If(records, New DRAVOLIOViewModelBindingLifecycleRecord() {})).
                Where(Function([record]) [record] IsNot Nothing).
                ToArray()
            ' Negative inputs are clamped here and below, so -3 is stored as 0 and every count
            ' property is zero or more.
            _BindingCount = Math.Max(0, bindingCount)
            _CommandBindingCount = Math.Max(0, commandBindingCount)
            _IsDisposed = isDisposed
            _SourceNotificationActive = sourceNotificationActive
            _BlockedReentrantRefreshCount = Math.Max(0, blockedReentrantRefreshCount)
            _BlockedReentrantPushCount = Math.Max(0, blockedReentrantPushCount)
            _ReflectionCacheEntryCount = Math.Max(0, reflectionCacheEntryCount)
            _ReflectionCacheHitCount = Math.Max(0, reflectionCacheHitCount)
            _ReflectionCacheMissCount = Math.Max(0, reflectionCacheMissCount)
        End Sub

        Friend ReadOnly Property Records As DRAVOLIOViewModelBindingLifecycleRecord()
            Get
                ' Array.Clone makes a shallow copy, so replacing elements in the returned array
                ' leaves the snapshot unchanged, but the record objects themselves are the same
                ' instances.
                Return CType(_records.Clone(), DRAVOLIOViewModelBindingLifecycleRecord())
            End Get
        End Property

        Friend ReadOnly Property BindingCount As Integer
            Get
                Return _BindingCount
            End Get
        End Property

        Friend ReadOnly Property CommandBindingCount As Integer
            Get
                Return _CommandBindingCount
            End Get
        End Property

        Friend ReadOnly Property IsDisposed As Boolean
            Get
                Return _IsDisposed
            End Get
        End Property

        Friend ReadOnly Property SourceNotificationActive As Boolean
            Get
                Return _SourceNotificationActive
            End Get
        End Property

        Friend ReadOnly Property BlockedReentrantRefreshCount As Integer
            Get
                Return _BlockedReentrantRefreshCount
            End Get
        End Property

        Friend ReadOnly Property BlockedReentrantPushCount As Integer
            Get
                Return _BlockedReentrantPushCount
            End Get
        End Property

        Friend ReadOnly Property ReflectionCacheEntryCount As Integer
            Get
                Return _ReflectionCacheEntryCount
            End Get
        End Property

        Friend ReadOnly Property ReflectionCacheHitCount As Integer
            Get
                Return _ReflectionCacheHitCount
            End Get
        End Property

        Friend ReadOnly Property ReflectionCacheMissCount As Integer
            Get
                Return _ReflectionCacheMissCount
            End Get
        End Property

        ''' <summary>
        ''' Counts records after Nothing entries were removed, so it can be smaller than the array
        ''' passed to the constructor.
        ''' </summary>
        Friend ReadOnly Property RecordCount As Integer
            Get
                Return _records.Length
            End Get
        End Property

        Friend ReadOnly Property HasDisposableSession As Boolean
            Get
                ' Any on an empty array is False, so a snapshot with no records never reports a
                ' disposable session.
                Return _records.Any(Function([record])
                                        Return [record].Status = DRAVOLIOViewModelBindingLifecycleStatus.Active OrElse
                                               [record].Status = DRAVOLIOViewModelBindingLifecycleStatus.Disposed
                                    End Function)
            End Get
        End Property

        Friend ReadOnly Property HasSourceSubscriptionLifecycle As Boolean
            Get
                Return _records.Any(Function([record]) [record].IsSourceSubscriptionEvidence)
            End Get
        End Property

        Friend ReadOnly Property HasWeakCommandBindingLeases As Boolean
            Get
                ' CommandBindingCount must be positive and at least one record must be command
                ' evidence; the last clause checks only records with a non-empty CommandId, and
                ' All on an empty selection is True, so it passes when no record carries a
                ' CommandId.
                Return CommandBindingCount > 0 AndAlso
                       _records.Any(Function([record]) [record].IsCommandLifecycleEvidence) AndAlso
                       _records.Where(Function([record]) [record].CommandId.Length > 0).
                           All(Function([record]) [record].UsesWeakSourceReference AndAlso [record].CanRelease)
            End Get
        End Property

        Friend ReadOnly Property HasLoopGuardEvidence As Boolean
            Get
                Return _records.Any(Function([record]) [record].IsLoopGuardEvidence)
            End Get
        End Property

        Friend ReadOnly Property HasReflectionCacheEvidence As Boolean
            Get
                ' The counts were clamped in the constructor, so in practice this turns on whether
                ' any record is reflection-cache evidence.
                Return _records.Any(Function([record]) [record].IsReflectionCacheEvidence) AndAlso
                       ReflectionCacheMissCount >= 0 AndAlso
                       ReflectionCacheHitCount >= 0
            End Get
        End Property

        Friend ReadOnly Property HasNoActiveCommandLeasesAfterDispose As Boolean
            Get
                ' A snapshot that is not disposed passes outright. A disposed one passes only if
                ' source notification is off and every record with a CommandId is CommandReleased.
                ' For example, if it is disposed with notification off and two command records,
                ' one Active and one CommandReleased, the result is False.
                Return Not IsDisposed OrElse
                       (Not SourceNotificationActive AndAlso
                        _records.Where(Function([record]) [record].CommandId.Length > 0).
                            All(Function([record]) [record].Status = DRAVOLIOViewModelBindingLifecycleStatus.CommandReleased))
            End Get
        End Property

        Friend ReadOnly Property ReadyForLifecycleHardening As Boolean
            Get
                ' AndAlso stops at the first False, so later checks are not evaluated once an
                ' earlier one fails. All six must hold.
                Return HasDisposableSession AndAlso
                       HasSourceSubscriptionLifecycle AndAlso
                       HasWeakCommandBindingLeases AndAlso
                       HasLoopGuardEvidence AndAlso
                       HasReflectionCacheEvidence AndAlso
                       HasNoActiveCommandLeasesAfterDispose
            End Get
        End Property

    End Class

End Namespace
