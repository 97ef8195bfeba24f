' Converts a responsive layout profile into pixel metrics and visibility flags for a stepper:
' circle size, text gap and width, vertical step height, connector stroke and edge insets. Each
' metric multiplies a stepper token by the profile's DPI scale and a clamped content, chrome or
' gap scale, and most also have a DPI-scaled floor. The two factories only differ in how the
' profile is resolved: from a theme context with pixel bounds, or from a logical size in DIP with
' a default integration context. The constructor is private, so every instance comes from a
' factory and is immutable afterwards.
Option Strict On
Option Explicit On

Imports SkiaSharp

Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Controls
    Friend NotInheritable Class DRAVOLIOStepperLayoutPlan

        ''' <summary>
        ''' One set of thresholds is shared by both factories and by the constructor's null-profile
        ''' fallback, so every plan uses the same breakpoints.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(420.0F, 86.0F, 310.0F, 70.0F, 210.0F, 54.0F, 116.0F, 32.0F)

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile)
            ' A null profile falls back to one resolved from an empty context and an empty size,
            ' so the constructor never dereferences Nothing.
            Dim currentProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            ' The scales are bounded so an extreme profile cannot shrink or grow the metrics past
            ' these limits; a scale of 2.0 becomes 1.25 and 0.3 becomes 0.64.
            Dim contentScale As Single = Clamp(currentProfile.ContentScale, 0.64F, 1.25F)
            Dim chromeScale As Single = Clamp(currentProfile.ChromeScale, 0.64F, 1.25F)
            Dim gapScale As Single = Clamp(currentProfile.GapScale, 0.5F, 1.2F)

            Me.ResponsiveProfile = currentProfile
            Me.Dpi = currentProfile.DpiScale
            ' The larger of the two values wins, so at DPI 1.0 the circle is never narrower than
            ' 14 px even with the smallest content scale.
            Me.CircleDiameterPx = Math.Max(14.0F * currentProfile.DpiScale, Values.StepperTokens.StepCircleDiameterDip * currentProfile.DpiScale * contentScale)
            Me.RadiusPx = Me.CircleDiameterPx * 0.5F
            Me.TextGapPx = Values.StepperTokens.StepTextGapDip * currentProfile.DpiScale * gapScale
            Me.TextMaxWidthPx = Math.Max(56.0F * currentProfile.DpiScale, Values.StepperTokens.StepTextMaxWidthDip * currentProfile.DpiScale * contentScale)
            ' The step height always leaves at least 8 DIP (scaled by DPI) beyond the circle
            ' diameter, so a small chrome scale cannot make steps overlap their circles.
            Me.VerticalStepHeightPx = Math.Max(Me.CircleDiameterPx + (8.0F * currentProfile.DpiScale), Values.StepperTokens.StepperVerticalStepHeightDip * currentProfile.DpiScale * chromeScale)
            ' The stroke never drops below one device pixel, so connectors stay visible at low DPI
            ' or chrome scale.
            Me.ConnectorStrokePx = Math.Max(1.0F, Values.StepperTokens.StepConnectorStrokeDip * currentProfile.DpiScale * chromeScale)
            Me.HorizontalEdgeInsetPx = Math.Max(3.0F * currentProfile.DpiScale, 6.0F * currentProfile.DpiScale * gapScale)
            Me.VerticalEdgeInsetPx = Math.Max(3.0F * currentProfile.DpiScale, 8.0F * currentProfile.DpiScale * gapScale)
            ' Descriptions need a roomier mode than labels: compact hides only descriptions, while
            ' collapsed hides both.
            Me.ShowDescriptions = Not currentProfile.IsCompactOrSmaller
            Me.ShowLabels = Not currentProfile.IsCollapsed
            Me.IsCollapsed = currentProfile.IsCollapsed
        End Sub

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property CircleDiameterPx As Single
        Friend ReadOnly Property RadiusPx As Single
        Friend ReadOnly Property TextGapPx As Single
        Friend ReadOnly Property TextMaxWidthPx As Single
        Friend ReadOnly Property VerticalStepHeightPx As Single
        Friend ReadOnly Property ConnectorStrokePx As Single
        Friend ReadOnly Property HorizontalEdgeInsetPx As Single
        Friend ReadOnly Property VerticalEdgeInsetPx As Single
        Friend ReadOnly Property ShowDescriptions As Boolean
        Friend ReadOnly Property ShowLabels As Boolean
        Friend ReadOnly Property IsCollapsed As Boolean

        Friend Shared Function Create(ctx As JalriRexContext, availableBoundsPx As SKRect, sizeIntent As DRAVOLIOSize) As DRAVOLIOStepperLayoutPlan
            Return New DRAVOLIOStepperLayoutPlan(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds))
        End Function

#Disable Warning CA1021
        Friend Shared Function CreateForLogical(availableSizeDip As SKSize, sizeIntent As DRAVOLIOSize) As DRAVOLIOStepperLayoutPlan
#Enable Warning CA1021
            ' The integration context has no render context or text measurer, uses the current
            ' runtime size profile and a scale of 1.0, so the profile depends only on the logical
            ' size and intent.
            Dim integrationContext As DRAVOLIOSizeLayoutIntegrationContext = DRAVOLIOSizeLayoutIntegrationGateway.Create(CType(Nothing, JalriRexContext), DRAVOLIORuntimeSizeProfileService.Current, 1.0F, CType(Nothing, IMASTextMeasureContract))
            Return New DRAVOLIOStepperLayoutPlan(DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(integrationContext, availableSizeDip, sizeIntent, Thresholds))
        End Function

        Private Shared Function Clamp(value As Single, minValue As Single, maxValue As Single) As Single
            ' Invalid or non-positive scales map to the neutral 1.0, not to the minimum: 0 gives
            ' 1.0, while 0.5 against a 0.64 minimum gives 0.64.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            If value < minValue Then Return minValue
            If value > maxValue Then Return maxValue
            Return value
        End Function

    End Class
End Namespace
