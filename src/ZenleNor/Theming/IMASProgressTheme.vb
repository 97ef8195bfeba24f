' Splits a progress indicator's theme into four read-only groups, for metrics, track, fill and
' text, each supplied as its own theme object.
Imports System.ComponentModel

Namespace ZenleNor.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASProgressTheme
        ReadOnly Property Metrics As DRAVOLIOProgressMetricsTheme
        ReadOnly Property Track As DRAVOLIOProgressTrackTheme
        ReadOnly Property Fill As DRAVOLIOProgressFillTheme
        ReadOnly Property Text As DRAVOLIOProgressTextTheme
    End Interface
End Namespace
