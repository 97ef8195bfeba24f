' Holds the two thresholds of a comparison: how far a single channel may move before a pixel
' counts as different, and what fraction of different pixels still passes. The constructor clamps
' both, and Strict and DefaultTolerance build a new instance on each access.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Verification
    Friend NotInheritable Class DRAVOLIORenderDiffSettings
        Private _ChannelTolerance As Integer
        Private _MaxDifferentPixelRatio As Double

        ''' <summary>
        ''' Tolerance is clamped to 0–255 (300 becomes 255, −5 becomes 0); the ratio is only floored
        ''' at 0. With the default ratio 0, a single pixel over tolerance fails the comparison.
        ''' </summary>
        Friend Sub New(Optional channelTolerance As Integer = 2, Optional maxDifferentPixelRatio As Double = 0R)
            Me._ChannelTolerance = Math.Max(0, Math.Min(255, channelTolerance))
            Me._MaxDifferentPixelRatio = Math.Max(0R, maxDifferentPixelRatio)
        End Sub

        Friend ReadOnly Property ChannelTolerance() As Integer
            Get
                Return Me._ChannelTolerance
            End Get
        End Property

        Friend ReadOnly Property MaxDifferentPixelRatio() As Double
            Get
                Return Me._MaxDifferentPixelRatio
            End Get
        End Property

        Friend Shared ReadOnly Property Strict() As DRAVOLIORenderDiffSettings
            Get
                ' Zero tolerance and zero ratio: any channel change in any pixel fails.
                Return New DRAVOLIORenderDiffSettings(0, 0R)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultTolerance() As DRAVOLIORenderDiffSettings
            Get
                Return New DRAVOLIORenderDiffSettings(2, 0R)
            End Get
        End Property
    End Class
End Namespace
