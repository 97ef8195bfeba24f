' Public enum of three icon sizes; Small is 0, the default.
Namespace JalriRex.Values

    Public Enum DRAVOLIOListTreeIconSizeMode
        Small
        Medium
        Large
    End Enum

End Namespace
