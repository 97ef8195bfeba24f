' Public capability states. Supported is 0, so an unset status reads as Supported.
Option Strict On
Option Explicit On

Namespace ZenleNor.Output
Public Enum DRAVOLIOOutputCapabilityStatus
    Supported = 0
    Declared = 1
    NotAvailable = 2
End Enum
End Namespace
