' Derives a responsive profile and a single layout scale for the file picker from the theme
' context, the picker bounds and a size intent. Create averages the profile's chrome, gap and
' content scales and caps the result at 0.66 when collapsed. The private constructor then clamps
' it to 0.62–1.22 and stores both values as read-only properties.
Imports SkiaSharp
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Components

    ''' <summary>
    ''' Piano responsive locale del DRAVOLIO File Picker.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFilePickerResponsiveLayoutPlan

        ''' <summary>
        ''' Both resolver paths share these eight values: FromTheme in Create and FromLogicalSize in
        ''' the constructor fallback.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds = New DRAVOLIOResponsiveLayoutThresholds(
            720.0F,
            520.0F,
            520.0F,
            360.0F,
            360.0F,
            240.0F,
            220.0F,
            140.0F)

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile, layoutScale As Single)
            ' A Nothing profile is replaced by one resolved from an empty context and an empty
            ' size with the Default intent.
            ResponsiveProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            Me.LayoutScale = ClampScale(layoutScale, 0.62F, 1.22F)
        End Sub

        Friend Shared Function Create(ctx As JalriRexContext, boundsPx As SKRect, sizeIntent As DRAVOLIOSize) As DRAVOLIOFilePickerResponsiveLayoutPlan
            Dim profile As DRAVOLIOResponsiveLayoutProfile = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, boundsPx, sizeIntent, Thresholds)
            ' For example, 1.0, 0.9 and 0.8 average to 0.9, and collapsed this becomes 0.66. Three
            ' 0.5 values average to 0.5, which ClampScale then raises to 0.62.
            Dim scale As Single = (profile.ChromeScale + profile.GapScale + profile.ContentScale) / 3.0F
            If profile.IsCollapsed Then scale = Math.Min(scale, 0.66F)
            Return New DRAVOLIOFilePickerResponsiveLayoutPlan(profile, scale)
        End Function

        Private Shared Function ClampScale(value As Single, minValue As Single, maxValue As Single) As Single
            ' This follows the same rule as NormalizeScale in DRAVOLIOFilePickerLayoutBuilder:
            ' NaN, infinity and non-positive values become 1.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return Math.Max(minValue, Math.Min(maxValue, value))
        End Function

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property LayoutScale As Single

    End Class

End Namespace
