' Bundles the four progress parts for ProgressTheme. All four are structures, so no Nothing checks
' are needed, and each one is copied into its read-only property.
Namespace ZenleNor.Theming
Friend NotInheritable Class ProgressThemeRecipe
    Friend Sub New(metrics As DRAVOLIOProgressMetricsTheme,
                   track As DRAVOLIOProgressTrackTheme,
                   fill As DRAVOLIOProgressFillTheme,
                   text As DRAVOLIOProgressTextTheme)
        Me.Metrics = metrics
        Me.Track = track
        Me.Fill = fill
        Me.Text = text
    End Sub

    Friend ReadOnly Property Metrics As DRAVOLIOProgressMetricsTheme
    Friend ReadOnly Property Track As DRAVOLIOProgressTrackTheme
    Friend ReadOnly Property Fill As DRAVOLIOProgressFillTheme
    Friend ReadOnly Property Text As DRAVOLIOProgressTextTheme
End Class
End Namespace
