' Converts linear progress into eased progress, clamping the input to 0 to 1 first, so every curve
' runs from 0 to 1.
Namespace ZenleNor.Motion
Friend NotInheritable Class DRAVOLIOMotionEasingEvaluator
    Private Sub New()
    End Sub
    Friend Shared Function Evaluate(easing As DRAVOLIOMotionEasing, progress As Single) As Single
        Dim clamped As Single = Clamp01(progress)
        ' Worked values at progress 0.5: Decelerate gives 1 − 0.125 = 0.875 and Accelerate gives
        ' 0.125. Emphasized gives 0.0625 at 0.25 and 1 − 0.125 / 2 = 0.9375 at 0.75.
        Select Case easing
            Case DRAVOLIOMotionEasing.Linear
                Return clamped
            Case DRAVOLIOMotionEasing.Decelerate
                Return 1.0F - CSng(Math.Pow(1.0F - clamped, 3))
            Case DRAVOLIOMotionEasing.Accelerate
                Return clamped * clamped * clamped
            Case DRAVOLIOMotionEasing.Emphasized
                If clamped < 0.5F Then
                    Return 4.0F * clamped * clamped * clamped
                End If

                Dim inverted As Single = -2.0F * clamped + 2.0F
                Return 1.0F - inverted * inverted * inverted / 2.0F
            ' Any easing not listed above, including Standard, uses the smoothstep curve. At 0.25
            ' that gives 0.0625 × 2.5 = 0.15625.
            Case Else
                Return clamped * clamped * (3.0F - 2.0F * clamped)
        End Select
    End Function
    Friend Shared Function Clamp01(value As Single) As Single
        ' NaN and infinities map to 0 rather than propagating into the easing math.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
        If value < 0.0F Then Return 0.0F
        If value > 1.0F Then Return 1.0F
        Return value
    End Function
End Class
End Namespace
