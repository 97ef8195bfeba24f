' Agenda view readiness: Ready 0, IncompleteEvidence 1, then five BlockedBy members numbered 2 to
' 6.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOAgendaViewReadinessStatus
    Ready = 0
    IncompleteEvidence
    BlockedByRecurrenceEngineLeak
    BlockedByReminderTransportLeak
    BlockedByExternalCalendarProviderLeak
    BlockedByBookingStorageLeak
    BlockedBySchedulerEngineLeak
End Enum

End Namespace
