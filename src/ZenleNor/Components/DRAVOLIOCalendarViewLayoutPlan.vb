' Turns a responsive layout profile into the fixed pixel sizes and visibility flags for a calendar
' view. Create resolves a profile, or builds a fallback one when none is given, and derives the
' scales and mode-based flags. It then passes the sizes to the private constructor, which clamps
' every size so that no negative or non-finite value reaches a caller. After that the plan is
' read-only, and consumers read its properties instead of recomputing anything from the profile.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.Layout

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOCalendarViewLayoutPlan

        ''' <summary>
        ''' Shared by the constructor and Create, so the fallback profile built from an empty
        ''' context and size is resolved the same way in both places.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds =
            New DRAVOLIOResponsiveLayoutThresholds(420.0F, 420.0F, 340.0F, 320.0F, 260.0F, 250.0F, 190.0F, 190.0F)

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property PaddingPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property WeekdayHeightPx As Single
        Friend ReadOnly Property GridGapPx As Single
        Friend ReadOnly Property CellRadiusPx As Single
        Friend ReadOnly Property NavButtonSizePx As Single
        Friend ReadOnly Property ShowHeader As Boolean
        Friend ReadOnly Property ShowHeaderTitle As Boolean
        Friend ReadOnly Property ShowWeekdays As Boolean
        Friend ReadOnly Property UseShortWeekdayLabels As Boolean

        ''' <summary>
        ''' Repeats the null fallback from Create so that a plan built directly still has a profile.
        ''' Every size argument goes through PositiveOrZero, and the flags are stored as given.
        ''' </summary>
        Private Sub New(
        profile As DRAVOLIOResponsiveLayoutProfile,
        paddingPx As Single,
        headerHeightPx As Single,
        weekdayHeightPx As Single,
        gridGapPx As Single,
        cellRadiusPx As Single,
        navButtonSizePx As Single,
        showHeader As Boolean,
        showHeaderTitle As Boolean,
        showWeekdays As Boolean,
        useShortWeekdayLabels As Boolean
    )

            Dim safeProfile As DRAVOLIOResponsiveLayoutProfile = If(
            profile,
            DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                DRAVOLIOSizeLayoutIntegrationContext.Empty,
                SKSize.Empty,
                DRAVOLIOSize.Default,
                Thresholds))

            ResponsiveProfile = safeProfile
            Mode = safeProfile.Mode
            ' A DpiScale of 0, NaN or infinity becomes 1.0. A valid but small value is raised to
            ' the 0.64 floor: for example, 0.5 is stored as 0.64.
            Dpi = Math.Max(0.64F, PositiveOrDefault(safeProfile.DpiScale, 1.0F))

            ' Negative, NaN or infinite sizes are stored as 0, while an exact 0 is kept.
            Me.PaddingPx = PositiveOrZero(paddingPx)
            Me.HeaderHeightPx = PositiveOrZero(headerHeightPx)
            Me.WeekdayHeightPx = PositiveOrZero(weekdayHeightPx)
            Me.GridGapPx = PositiveOrZero(gridGapPx)
            Me.CellRadiusPx = PositiveOrZero(cellRadiusPx)
            Me.NavButtonSizePx = PositiveOrZero(navButtonSizePx)

            Me.ShowHeader = showHeader
            Me.ShowHeaderTitle = showHeaderTitle
            Me.ShowWeekdays = showWeekdays
            Me.UseShortWeekdayLabels = useShortWeekdayLabels

        End Sub

        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOCalendarViewLayoutPlan

            Dim safeProfile As DRAVOLIOResponsiveLayoutProfile =
            If(
            profile,
            DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                DRAVOLIOSizeLayoutIntegrationContext.Empty,
                SKSize.Empty,
                DRAVOLIOSize.Default,
                Thresholds))

            ' Each scale multiplies the cleaned dpi by the profile factor and is floored at 0.64.
            ' For example, dpi 1.5 × ChromeScale 0.8 gives 1.2, while dpi 1 × GapScale 0.5 gives
            ' 0.64.
            Dim dpi As Single = Math.Max(0.64F, PositiveOrDefault(safeProfile.DpiScale, 1.0F))
            ' The profile factors themselves are not sanitized. A NaN factor passes through
            ' Math.Max as NaN, and the constructor then turns each size built from it into 0.
            Dim chromeScale As Single = Math.Max(0.64F, dpi * safeProfile.ChromeScale)
            Dim gapScale As Single = Math.Max(0.64F, dpi * safeProfile.GapScale)
            Dim contentScale As Single = Math.Max(0.64F, dpi * safeProfile.ContentScale)

            Dim showHeader As Boolean =
            Not safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed

            ' The title is shown in Normal and Dense at any width, and in other modes only from
            ' 230 DIP wide. For example, 229 hides it and 230 shows it. In Collapsed this can be
            ' True while ShowHeader is False.
            Dim showHeaderTitle As Boolean =
            safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Normal OrElse
            safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense OrElse
            safeProfile.AvailableSizeDip.Width >= 230.0F

            Dim showWeekdays As Boolean =
            Not safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed

            ' Every mode other than Normal uses the short weekday labels.
            Dim useShortWeekdayLabels As Boolean =
            safeProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Normal

            ' Padding and grid gap scale by gapScale, weekday height by contentScale, and header,
            ' corner radius and nav button by chromeScale. Header and weekday heights become 0
            ' when their row is hidden.
            Return New DRAVOLIOCalendarViewLayoutPlan(
            safeProfile,
            paddingPx:=Values.CalendarViewTokens.PaddingDip * gapScale,
            headerHeightPx:=If(showHeader, Values.CalendarViewTokens.HeaderHeightDip * chromeScale, 0.0F),
            weekdayHeightPx:=If(showWeekdays, Values.CalendarViewTokens.WeekdayHeightDip * contentScale, 0.0F),
            gridGapPx:=Values.CalendarViewTokens.GridGapDip * gapScale,
            cellRadiusPx:=Values.CalendarViewTokens.CellRadiusDip * chromeScale,
            navButtonSizePx:=Values.CalendarViewTokens.NavButtonSizeDip * chromeScale,
            showHeader:=showHeader,
            showHeaderTitle:=showHeaderTitle,
            showWeekdays:=showWeekdays,
            useShortWeekdayLabels:=useShortWeekdayLabels
        )

        End Function

        ''' <summary>
        ''' Treats 0 as invalid and returns the fallback, unlike PositiveOrZero, which accepts 0.
        ''' </summary>
        Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single

            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0 Then Return fallback
            Return value

        End Function

        Private Shared Function PositiveOrZero(value As Single) As Single

            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0 Then Return 0
            Return value
        End Function

    End Class

End Namespace
