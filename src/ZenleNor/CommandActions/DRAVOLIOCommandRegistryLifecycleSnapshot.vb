' Tracks command bindings attached to UI surfaces and summarizes them for lifecycle checks. A
' lease holds its surface target weakly, with an optional release callback, and leaves the Active
' state at most once, becoming Released or TargetUnavailable. ToRecord then freezes the lease's
' current state into a record that later changes to the lease do not affect. A snapshot gathers
' such records, drops null entries, and derives counts and pass/fail flags from them on each
' access. A separate readiness manifest reduces eight boolean findings about the command palette
' to one status, checked in a fixed order so the first failing group decides the result.
Namespace ZenleNor.CommandActions

    ''' <summary>
    ''' Holds one binding's state as it was when recorded; the fields have no setters, so a record
    ''' never changes after construction.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandBindingLifecycleRecord
        Private _CommandId As String
        Private _SurfaceKind As DRAVOLIOCommandBindingSurfaceKind
        Private _SourceName As String
        Private _Status As DRAVOLIOCommandBindingLifecycleStatus
        Private _CanRelease As Boolean
        Private _WeakInvocationRoute As Boolean

        Friend Sub New(commandId As String,
                       surfaceKind As DRAVOLIOCommandBindingSurfaceKind,
                       sourceName As String,
                       status As DRAVOLIOCommandBindingLifecycleStatus,
                       canRelease As Boolean,
                       weakInvocationRoute As Boolean)
            ' The id goes through the same registry normalization the lease applies, so ids on
            ' records and leases compare alike.
            _CommandId = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
            _SurfaceKind = surfaceKind
            ' A null source name becomes empty, so readers never need a null check.
            _SourceName = If(sourceName, String.Empty)
            _Status = status
            _CanRelease = canRelease
            _WeakInvocationRoute = weakInvocationRoute
        End Sub

        Friend ReadOnly Property CommandId As String
            Get
                Return _CommandId
            End Get
        End Property

        Friend ReadOnly Property SurfaceKind As DRAVOLIOCommandBindingSurfaceKind
            Get
                Return _SurfaceKind
            End Get
        End Property

        Friend ReadOnly Property SourceName As String
            Get
                Return _SourceName
            End Get
        End Property

        Friend ReadOnly Property Status As DRAVOLIOCommandBindingLifecycleStatus
            Get
                Return _Status
            End Get
        End Property

        Friend ReadOnly Property CanRelease As Boolean
            Get
                Return _CanRelease
            End Get
        End Property

        Friend ReadOnly Property WeakInvocationRoute As Boolean
            Get
                Return _WeakInvocationRoute
            End Get
        End Property

        ''' <summary>
        ''' Only Button, Toolbar and CommandBar surfaces count as releasable, and only when a
        ''' release action existed. Any other kind yields False even when CanRelease is True, so
        ''' that record is left out of the snapshot's active and released counts.
        ''' </summary>
        Friend ReadOnly Property IsReleasableSurface As Boolean
            Get
                Return CanRelease AndAlso
                       (SurfaceKind = DRAVOLIOCommandBindingSurfaceKind.Button OrElse
                        SurfaceKind = DRAVOLIOCommandBindingSurfaceKind.Toolbar OrElse
                        SurfaceKind = DRAVOLIOCommandBindingSurfaceKind.CommandBar)
            End Get
        End Property

        ''' <summary>
        ''' Requires a weak invocation route, plus either a release action or a status of
        ''' EvidenceOnly or Released. For example, a weak route with no release action still in
        ''' Active status gives False, while the same record marked Released gives True.
        ''' </summary>
        Friend ReadOnly Property IsSafeLifecycleRoute As Boolean
            Get
                Return WeakInvocationRoute AndAlso
                       (CanRelease OrElse
                        Status = DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly OrElse
                        Status = DRAVOLIOCommandBindingLifecycleStatus.Released)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Live binding between a command and one surface object; it does not keep the surface alive,
    ''' and it runs its release step at most once.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandSurfaceBindingLease
        ''' <summary>
        ''' The reference is weak, so the lease alone does not keep the surface from being garbage
        ''' collected; Release and IsActiveForTarget must handle the target being gone.
        ''' </summary>
        Private ReadOnly _target As WeakReference
        Private ReadOnly _releaseAction As Action(Of Object)
        Private _status As DRAVOLIOCommandBindingLifecycleStatus
        Private _CommandId As String
        Private _SurfaceKind As DRAVOLIOCommandBindingSurfaceKind
        Private _SourceName As String
        Private _CanRelease As Boolean
        Private _WeakInvocationRoute As Boolean

        Friend Sub New(commandId As String,
                       surfaceKind As DRAVOLIOCommandBindingSurfaceKind,
                       sourceName As String,
                       target As Object,
                       releaseAction As Action(Of Object),
                       weakInvocationRoute As Boolean)
            ' A null target is rejected up front because the weak reference and the later identity
            ' checks depend on a real object.
            If target Is Nothing Then Throw New ArgumentNullException(NameOf(target))

            _CommandId = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
            _SurfaceKind = surfaceKind
            _SourceName = If(sourceName, String.Empty)
            ' Release capability follows only from whether a callback was supplied; a lease
            ' without one can still be marked Released, but releasing does nothing to the surface.
            _CanRelease = releaseAction IsNot Nothing
            _WeakInvocationRoute = weakInvocationRoute
            _target = New WeakReference(target)
            _releaseAction = releaseAction
            ' Every lease starts Active, and Release is the only method here that changes the
            ' status.
            _status = DRAVOLIOCommandBindingLifecycleStatus.Active
        End Sub

        Friend ReadOnly Property CommandId As String
            Get
                Return _CommandId
            End Get
        End Property

        Friend ReadOnly Property SurfaceKind As DRAVOLIOCommandBindingSurfaceKind
            Get
                Return _SurfaceKind
            End Get
        End Property

        Friend ReadOnly Property SourceName As String
            Get
                Return _SourceName
            End Get
        End Property

        Friend ReadOnly Property CanRelease As Boolean
            Get
                Return _CanRelease
            End Get
        End Property

        Friend ReadOnly Property WeakInvocationRoute As Boolean
            Get
                Return _WeakInvocationRoute
            End Get
        End Property

        Friend ReadOnly Property Status As DRAVOLIOCommandBindingLifecycleStatus
            Get
                Return _status
            End Get
        End Property

        Friend ReadOnly Property IsActive As Boolean
            Get
                Return _status = DRAVOLIOCommandBindingLifecycleStatus.Active
            End Get
        End Property

        ''' <summary>
        ''' Returns True only for a lease that is still Active, has the requested surface kind, and
        ''' whose weakly held target is the very same instance passed in (reference equality, not
        ''' Equals); a collected target or any other status gives False.
        ''' </summary>
        Friend Function IsActiveForTarget(target As Object,
                                          requestedSurfaceKind As DRAVOLIOCommandBindingSurfaceKind) As Boolean
            If target Is Nothing OrElse Not IsActive OrElse SurfaceKind <> requestedSurfaceKind Then Return False

            Dim currentTarget = _target.Target
            Return currentTarget IsNot Nothing AndAlso ReferenceEquals(currentTarget, target)
        End Function

        Friend Function Release() As DRAVOLIOCommandBindingLifecycleStatus
            ' Once the status has left Active, further calls return the stored status without
            ' running the callback again.
            If _status <> DRAVOLIOCommandBindingLifecycleStatus.Active Then Return _status

            Dim currentTarget = _target.Target
            ' If the surface has already been collected, the callback is skipped and the lease is
            ' marked TargetUnavailable rather than Released, so the two outcomes stay distinct in
            ' records.
            If currentTarget Is Nothing Then
                _status = DRAVOLIOCommandBindingLifecycleStatus.TargetUnavailable
                Return _status
            End If

            If _releaseAction IsNot Nothing Then
                ' The callback runs before the status changes, so if it throws, the lease stays
                ' Active and a later Release runs the callback again.
                _releaseAction.Invoke(currentTarget)
            End If

            _status = DRAVOLIOCommandBindingLifecycleStatus.Released
            Return _status
        End Function

        ''' <summary>
        ''' Captures the status at this moment; call it after Release if the record should show
        ''' Released or TargetUnavailable.
        ''' </summary>
        Friend Function ToRecord() As DRAVOLIOCommandBindingLifecycleRecord
            Return New DRAVOLIOCommandBindingLifecycleRecord(CommandId,
                                                         SurfaceKind,
                                                         SourceName,
                                                         _status,
                                                         CanRelease,
                                                         WeakInvocationRoute)
        End Function

    End Class

    ''' <summary>
    ''' Read-only summary over a fixed set of lifecycle records; every count and flag is computed
    ''' from the stored array on each access.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandRegistryLifecycleSnapshot
        Private ReadOnly _records As DRAVOLIOCommandBindingLifecycleRecord()

        Friend Sub New(records As DRAVOLIOCommandBindingLifecycleRecord())
            ' A null argument becomes an empty set and null entries are dropped, so every lambda
            ' below can dereference records without checks.
            Dim safeRecords As DRAVOLIOCommandBindingLifecycleRecord() = If(records, New DRAVOLIOCommandBindingLifecycleRecord() {})
            _records = safeRecords.Where(Function(record) record IsNot Nothing).ToArray()
        End Sub

        Friend ReadOnly Property Records As DRAVOLIOCommandBindingLifecycleRecord()
            Get
                ' Returns a shallow copy, so callers can reorder or replace entries without
                ' altering the snapshot; the record objects themselves are shared.
                Return CType(_records.Clone(), DRAVOLIOCommandBindingLifecycleRecord())
            End Get
        End Property

        Friend ReadOnly Property RecordCount As Integer
            Get
                Return _records.Length
            End Get
        End Property

        Friend ReadOnly Property ActiveReleasableBindingCount As Integer
            Get
                ' Counts records that are on a releasable surface kind and still Active. A toolbar
                ' binding with a callback that has not been released counts here; once it is
                ' Released it moves to the next count instead.
                Return _records.Count(Function(record) record.IsReleasableSurface AndAlso
                                                        record.Status = DRAVOLIOCommandBindingLifecycleStatus.Active)
            End Get
        End Property

        Friend ReadOnly Property ReleasedReleasableBindingCount As Integer
            Get
                Return _records.Count(Function(record) record.IsReleasableSurface AndAlso
                                                        record.Status = DRAVOLIOCommandBindingLifecycleStatus.Released)
            End Get
        End Property

        Friend ReadOnly Property WeakInvocationRouteCount As Integer
            Get
                Return _records.Count(Function(record) record.WeakInvocationRoute)
            End Get
        End Property

        Friend ReadOnly Property HasWeakInvocationRoutes As Boolean
            Get
                ' The length check matters because All returns True for an empty sequence; without
                ' it, an empty snapshot would report weak routes.
                Return _records.Length > 0 AndAlso _records.All(Function(record) record.WeakInvocationRoute)
            End Get
        End Property

        Friend ReadOnly Property HasReleasableButtonAndToolbarBindings As Boolean
            Get
                ' Needs at least one Button record and at least one Toolbar record that can
                ' release; a CommandBar record satisfies neither.
                Return HasReleasableBinding(DRAVOLIOCommandBindingSurfaceKind.Button) AndAlso
                       HasReleasableBinding(DRAVOLIOCommandBindingSurfaceKind.Toolbar)
            End Get
        End Property

        Friend ReadOnly Property HasNoActiveReleasableBindings As Boolean
            Get
                ' Also True for an empty snapshot, since the count is then zero.
                Return ActiveReleasableBindingCount = 0
            End Get
        End Property

        Friend ReadOnly Property IsLifecycleHardened As Boolean
            Get
                ' False for an empty snapshot, because HasWeakInvocationRoutes is False then; a
                ' single record without a weak route also makes it False.
                Return HasWeakInvocationRoutes AndAlso HasReleasableButtonAndToolbarBindings
            End Get
        End Property

        Friend Function HasReleasableBinding(kind As DRAVOLIOCommandBindingSurfaceKind) As Boolean
            ' Checks only kind and CanRelease, not status, so a binding that has already been
            ' released still counts.
            Return _records.Any(Function(record) record.SurfaceKind = kind AndAlso record.CanRelease)
        End Function

    End Class

    ''' <summary>
    ''' Collects eight findings about the command palette surface; Status reduces them to one
    ''' outcome.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandPaletteReadinessManifest
        Private _HasPublicPaletteSurface As Boolean
        Private _RoutesThroughCommandRegistry As Boolean
        Private _HasCommandPaletteBindingKind As Boolean
        Private _HasApplicationGateway As Boolean
        Private _HasNoParallelCommandCatalog As Boolean
        Private _HasNoGlobalKeyboardHook As Boolean
        Private _HasNoPopupOrFloatDuplicate As Boolean
        Private _HasPublicApiEvidence As Boolean

        Friend Sub New(hasPublicPaletteSurface As Boolean,
                       routesThroughCommandRegistry As Boolean,
                       hasCommandPaletteBindingKind As Boolean,
                       hasApplicationGateway As Boolean,
                       hasNoParallelCommandCatalog As Boolean,
                       hasNoGlobalKeyboardHook As Boolean,
                       hasNoPopupOrFloatDuplicate As Boolean,
                       hasPublicApiEvidence As Boolean)
            _HasPublicPaletteSurface = hasPublicPaletteSurface
            _RoutesThroughCommandRegistry = routesThroughCommandRegistry
            _HasCommandPaletteBindingKind = hasCommandPaletteBindingKind
            _HasApplicationGateway = hasApplicationGateway
            _HasNoParallelCommandCatalog = hasNoParallelCommandCatalog
            _HasNoGlobalKeyboardHook = hasNoGlobalKeyboardHook
            _HasNoPopupOrFloatDuplicate = hasNoPopupOrFloatDuplicate
            _HasPublicApiEvidence = hasPublicApiEvidence
        End Sub

        Friend ReadOnly Property HasPublicPaletteSurface As Boolean
            Get
                Return _HasPublicPaletteSurface
            End Get
        End Property

        Friend ReadOnly Property RoutesThroughCommandRegistry As Boolean
            Get
                Return _RoutesThroughCommandRegistry
            End Get
        End Property

        Friend ReadOnly Property HasCommandPaletteBindingKind As Boolean
            Get
                Return _HasCommandPaletteBindingKind
            End Get
        End Property

        Friend ReadOnly Property HasApplicationGateway As Boolean
            Get
                Return _HasApplicationGateway
            End Get
        End Property

        Friend ReadOnly Property HasNoParallelCommandCatalog As Boolean
            Get
                Return _HasNoParallelCommandCatalog
            End Get
        End Property

        Friend ReadOnly Property HasNoGlobalKeyboardHook As Boolean
            Get
                Return _HasNoGlobalKeyboardHook
            End Get
        End Property

        Friend ReadOnly Property HasNoPopupOrFloatDuplicate As Boolean
            Get
                Return _HasNoPopupOrFloatDuplicate
            End Get
        End Property

        Friend ReadOnly Property HasPublicApiEvidence As Boolean
            Get
                Return _HasPublicApiEvidence
            End Get
        End Property

        Friend ReadOnly Property Status As DRAVOLIOCommandPaletteReadinessStatus
            Get
                ' Checks run in fixed priority: registry route, then public surface, then parallel
                ' catalogs, then API evidence. For example, with every flag True except
                ' HasPublicPaletteSurface and HasPublicApiEvidence, the result is
                ' MissingPublicSurface, and the missing evidence shows up only once the surface
                ' flag is True.
                If Not RoutesThroughCommandRegistry OrElse Not HasCommandPaletteBindingKind Then
                    Return DRAVOLIOCommandPaletteReadinessStatus.MissingRegistryRoute
                End If

                If Not HasPublicPaletteSurface OrElse Not HasApplicationGateway Then
                    Return DRAVOLIOCommandPaletteReadinessStatus.MissingPublicSurface
                End If

                ' Any one of the three "has no" flags being False is reported as
                ' ParallelCommandCatalogDetected, including a global keyboard hook or a popup or
                ' float duplicate.
                If Not HasNoParallelCommandCatalog OrElse
                   Not HasNoGlobalKeyboardHook OrElse
                   Not HasNoPopupOrFloatDuplicate Then
                    Return DRAVOLIOCommandPaletteReadinessStatus.ParallelCommandCatalogDetected
                End If

                If Not HasPublicApiEvidence Then
                    Return DRAVOLIOCommandPaletteReadinessStatus.IncompleteEvidence
                End If

                Return DRAVOLIOCommandPaletteReadinessStatus.Ready
            End Get
        End Property

        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOCommandPaletteReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' Sets all eight flags True, which passes every check, so Status is Ready.
        ''' </summary>
        Friend Shared Function CreateReady() As DRAVOLIOCommandPaletteReadinessManifest
            Return New DRAVOLIOCommandPaletteReadinessManifest(True,
                                                           True,
                                                           True,
                                                           True,
                                                           True,
                                                           True,
                                                           True,
                                                           True)
        End Function

    End Class

End Namespace
