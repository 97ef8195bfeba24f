' Kinds of size and layout bypass, numbered 0 to 7; RawPopupAnchor is 0, the value an unset field
' holds.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOSizeLayoutBypassKind
    RawPopupAnchor = 0
    EmptyIntegrationContext = 1
    DirectLocalPlacement = 2
    ContentGeometryBypass = 3
    FloatAnchorBypass = 4
    ThemeProfileRefreshBypass = 5
    DirectSlotFactoryBypass = 6
    MeasurementCacheBypass = 7
End Enum
End Namespace
