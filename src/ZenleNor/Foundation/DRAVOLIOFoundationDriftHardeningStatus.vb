' Drift hardening outcome: Closed at 0, four drift kinds from 1 to 4, and Incomplete at 5.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Foundation
Friend Enum DRAVOLIOFoundationDriftHardeningStatus
    Closed = 0
    PublicApiDrift = 1
    ExceptionAuditDrift = 2
    DocumentationDrift = 3
    GateDrift = 4
    Incomplete = 5
End Enum
End Namespace
