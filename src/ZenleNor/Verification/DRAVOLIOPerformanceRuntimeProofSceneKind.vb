' Ten scenes for runtime performance proof, from tile box selection through motion transition;
' TileBoxSelection is 0 and the default.
Namespace ZenleNor.Verification
    Friend Enum DRAVOLIOPerformanceRuntimeProofSceneKind
        TileBoxSelection
        TileBoxScroll
        DropDownOpen
        ComboBoxScroll
        DataGridScroll
        TextInputTyping
        FileExplorerLoad
        VirtualizationJump
        TopBarMenuMorph
        MotionTransition
    End Enum
End Namespace
