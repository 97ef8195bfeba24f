Namespace JalriRex.Values
    ''' <summary>
    ''' NotInheritable plus the private constructor leave this class only as a holder of Const
    ''' values, which the compiler copies into each place that uses them.
    ''' </summary>
    Friend NotInheritable Class ButtonTokens
        Friend Const TextBaselineNudge As Single = -0.15F
        Friend Const IconCenterNudgeY As Single = -0.1F
        Friend Const PaddingX As Single = 16.0F
        Friend Const IconSize As Single = 17.0F
        Friend Const IconGap As Single = 9.0F

        ''' <summary>
        ''' Constants only; the private constructor prevents instances.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class
End Namespace
