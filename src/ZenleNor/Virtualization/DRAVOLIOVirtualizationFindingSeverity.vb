' Numbered Info 0, Warning 1 and Error 2, the same numbering as the render severities.
Namespace ZenleNor.Virtualization
    Friend Enum DRAVOLIOVirtualizationFindingSeverity
        Info
        Warning
        [Error]
    End Enum
End Namespace
