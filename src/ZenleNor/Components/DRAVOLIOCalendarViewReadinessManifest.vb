' Holds an immutable snapshot of a calendar view's readiness: a name, a status and nine flags
' fixed at construction. CreateDefault builds the usual snapshot by reading three flags from
' DRAVOLIOCalendarViewPolicy, deriving the status from them and hardcoding the six route flags to
' True; IsReady then accepts either of two ready statuses.
Namespace ZenleNor.Components
Friend NotInheritable Class DRAVOLIOCalendarViewReadinessManifest
    Friend Sub New(name As String, status As DRAVOLIOCalendarViewReadinessStatus, hasArchitectureContract As Boolean, hasApplicationGateway As Boolean, hasThemeSurfaceRoute As Boolean, hasSizeLayoutRoute As Boolean, hasCultureWeekStartRoute As Boolean, hasRtlRoute As Boolean, hasNoAgendaStorePath As Boolean, hasNoSchedulerEnginePath As Boolean, hasNoExternalCalendarProviderPath As Boolean)
        ' A null name is stored as empty, so Name is never Nothing.
        Me.Name = If(name, String.Empty)
        Me.Status = status
        Me.HasArchitectureContract = hasArchitectureContract
        Me.HasApplicationGateway = hasApplicationGateway
        Me.HasThemeSurfaceRoute = hasThemeSurfaceRoute
        Me.HasSizeLayoutRoute = hasSizeLayoutRoute
        Me.HasCultureWeekStartRoute = hasCultureWeekStartRoute
        Me.HasRtlRoute = hasRtlRoute
        Me.HasNoAgendaStorePath = hasNoAgendaStorePath
        Me.HasNoSchedulerEnginePath = hasNoSchedulerEnginePath
        Me.HasNoExternalCalendarProviderPath = hasNoExternalCalendarProviderPath
    End Sub

    Friend ReadOnly Property Name As String
    Friend ReadOnly Property Status As DRAVOLIOCalendarViewReadinessStatus
    Friend ReadOnly Property HasArchitectureContract As Boolean
    Friend ReadOnly Property HasApplicationGateway As Boolean
    Friend ReadOnly Property HasThemeSurfaceRoute As Boolean
    Friend ReadOnly Property HasSizeLayoutRoute As Boolean
    Friend ReadOnly Property HasCultureWeekStartRoute As Boolean
    Friend ReadOnly Property HasRtlRoute As Boolean
    Friend ReadOnly Property HasNoAgendaStorePath As Boolean
    Friend ReadOnly Property HasNoSchedulerEnginePath As Boolean
    Friend ReadOnly Property HasNoExternalCalendarProviderPath As Boolean

    Friend ReadOnly Property IsReady As Boolean
        Get
            ' Both Ready and ReadyWithAgendaBoundary count as ready; every other status does not.
            Return Status = DRAVOLIOCalendarViewReadinessStatus.Ready OrElse Status = DRAVOLIOCalendarViewReadinessStatus.ReadyWithAgendaBoundary
        End Get
    End Property

    Friend Shared Function CreateDefault() As DRAVOLIOCalendarViewReadinessManifest
        Dim noAgendaStore = DRAVOLIOCalendarViewPolicy.HasNoAgendaStorePath()
        Dim noSchedulerEngine = DRAVOLIOCalendarViewPolicy.HasNoSchedulerEnginePath()
        Dim noExternalProvider = DRAVOLIOCalendarViewPolicy.HasNoExternalCalendarProviderPath()
        Dim readinessStatus = DRAVOLIOCalendarViewReadinessStatus.Ready

        ' Checks run in order, so when both the scheduler and external provider flags are False,
        ' the external-provider block overwrites the scheduler block.
        If Not noSchedulerEngine Then readinessStatus = DRAVOLIOCalendarViewReadinessStatus.BlockedBySchedulerEngine
        If Not noExternalProvider Then readinessStatus = DRAVOLIOCalendarViewReadinessStatus.BlockedByExternalProvider
        ' The agenda boundary only upgrades a plain Ready and never hides a block; with the
        ' policy's current constants all three flags are True, so the status resolves to
        ' ReadyWithAgendaBoundary and IsReady is True.
        If noAgendaStore AndAlso readinessStatus = DRAVOLIOCalendarViewReadinessStatus.Ready Then readinessStatus = DRAVOLIOCalendarViewReadinessStatus.ReadyWithAgendaBoundary

        Return New DRAVOLIOCalendarViewReadinessManifest("DRAVOLIOCalendarView", readinessStatus, True, True, True, True, True, True, noAgendaStore, noSchedulerEngine, noExternalProvider)
    End Function
End Class
End Namespace
