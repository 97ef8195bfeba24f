' Four virtualization alignments; Start is 0 and the default.
Namespace ZenleNor.Virtualization
    Friend Enum DRAVOLIOVirtualizationAlignment
        Start
        Center
        [End]
        Nearest
    End Enum
End Namespace
