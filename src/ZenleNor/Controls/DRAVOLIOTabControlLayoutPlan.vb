' Builds the responsive layout inputs for the tab control from the theme context, the available
' pixel bounds and the size intent. A shared threshold set goes to the responsive resolver. The
' resulting profile yields two scales: Dpi, the plain DPI scale, and MetricDpi, that scale
' multiplied by a bounded content scale. Instances come only from Create, since the constructor is
' private.
Option Strict On
Option Explicit On

Imports System
Imports SkiaSharp
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Controls
    ''' <summary>Internal tab control DPI input.</summary>
    Friend NotInheritable Class DRAVOLIOTabControlLayoutPlan
        ''' <summary>
        ''' One threshold set is shared by every plan and by the fallback profile, so both resolve
        ''' against the same values.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New ZenleNor.Layout.DRAVOLIOResponsiveLayoutThresholds(
            360.0F,
            40.0F,
            260.0F,
            34.0F,
            180.0F,
            27.0F,
            96.0F,
            18.0F)

        Friend ReadOnly Property ResponsiveProfile As ZenleNor.Layout.DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property MetricDpi As Single

        Private Sub New(profile As ZenleNor.Layout.DRAVOLIOResponsiveLayoutProfile)
            ' A null profile is replaced by one resolved from an empty integration context, an
            ' empty size and the default size intent.
            Dim resolvedProfile As ZenleNor.Layout.DRAVOLIOResponsiveLayoutProfile = If(profile, ZenleNor.Layout.DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(ZenleNor.Layout.DRAVOLIOSizeLayoutIntegrationContext.Empty, SkiaSharp.SKSize.Empty, ZenleNor.Layout.DRAVOLIOSize.[Default], Thresholds))
            Me.ResponsiveProfile = resolvedProfile
            Me.Dpi = resolvedProfile.DpiScale
            ' The content scale is bounded to 0.66 to 1.24. DpiScale 1.5 with ContentScale 1.5
            ' gives MetricDpi 1.86, and with ContentScale 0 the fallback of 1 gives 1.5.
            Me.MetricDpi = resolvedProfile.DpiScale * Clamp(resolvedProfile.ContentScale, 0.66F, 1.24F)
        End Sub

        Friend Shared Function Create(ctx As ZenleNor.Theming.JalriRexContext, availableBoundsPx As SkiaSharp.SKRect, sizeIntent As ZenleNor.Layout.DRAVOLIOSize) As DRAVOLIOTabControlLayoutPlan
            Dim profile As ZenleNor.Layout.DRAVOLIOResponsiveLayoutProfile = ZenleNor.Layout.DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds)
            Return New DRAVOLIOTabControlLayoutPlan(profile)
        End Function

        Private Shared Function Clamp(value As Single, minValue As Single, maxValue As Single) As Single
            ' NaN, infinite and non-positive inputs map to 1, which lies inside the range used
            ' here, before the minimum and maximum limits apply.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            If value < minValue Then Return minValue
            If value > maxValue Then Return maxValue
            Return value
        End Function

    End Class
End Namespace
