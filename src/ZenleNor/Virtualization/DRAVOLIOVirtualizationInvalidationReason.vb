' Thirteen reasons a virtualization layout can be invalidated; None is 0, so the default value
' means no reason.
Namespace ZenleNor.Virtualization
    Friend Enum DRAVOLIOVirtualizationInvalidationReason
        None
        ItemCollectionChanged
        ItemExtentChanged
        ViewportChanged
        ThemeChanged
        DensityChanged
        FontChanged
        DpiChanged
        TemplateChanged
        LocalizationChanged
        ManualReset
        RtlChanged
        ControlSizeChanged
    End Enum
End Namespace
