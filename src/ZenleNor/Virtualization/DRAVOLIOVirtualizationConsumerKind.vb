' Seven kinds of control that consume virtualization, from linear text lists to file explorer
' surfaces.
Namespace ZenleNor.Virtualization
    Friend Enum DRAVOLIOVirtualizationConsumerKind
        LinearTextList
        MultiModeItemList
        TabularDataGrid
        HierarchicalTree
        TileSurface
        PopupList
        FileExplorerSurface
    End Enum
End Namespace
