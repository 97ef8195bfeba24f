' Complete and Incomplete are aliases of Migrated and PendingMigration, so RuntimeOwned matches
' neither. The surface enum is a bit set; for example, IntrinsicSize Or FloatSurface is 5.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOSizeLayoutMigrationAuditStatus
    Migrated = 0
    RuntimeOwned = 1
    PendingMigration = 2
    Complete = Migrated
    Incomplete = PendingMigration
End Enum

<Flags()>
Friend Enum DRAVOLIOSizeLayoutMigrationAuditSurface
    None = 0
    IntrinsicSize = 1
    ScrollContent = 2
    FloatSurface = 4
    SurfaceLayout = 8
    CompositionLayoutParticipant = 16
End Enum
End Namespace
