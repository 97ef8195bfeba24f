' None is 0 and the default; SingleItem and Multiple follow it.
Namespace ZenleNor.Virtualization
    Friend Enum DRAVOLIOVirtualizationSelectionMode
        None
        SingleItem
        Multiple
    End Enum
End Namespace
