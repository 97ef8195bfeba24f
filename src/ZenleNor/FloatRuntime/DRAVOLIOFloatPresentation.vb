' Holds how a Float instance is shown: placement, open and close transitions, duration, easing,
' transition origin and an optional dimmed backdrop. Clone copies all eight settings into a new
' instance.
Namespace ZenleNor.FloatRuntime

    ''' <summary>
    '''     Mô tả định vị, hiệu ứng và nền phía sau của một Float instance.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatPresentation

        Friend Property Placement As DRAVOLIOFloatPlacement = DRAVOLIOFloatPlacement.Center
        Friend Property Transition As DRAVOLIOFloatTransitionKind = DRAVOLIOFloatTransitionKind.Fade
        ''' <summary>
        ''' The duration is in milliseconds, defaults to 180 and is not range-checked here.
        ''' </summary>
        Friend Property DurationMs As Integer = 180
        Friend Property Easing As DRAVOLIOFloatEasing = DRAVOLIOFloatEasing.Standard
        Friend Property DimBackground As Boolean = False
        ''' <summary>
        ''' The opacity is stored whether or not DimBackground is set. Its default is 0.32.
        ''' </summary>
        Friend Property DimOpacity As Single = 0.32F
        Friend Property CloseTransition As DRAVOLIOFloatTransitionKind = DRAVOLIOFloatTransitionKind.Fade
        Friend Property TransitionOrigin As DRAVOLIOFloatTransitionOriginKind = DRAVOLIOFloatTransitionOriginKind.Auto

        Friend Function Clone() As DRAVOLIOFloatPresentation
            Return New DRAVOLIOFloatPresentation() With {
                .Placement = Placement,
                .Transition = Transition,
                .DurationMs = DurationMs,
                .Easing = Easing,
                .DimBackground = DimBackground,
                .DimOpacity = DimOpacity,
                .CloseTransition = CloseTransition,
                .TransitionOrigin = TransitionOrigin
            }
        End Function

    End Class

End Namespace
