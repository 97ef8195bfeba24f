' Four extent strategies; the default value 0 is EstimatedFixedExtent.
Namespace ZenleNor.Virtualization
    Friend Enum DRAVOLIOVirtualizationExtentStrategy
        EstimatedFixedExtent
        EstimatedWithMeasuredOverrides
        HierarchicalVisibleProjection
        TileGridMeasuredCells
    End Enum
End Namespace
