' Three icon sizes, Small through Large; Small is 0 and therefore the default.
Namespace ZenleNor.Values
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Public Enum DRAVOLIOListTreeIconSizeMode
        [Small]
        [Medium]
        [Large]
    End Enum
End Namespace
