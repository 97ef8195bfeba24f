' Holds the spacing, padding and bottom-margin tokens for form, settings and details sections, and
' turns them into DRAVOLIOLayoutThickness values through shared factories. Settings and details
' carry the same numbers, 12, 20 by 16 and 4, but as separate constants, so either can change
' alone. SafeSpacing and IsEmptyThickness apply the same rules as the page-level token class.
Namespace ZenleNor.Layout
Friend NotInheritable Class DRAVOLIOCompositionSectionSizeTokens

    ''' <summary>
    ''' FormSpacing here is 10, while DRAVOLIOCompositionPageSizeTokens.FormSpacing is 16. The two values
    ''' are independent.
    ''' </summary>
    Friend Const FormSpacing As Single = 10.0F
    Friend Const FormPaddingX As Single = 18.0F
    Friend Const FormPaddingY As Single = 14.0F
    Friend Const FormMarginBottom As Single = 2.0F

    Friend Const SettingsSpacing As Single = 12.0F
    Friend Const SettingsPaddingX As Single = 20.0F
    Friend Const SettingsPaddingY As Single = 16.0F
    Friend Const SettingsMarginBottom As Single = 4.0F

    Friend Const DetailsSpacing As Single = 12.0F
    Friend Const DetailsPaddingX As Single = 20.0F
    Friend Const DetailsPaddingY As Single = 16.0F
    Friend Const DetailsMarginBottom As Single = 4.0F

    ''' <summary>
    ''' The constructor is Private and the class is NotInheritable, so the class only holds
    ''' constants and shared functions.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Passes X first and Y second, so a form section gets 18 by 14. The settings and details
    ''' factories below use the same order with 20 by 16.
    ''' </summary>
    Friend Shared Function FormPadding() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return ZenleNor.Composition.DRAVOLIOLayoutThickness.Symmetric(FormPaddingX, FormPaddingY)
    End Function

    ''' <summary>
    ''' Sets only the bottom side: 2 here, and 4 for settings and details.
    ''' </summary>
    Friend Shared Function FormMargin() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return New ZenleNor.Composition.DRAVOLIOLayoutThickness(0, 0, 0, FormMarginBottom)
    End Function

    Friend Shared Function SettingsPadding() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return ZenleNor.Composition.DRAVOLIOLayoutThickness.Symmetric(SettingsPaddingX, SettingsPaddingY)
    End Function

    Friend Shared Function SettingsMargin() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return New ZenleNor.Composition.DRAVOLIOLayoutThickness(0, 0, 0, SettingsMarginBottom)
    End Function

    Friend Shared Function DetailsPadding() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return ZenleNor.Composition.DRAVOLIOLayoutThickness.Symmetric(DetailsPaddingX, DetailsPaddingY)
    End Function

    Friend Shared Function DetailsMargin() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return New ZenleNor.Composition.DRAVOLIOLayoutThickness(0, 0, 0, DetailsMarginBottom)
    End Function

    ''' <summary>
    ''' Applies the same clamp as the page-level SafeSpacing. NaN, infinities and negatives become
    ''' 0, so -5 gives 0 and 10 gives 10.
    ''' </summary>
    Friend Shared Function SafeSpacing(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
        Return value
    End Function

    ''' <summary>
    ''' Each side is compared with =, so a side of -0.0 still counts as 0.
    ''' </summary>
    Friend Shared Function IsEmptyThickness(value As ZenleNor.Composition.DRAVOLIOLayoutThickness) As Boolean
        Return value.Left = 0.0F AndAlso
               value.Top = 0.0F AndAlso
               value.Right = 0.0F AndAlso
               value.Bottom = 0.0F
    End Function

End Class
End Namespace
