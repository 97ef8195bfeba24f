' Scroll theme interface with four read-only parts: channel, cap, thumb and metrics. Advanced
' browsability hides it from default editor listings.
Imports System.ComponentModel

Namespace ZenleNor.Scroll.Theming

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASScrollTheme
        ReadOnly Property Channel As DRAVOLIOScrollChannelTheme
        ReadOnly Property Cap As DRAVOLIOScrollCapTheme
        ReadOnly Property Thumb As DRAVOLIOScrollThumbTheme
        ReadOnly Property Metrics As DRAVOLIOScrollMetricsTheme
    End Interface

End Namespace
