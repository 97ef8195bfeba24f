Namespace ZenleNor.Layout
    ''' <summary>
    ''' يضمن أن القيم الرقمية للـ Layout صالحة وغير سالبة
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutSafeNumber

        Private Sub New()
        End Sub

        ''' <summary>
        ''' يعيد صفر للقيم غير الصالحة (NaN / Infinity) أو السالبة
        ''' </summary>
        Friend Shared Function NonNegative(value As Single) As Single
            ' NaN, both infinities and negative values all become 0, so callers can multiply the
            ' result without further checks.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
                Return 0.0F
            End If

            Return value
        End Function

    End Class

End Namespace
