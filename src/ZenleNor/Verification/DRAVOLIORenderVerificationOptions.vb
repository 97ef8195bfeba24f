' Pairs a baseline mode with the diff settings for a run, defaulting to CompareOnly and
' DefaultTolerance when they are not given.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Verification
    Friend NotInheritable Class DRAVOLIORenderVerificationOptions
        Private _BaselineMode As DRAVOLIORenderBaselineMode
        Private _DiffSettings As DRAVOLIORenderDiffSettings

        Friend Sub New(Optional baselineMode As DRAVOLIORenderBaselineMode = DRAVOLIORenderBaselineMode.CompareOnly,
                       Optional diffSettings As DRAVOLIORenderDiffSettings = Nothing)
            Me._BaselineMode = baselineMode
            ' A Nothing argument becomes a fresh DefaultTolerance (tolerance 2, ratio 0), so
            ' DiffSettings never returns Nothing.
            Me._DiffSettings = If(diffSettings, DRAVOLIORenderDiffSettings.DefaultTolerance)
        End Sub

        Friend ReadOnly Property BaselineMode() As DRAVOLIORenderBaselineMode
            Get
                Return Me._BaselineMode
            End Get
        End Property

        Friend ReadOnly Property DiffSettings() As DRAVOLIORenderDiffSettings
            Get
                Return Me._DiffSettings
            End Get
        End Property
    End Class
End Namespace
