' Turns a responsive layout profile into the pixel sizes a date picker calendar draws with, such
' as paddings, header and cell heights, navigation button size, stroke widths and month selector
' heights. The two Create overloads are the only way in because the constructor is private: one
' resolves a profile from theme, bounds and size intent, the other takes a ready profile. The
' constructor clamps the profile's chrome, gap and content scales, caps them further in collapsed
' mode, multiplies each design token by DPI and the matching scale, and puts a floor under every
' result. Every value is set once and the plan is read-only afterward.
Option Strict On
Option Explicit On

Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components
Friend NotInheritable Class DRAVOLIODatePickerCalendarLayoutPlan
    ''' <summary>
    ''' Shared by every path that builds a profile, both the theme-based Create and the fallback in
    ''' the constructor, so all plans are resolved against the same thresholds.
    ''' </summary>
    Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds =
        New DRAVOLIOResponsiveLayoutThresholds(292.0F, 326.0F, 260.0F, 284.0F, 220.0F, 226.0F, 172.0F, 156.0F)

    Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
    Friend ReadOnly Property Dpi As Single
    Friend ReadOnly Property MetricDpi As Single
    Friend ReadOnly Property OuterPadPx As Single
    Friend ReadOnly Property InnerPadPx As Single
    Friend ReadOnly Property HeaderHeightPx As Single
    Friend ReadOnly Property WeekdayHeightPx As Single
    Friend ReadOnly Property CellGapPx As Single
    Friend ReadOnly Property CellMinHeightPx As Single
    Friend ReadOnly Property NavButtonSizePx As Single
    Friend ReadOnly Property SelectedRadiusPx As Single
    Friend ReadOnly Property RingStrokePx As Single
    Friend ReadOnly Property IconStrokePx As Single
    Friend ReadOnly Property MonthSelectorHeightPx As Single
    Friend ReadOnly Property SelectorLabelHeightPx As Single
    Friend ReadOnly Property ShowWeekdays As Boolean
    Friend ReadOnly Property IsCollapsed As Boolean

    Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile)
        ' A Nothing profile is replaced by one resolved from an empty context, an empty size and
        ' the default size intent, so the rest of the constructor always has a profile to read.
        Dim responsive As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
            DRAVOLIOSizeLayoutIntegrationContext.Empty,
            SKSize.Empty,
            DRAVOLIOSize.Default,
            Thresholds))

        ' ClampScale turns NaN, infinite or non-positive scales into 1 before clamping, so
        ' ChromeScale 1.5 gives 1.24, 0.3 gives 0.62 and 0 gives 1.
        Dim chromeScale As Single = ClampScale(responsive.ChromeScale, 0.62F, 1.24F)
        Dim gapScale As Single = ClampScale(responsive.GapScale, 0.54F, 1.18F)
        Dim contentScale As Single = ClampScale(responsive.ContentScale, 0.62F, 1.22F)

        ' Collapsed mode tightens the clamped scales further, so a chrome scale of 1.0 becomes
        ' 0.66 and a content scale of 1.22 becomes 0.72.
        If responsive.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
            chromeScale = Math.Min(chromeScale, 0.66F)
            gapScale = Math.Min(gapScale, 0.56F)
            contentScale = Math.Min(contentScale, 0.72F)
        End If

        Me._ResponsiveProfile = responsive
        Me._Dpi = responsive.DpiScale
        ' DpiScale 2 with a content scale of 0.72 gives 1.44.
        Me._MetricDpi = responsive.DpiScale * contentScale
        ' Padding, radius and stroke floors are fixed pixel values, while the height and button
        ' floors below grow with DpiScale.
        Me._OuterPadPx = Math.Max(2.0F, Values.DatePickerTokens.CalendarOuterPadDip * responsive.DpiScale * chromeScale)
        Me._InnerPadPx = Math.Max(1.0F, Values.DatePickerTokens.CalendarInnerPadDip * responsive.DpiScale * gapScale)
        Me._HeaderHeightPx = Math.Max(16.0F * responsive.DpiScale, Values.DatePickerTokens.CalendarHeaderHeightDip * responsive.DpiScale * chromeScale)
        Me._WeekdayHeightPx = Math.Max(12.0F * responsive.DpiScale, Values.DatePickerTokens.CalendarWeekdayHeightDip * responsive.DpiScale * contentScale)
        Me._CellGapPx = Math.Max(0.0F, Values.DatePickerTokens.CalendarCellGapDip * responsive.DpiScale * gapScale)
        Me._CellMinHeightPx = Math.Max(12.0F * responsive.DpiScale, Values.DatePickerTokens.CalendarCellMinHeightDip * responsive.DpiScale * contentScale)
        Me._NavButtonSizePx = Math.Max(16.0F * responsive.DpiScale, Values.DatePickerTokens.CalendarNavButtonDip * responsive.DpiScale * chromeScale)
        Me._SelectedRadiusPx = Math.Max(3.0F, Values.DatePickerTokens.CalendarSelectedRadiusDip * responsive.DpiScale * chromeScale)
        Me._RingStrokePx = Math.Max(1.0F, Values.DatePickerTokens.CalendarTodayRingDip * responsive.DpiScale * chromeScale)
        Me._IconStrokePx = Math.Max(1.0F, Values.DatePickerTokens.CalendarIconStrokeDip * responsive.DpiScale * chromeScale)
        ' With a positive DpiScale and the lowest content scale of 0.62, 88 × 0.62 = 54.56 still
        ' beats 52, so the floor does not decide the result; at DpiScale 1.5 the height is 81.84.
        Me._MonthSelectorHeightPx = Math.Max(52.0F * responsive.DpiScale, 88.0F * responsive.DpiScale * contentScale)
        ' At content scale 0.62 the scaled value is 9.92 × DpiScale, so the 10 × DpiScale floor
        ' takes over.
        Me._SelectorLabelHeightPx = Math.Max(10.0F * responsive.DpiScale, 16.0F * responsive.DpiScale * contentScale)
        ' ShowWeekdays and IsCollapsed are always opposites, so weekday labels are hidden only in
        ' collapsed mode.
        Me._ShowWeekdays = Not (responsive.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed)
        Me._IsCollapsed = responsive.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
    End Sub

    Friend Shared Function Create(ctx As JalriRexContext, availableBoundsPx As SKRect, sizeIntent As DRAVOLIOSize) As DRAVOLIODatePickerCalendarLayoutPlan
        Return New DRAVOLIODatePickerCalendarLayoutPlan(
            DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds))
    End Function

    ''' <summary>
    ''' Passing Nothing falls through to the constructor's default profile instead of failing.
    ''' </summary>
    Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIODatePickerCalendarLayoutPlan
        Return New DRAVOLIODatePickerCalendarLayoutPlan(profile)
    End Function

    Private Shared Function ClampScale(value As Single, minimum As Single, maximum As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
            Return 1.0F
        End If

        Return Math.Min(maximum, Math.Max(minimum, value))
    End Function
End Class
End Namespace
