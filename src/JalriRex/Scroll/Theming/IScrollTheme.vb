' Theme contract for scrolling, split into channel, cap, thumb and metrics parts, each its own
' theme type.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Scroll.Theming
Public Interface IScrollTheme
    ReadOnly Property Channel As ScrollChannelTheme
    ReadOnly Property Cap As ScrollCapTheme
    ReadOnly Property Thumb As ScrollThumbTheme
    ReadOnly Property Metrics As ScrollMetricsTheme
End Interface
End Namespace
