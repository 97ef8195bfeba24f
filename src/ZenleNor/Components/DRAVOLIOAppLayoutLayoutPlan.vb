' Turns a theme context, pixel bounds and a size intent into an immutable plan for drawing the app
' layout. The plan holds a responsive profile, a metric DPI, outer padding in pixels, a mode label
' and which of the navigation, details and status bar to show. Create resolves the profile against
' the shared Thresholds, derives scaled values through ClampScale, and hands them to the private
' constructor, which guards them again. A requested panel can only be hidden by the profile, never
' forced on.
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOAppLayoutLayoutPlan

        ''' <summary>
        ''' This one threshold set serves both Create and the constructor's fallback profile, so
        ''' both resolve against the same breakpoints.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            AppLayoutTokens.WideBreakpointDip,
            520.0F,
            AppLayoutTokens.MediumBreakpointDip,
            320.0F,
            540.0F,
            210.0F,
            260.0F,
            120.0F)

        ''' <summary>
        ''' The constructor is private, so plans come only from Create, and every property is fixed
        ''' here.
        ''' </summary>
        Private Sub New(
            profile As DRAVOLIOResponsiveLayoutProfile,
            metricDpi As Single,
            paddingPx As Single,
            modeText As String,
            showNavigation As Boolean,
            showDetails As Boolean,
            showStatusBar As Boolean)

            ' The two-argument If builds a fallback profile only when profile is Nothing. It uses
            ' an empty context, an empty size and the default size intent, so PixelDpi and
            ' ResponsiveProfile always read a real profile.
            Dim effectiveProfile As DRAVOLIOResponsiveLayoutProfile = If(
                profile,
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SkiaSharp.SKSize.Empty, DRAVOLIOSize.Default, Thresholds))

            _ResponsiveProfile = effectiveProfile
            _PixelDpi = effectiveProfile.DpiScale
            ' These floors keep a zero or negative DPI or padding from reaching layout. The DPI
            ' floor is 0.25 and the padding floor is 0.
            _MetricDpi = Math.Max(0.25F, metricDpi)
            _PaddingPx = Math.Max(0.0F, paddingPx)
            ' A blank mode label falls back to "Compact", the same label Create gives the smallest
            ' layouts.
            _ModeText = If(String.IsNullOrWhiteSpace(modeText), "Compact", modeText)
            _ShowNavigation = showNavigation
            _ShowDetails = showDetails
            _ShowStatusBar = showStatusBar

        End Sub

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile

        Friend ReadOnly Property PixelDpi As Single

        Friend ReadOnly Property MetricDpi As Single

        Friend ReadOnly Property PaddingPx As Single

        Friend ReadOnly Property ModeText As String

        Friend ReadOnly Property ShowNavigation As Boolean

        Friend ReadOnly Property ShowDetails As Boolean

        Friend ReadOnly Property ShowStatusBar As Boolean

        Friend Shared Function Create(
            ctx As JalriRexContext,
            boundsPx As SkiaSharp.SKRect,
            sizeIntent As DRAVOLIOSize,
            requestedNavigation As Boolean,
            requestedDetails As Boolean,
            requestedStatusBar As Boolean) As DRAVOLIOAppLayoutLayoutPlan

            Dim profile As DRAVOLIOResponsiveLayoutProfile = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, boundsPx, sizeIntent, Thresholds)
            ' For example, DpiScale 1.5 with ContentScale 2.0 clamps the scale to 1.24, giving a
            ' metric DPI of 1.5 × 1.24 = 1.86.
            Dim metricDpi As Single = profile.DpiScale * ClampScale(profile.ContentScale, 0.66F, 1.24F)
            Dim paddingScale As Single = ClampScale(profile.ChromeScale, 0.62F, 1.22F)
            ' For example, DpiScale 2 with ChromeScale 0.5 clamps the scale to 0.62, so padding is
            ' 18 × 2 × 0.62 = 22.32 px. A collapsed profile then cuts this to min(22.32, 8) = 8.
            Dim paddingPx As Single = AppLayoutTokens.PaddingDip * profile.DpiScale * paddingScale
            If profile.IsCollapsed Then paddingPx = Math.Min(paddingPx, 4.0F * profile.DpiScale)

            ' The profile's available width in DIP is preferred. When it is not positive, the
            ' width is converted from pixel bounds instead: 1600 px at DpiScale 2 gives 800 DIP,
            ' which is "Balanced".
            Dim logicalWidth As Single = If(profile.AvailableSizeDip.Width > 0.0F,
                                            profile.AvailableSizeDip.Width,
                                            boundsPx.Width / Math.Max(0.25F, profile.DpiScale))

            Dim modeText As String
            ' Collapsed and Minimal profiles force "Compact" at any width. Otherwise the ladder
            ' repeats DRAVOLIOAppLayoutPolicy.ResolveMode, so the two labels agree only while both
            ' read the same tokens.
            If profile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed OrElse profile.Mode = DRAVOLIOResponsiveLayoutMode.Minimal Then
                modeText = "Compact"
            ElseIf logicalWidth < AppLayoutTokens.MediumBreakpointDip Then
                modeText = "Compact"
            ElseIf logicalWidth < AppLayoutTokens.WideBreakpointDip Then
                modeText = "Balanced"
            Else
                modeText = "Wide"
            End If

            ' Each panel flag is the caller's request ANDed with a profile level. Navigation hides
            ' only when collapsed, details at compact or smaller, and the status bar at minimal or
            ' smaller.
            Dim showNavigation As Boolean = requestedNavigation AndAlso Not profile.IsCollapsed
            Dim showDetails As Boolean = requestedDetails AndAlso Not profile.IsCompactOrSmaller
            Dim showStatusBar As Boolean = requestedStatusBar AndAlso Not profile.IsMinimalOrSmaller

            Return New DRAVOLIOAppLayoutLayoutPlan(profile, metricDpi, paddingPx, modeText, showNavigation, showDetails, showStatusBar)

        End Function

        ''' <summary>
        ''' NaN, infinite, zero or negative scales become a neutral 1.0. Any other value is clamped,
        ''' so 1.5 with the range 0.66–1.24 becomes 1.24.
        ''' </summary>
        Private Shared Function ClampScale(value As Single, minValue As Single, maxValue As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return Math.Max(minValue, Math.Min(maxValue, value))
        End Function

    End Class

End Namespace
