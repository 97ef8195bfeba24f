' Holds how a float is shown and hidden: placement, open and close transitions, duration in
' milliseconds, easing, and optional background dimming.
Namespace JalriRex.FloatRuntime
    Friend NotInheritable Class DRAVOLIOFloatPresentation
        Public Property Placement As DRAVOLIOFloatPlacement = DRAVOLIOFloatPlacement.Center
        Public Property Transition As DRAVOLIOFloatTransitionKind = DRAVOLIOFloatTransitionKind.Fade
        ''' <summary>
        ''' Defaults to 180 milliseconds. There is no range check, so zero or negative values pass
        ''' through.
        ''' </summary>
        Public Property DurationMs As Integer = 180
        Public Property Easing As DRAVOLIOFloatEasing = DRAVOLIOFloatEasing.Standard
        Public Property DimBackground As Boolean = False
        Public Property DimOpacity As Single = 0.32F
        Public Property CloseTransition As DRAVOLIOFloatTransitionKind = DRAVOLIOFloatTransitionKind.Fade

        ''' <summary>
        ''' All of these members are value types, so the copy shares nothing with the original.
        ''' </summary>
        Public Function Clone() As DRAVOLIOFloatPresentation
            Return New DRAVOLIOFloatPresentation() With {
                .Placement = Placement,
                .Transition = Transition,
                .DurationMs = DurationMs,
                .Easing = Easing,
                .DimBackground = DimBackground,
                .DimOpacity = DimOpacity,
                .CloseTransition = CloseTransition
            }
        End Function
    End Class
End Namespace
