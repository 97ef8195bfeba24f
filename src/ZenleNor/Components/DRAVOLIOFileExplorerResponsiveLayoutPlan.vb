' Builds a responsive profile from the theme context, the bounds and the size intent, and reduces
' it to one layout scale for the explorer. Create averages the profile's chrome, gap and content
' scales and caps the result at 0.66 when the profile is collapsed. The constructor then clamps it
' to 0.62–1.22 and replaces a null profile with one resolved from an empty context.
Imports System
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components

Friend NotInheritable Class DRAVOLIOFileExplorerResponsiveLayoutPlan

    ''' <summary>
    ''' The same thresholds are used by Create and by the null-profile fallback in the constructor,
    ''' so both profiles are resolved on one scale.
    ''' </summary>
    Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
        780.0F,
        520.0F,
        560.0F,
        360.0F,
        380.0F,
        240.0F,
        220.0F,
        140.0F)

    Private Sub New(ByVal profile As DRAVOLIOResponsiveLayoutProfile, ByVal layoutScale As Single)
        Dim safeProfile As DRAVOLIOResponsiveLayoutProfile = If(
            profile,
            DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                DRAVOLIOSizeLayoutIntegrationContext.Empty,
                SKSize.Empty,
                DRAVOLIOSize.Default,
                Thresholds))

        Me.ResponsiveProfile = safeProfile
        Me.LayoutScale = ClampScale(layoutScale, 0.62F, 1.22F)
    End Sub

    Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
    Friend ReadOnly Property LayoutScale As Single

    Friend Shared Function Create(
        ByVal ctx As JalriRexContext,
        ByVal boundsPx As SKRect,
        ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOFileExplorerResponsiveLayoutPlan

        Dim profile As DRAVOLIOResponsiveLayoutProfile =
            DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, boundsPx, sizeIntent, Thresholds)

        ' For example, scales of 1.0, 0.8 and 0.9 average to 0.9; a collapsed profile caps this at
        ' 0.66.
        Dim combinedScale As Single = (profile.ChromeScale + profile.GapScale + profile.ContentScale) / 3.0F
        If profile.IsCollapsed Then
            combinedScale = Math.Min(combinedScale, 0.66F)
        End If

        Return New DRAVOLIOFileExplorerResponsiveLayoutPlan(profile, combinedScale)
    End Function

    Private Shared Function ClampScale(
        ByVal value As Single,
        ByVal minValue As Single,
        ByVal maxValue As Single) As Single

        ' A non-finite or non-positive value means 1; other values are clamped to the given range.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
        Return Math.Max(minValue, Math.Min(maxValue, value))
    End Function

End Class

End Namespace
