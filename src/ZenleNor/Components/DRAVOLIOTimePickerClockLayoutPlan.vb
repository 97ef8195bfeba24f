' Turns a responsive layout profile into the pixel sizes and visibility flags for the time
' picker's clock popup. The constructor clamps the profile's chrome, gap and content scales and
' tightens them further in collapsed mode. It then multiplies each time picker design token by the
' DPI scale and the matching scale, raising each result to a minimum. Create either resolves a
' profile from the theme context and the available bounds or wraps a given profile; both paths use
' the shared Thresholds. An instance does not change once it is built.
Option Strict On
Option Explicit On

Imports System
Imports SkiaSharp
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOTimePickerClockLayoutPlan
        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile)
            ' A null profile is replaced by one resolved from an empty context and size with the
            ' default size intent, so every metric below is still defined. Thresholds is a shared
            ' field, so it is initialized before this constructor first runs.
            Dim ActiveProfile As DRAVOLIOResponsiveLayoutProfile = If(profile,
                ZenleNor.Layout.DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            Dim ChromeScale As Single = ClampScale(ActiveProfile.ChromeScale, 0.62F, 1.24F)
            Dim GapScale As Single = ClampScale(ActiveProfile.GapScale, 0.54F, 1.18F)
            Dim ContentScale As Single = ClampScale(ActiveProfile.ContentScale, 0.62F, 1.22F)

            ' Collapsed mode caps the already clamped scales: a chrome scale of 1.0 becomes 0.66,
            ' while 0.62 stays 0.62.
            If ActiveProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
                ChromeScale = Math.Min(ChromeScale, 0.66F)
                GapScale = Math.Min(GapScale, 0.56F)
                ContentScale = Math.Min(ContentScale, 0.72F)
            End If

            ResponsiveProfile = ActiveProfile
            Dpi = ActiveProfile.DpiScale
            ' Content metrics use the DPI already reduced by the content scale; DpiScale 1.5 with
            ' ContentScale 0.8 gives 1.2.
            MetricDpi = ActiveProfile.DpiScale * ContentScale
            OuterPadPx = Math.Max(2.0F, Values.TimePickerTokens.ClockOuterPadDip * ActiveProfile.DpiScale * ChromeScale)
            InnerGapPx = Math.Max(1.0F, Values.TimePickerTokens.ClockInnerGapDip * ActiveProfile.DpiScale * GapScale)
            ' Most minimums grow with DPI so controls stay usable when the scales are small; at
            ' DpiScale 2 the header is never shorter than 36px. Pads and gaps use fixed pixel
            ' minimums instead.
            HeaderHeightPx = Math.Max(18.0F * ActiveProfile.DpiScale, Values.TimePickerTokens.ClockHeaderHeightDip * ActiveProfile.DpiScale * ChromeScale)
            DisplayHeightPx = Math.Max(28.0F * ActiveProfile.DpiScale, Values.TimePickerTokens.ClockDisplayHeightDip * ActiveProfile.DpiScale * ContentScale)
            StepperHeightPx = Math.Max(48.0F * ActiveProfile.DpiScale, Values.TimePickerTokens.ClockStepperHeightDip * ActiveProfile.DpiScale * ContentScale)
            ColumnGapPx = Math.Max(2.0F * ActiveProfile.DpiScale, Values.TimePickerTokens.ClockColumnGapDip * ActiveProfile.DpiScale * GapScale)
            StepperButtonHeightPx = Math.Max(18.0F * ActiveProfile.DpiScale, Values.TimePickerTokens.StepperButtonHeightDip * ActiveProfile.DpiScale * ChromeScale)
            StepperLabelHeightPx = Math.Max(10.0F * ActiveProfile.DpiScale, Values.TimePickerTokens.StepperLabelHeightDip * ActiveProfile.DpiScale * ContentScale)
            StepperGapPx = Math.Max(0.0F, Values.TimePickerTokens.StepperGapDip * ActiveProfile.DpiScale * GapScale)
            FooterGapPx = Math.Max(1.0F, Values.TimePickerTokens.FooterGapDip * ActiveProfile.DpiScale * GapScale)
            FooterButtonHeightPx = Math.Max(20.0F * ActiveProfile.DpiScale, Values.TimePickerTokens.FooterButtonHeightDip * ActiveProfile.DpiScale * ChromeScale)
            ' Depends on the order of the layout mode enum: header metadata shows in Compact and
            ' in any mode that compares below it.
            ShowHeaderMeta = ActiveProfile.Mode <= DRAVOLIOResponsiveLayoutMode.Compact
            ShowFooterSecondary = ActiveProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            IsCollapsed = ActiveProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
        End Sub

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property MetricDpi As Single
        Friend ReadOnly Property OuterPadPx As Single
        Friend ReadOnly Property InnerGapPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property DisplayHeightPx As Single
        Friend ReadOnly Property StepperHeightPx As Single
        Friend ReadOnly Property ColumnGapPx As Single
        Friend ReadOnly Property StepperButtonHeightPx As Single
        Friend ReadOnly Property StepperLabelHeightPx As Single
        Friend ReadOnly Property StepperGapPx As Single
        Friend ReadOnly Property FooterGapPx As Single
        Friend ReadOnly Property FooterButtonHeightPx As Single
        Friend ReadOnly Property ShowHeaderMeta As Boolean
        Friend ReadOnly Property ShowFooterSecondary As Boolean
        Friend ReadOnly Property IsCollapsed As Boolean

        Friend Shared Function Create(ctx As JalriRexContext,
                                      availableBoundsPx As SKRect,
                                      sizeIntent As DRAVOLIOSize) As DRAVOLIOTimePickerClockLayoutPlan
            Return New DRAVOLIOTimePickerClockLayoutPlan(
                DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds))
        End Function

        ''' <summary>
        ''' A null profile is accepted here and handled by the constructor's fallback.
        ''' </summary>
        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOTimePickerClockLayoutPlan
            Return New DRAVOLIOTimePickerClockLayoutPlan(profile)
        End Function

        ''' <summary>
        ''' The same thresholds feed the theme-based resolver in Create and the null-profile
        ''' fallback in the constructor.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            Values.TimePickerTokens.ClockPopupWidthDip,
            Values.TimePickerTokens.ClockPopupHeightDip,
            260.0F,
            220.0F,
            220.0F,
            184.0F,
            172.0F,
            126.0F)

        Private Shared Function ClampScale(value As Single, minimum As Single, maximum As Single) As Single
            ' An unusable scale (NaN, infinite, zero or negative) becomes 1.0 rather than the
            ' minimum. Any other value is clamped, so with a range of 0.62–1.24 a value of 0.3
            ' gives 0.62 and 2.0 gives 1.24.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return Math.Min(maximum, Math.Max(minimum, value))
        End Function

    End Class

End Namespace
