' The virtualization axis; Vertical is 0 and the default.
Namespace ZenleNor.Virtualization
    Friend Enum DRAVOLIOVirtualizationAxis
        Vertical
        Horizontal
    End Enum
End Namespace
