' Progress theme split into metrics, track, fill and text parts.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Theming
Public Interface IProgressTheme
    ReadOnly Property Metrics As ProgressMetricsTheme
    ReadOnly Property Track As ProgressTrackTheme
    ReadOnly Property Fill As ProgressFillTheme
    ReadOnly Property Text As ProgressTextTheme
End Interface
End Namespace
