' Holds the agenda view's shell-readiness evidence as one status plus one flag per check, fixed at
' construction. CreateDefault fills the flags from a hard-coded surface route and the policy's
' constant methods. It derives the status from them and builds the manifest. IsReady only compares
' the stored status with Ready.
Imports ZenleNor.Localization
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components

''' <summary>
''' Deterministic shell-readiness evidence holder.
''' </summary>
''' <remarks>
''' This manifest is intentionally shell-only. It does not instantiate any advanced calendar,
''' reminder, provider, booking, or scheduler carrier.
''' </remarks>
Friend NotInheritable Class DRAVOLIOAgendaViewReadinessManifest
    Friend ReadOnly Property Status As DRAVOLIOAgendaViewReadinessStatus
    Friend ReadOnly Property HasOfficialSurfaceRoute As Boolean
    Friend ReadOnly Property HasNoRecurrenceEnginePath As Boolean
    Friend ReadOnly Property HasNoReminderTransportPath As Boolean
    Friend ReadOnly Property HasNoExternalCalendarProviderPath As Boolean
    Friend ReadOnly Property HasNoBookingStoragePath As Boolean
    Friend ReadOnly Property HasNoSchedulerEnginePath As Boolean

    Friend Sub New(status As DRAVOLIOAgendaViewReadinessStatus,
                   hasOfficialSurfaceRoute As Boolean,
                   hasNoRecurrenceEnginePath As Boolean,
                   hasNoReminderTransportPath As Boolean,
                   hasNoExternalCalendarProviderPath As Boolean,
                   hasNoBookingStoragePath As Boolean,
                   hasNoSchedulerEnginePath As Boolean)
        Me.Status = status
        Me.HasOfficialSurfaceRoute = hasOfficialSurfaceRoute
        Me.HasNoRecurrenceEnginePath = hasNoRecurrenceEnginePath
        Me.HasNoReminderTransportPath = hasNoReminderTransportPath
        Me.HasNoExternalCalendarProviderPath = hasNoExternalCalendarProviderPath
        Me.HasNoBookingStoragePath = hasNoBookingStoragePath
        Me.HasNoSchedulerEnginePath = hasNoSchedulerEnginePath
    End Sub

    ''' <summary>
    ''' Any Blocked or IncompleteEvidence status reads as not ready.
    ''' </summary>
    Friend ReadOnly Property IsReady As Boolean
        Get
            Return Me.Status = DRAVOLIOAgendaViewReadinessStatus.Ready
        End Get
    End Property

    ''' <summary>
    ''' The checks run in a fixed order, and each failure overwrites the status, so the last failing
    ''' check wins. A missing surface route together with a scheduler engine leak gives
    ''' BlockedBySchedulerEngineLeak. With the policy flags as shown, the result is Ready.
    ''' </summary>
    Friend Shared Function CreateDefault() As DRAVOLIOAgendaViewReadinessManifest
        ' This is fixed to True, so CreateDefault never yields IncompleteEvidence.
        Dim officialSurfaceRoute As Boolean = True
        Dim noRecurrenceEngine As Boolean = DRAVOLIOAgendaViewPolicy.HasNoRecurrenceEnginePath()
        Dim noReminderTransport As Boolean = DRAVOLIOAgendaViewPolicy.HasNoReminderTransportPath()
        Dim noExternalCalendarProvider As Boolean = DRAVOLIOAgendaViewPolicy.HasNoExternalCalendarProviderPath()
        Dim noBookingStorage As Boolean = DRAVOLIOAgendaViewPolicy.HasNoBookingStoragePath()
        Dim noSchedulerEngine As Boolean = DRAVOLIOAgendaViewPolicy.HasNoSchedulerEnginePath()
        Dim resolvedStatus As DRAVOLIOAgendaViewReadinessStatus = DRAVOLIOAgendaViewReadinessStatus.Ready
        If Not officialSurfaceRoute Then
            resolvedStatus = DRAVOLIOAgendaViewReadinessStatus.IncompleteEvidence
        End If
        If Not noRecurrenceEngine Then
            resolvedStatus = DRAVOLIOAgendaViewReadinessStatus.BlockedByRecurrenceEngineLeak
        End If
        If Not noReminderTransport Then
            resolvedStatus = DRAVOLIOAgendaViewReadinessStatus.BlockedByReminderTransportLeak
        End If
        If Not noExternalCalendarProvider Then
            resolvedStatus = DRAVOLIOAgendaViewReadinessStatus.BlockedByExternalCalendarProviderLeak
        End If
        If Not noBookingStorage Then
            resolvedStatus = DRAVOLIOAgendaViewReadinessStatus.BlockedByBookingStorageLeak
        End If
        If Not noSchedulerEngine Then
            resolvedStatus = DRAVOLIOAgendaViewReadinessStatus.BlockedBySchedulerEngineLeak
        End If
        Return New DRAVOLIOAgendaViewReadinessManifest(
            resolvedStatus,
            officialSurfaceRoute,
            noRecurrenceEngine,
            noReminderTransport,
            noExternalCalendarProvider,
            noBookingStorage,
            noSchedulerEngine)
    End Function
End Class

End Namespace
