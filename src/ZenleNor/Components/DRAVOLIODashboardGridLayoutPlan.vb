' Turns a responsive layout profile into fixed pixel sizes, column limits and visibility switches
' for a dashboard grid. Create picks a column limit from the profile's mode and converts each Dip
' token from the shared dashboard tokens into pixels, using one of three scale factors derived
' from the profile. It hands the results to the private constructor, which sanitizes every value.
' Instances cannot change once built, and ResolveColumnCount later fits a given width using the
' stored Dpi and column bounds. When no profile is supplied, both Create and the constructor fall
' back to a profile resolved from empty input with the shared Thresholds.
Option Explicit On
Option Strict On

Imports ZenleNor.Layout

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIODashboardGridLayoutPlan
        ''' <summary>
        ''' Eight threshold values are handed to the resolver only when no profile is supplied.
        ''' Because the field is Shared and ReadOnly, every fallback in Create and in the
        ''' constructor uses this same instance.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(760.0F, 520.0F, 560.0F, 380.0F, 360.0F, 250.0F, 220.0F, 150.0F)

        ''' <summary>
        ''' The constructor is private, so Create is the only way to build a plan. Every argument is
        ''' sanitized here, so the properties stay finite and non-negative whatever the caller
        ''' computed.
        ''' </summary>
        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                        paddingPx As Single,
                        headerHeightPx As Single,
                        footerHeightPx As Single,
                        cellHeightPx As Single,
                        cellGapPx As Single,
                        widgetRadiusPx As Single,
                        widgetPaddingPx As Single,
                        accentRailWidthPx As Single,
                        maxVisibleWidgets As Integer,
                        maxColumns As Integer,
                        minColumns As Integer,
                        showHeader As Boolean,
                        showSummary As Boolean,
                        showFooter As Boolean,
                        showCaption As Boolean,
                        showAccentRail As Boolean)
            ' This repeats the Nothing fallback from Create, so the constructor never stores a
            ' Nothing profile even if it is called with one.
            Dim resolvedProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SkiaSharp.SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            Me.ResponsiveProfile = resolvedProfile
            Me.Mode = resolvedProfile.Mode
            ' A zero, negative, NaN or infinite DpiScale becomes 1.0, and the result is never
            ' below 0.64. ResolveColumnCount depends on this floor when it divides by Dpi.
            Me.Dpi = Math.Max(0.64F, PositiveOrDefault(resolvedProfile.DpiScale, 1.0F))
            Me.PaddingPx = PositiveOrZero(paddingPx)
            Me.HeaderHeightPx = PositiveOrZero(headerHeightPx)
            Me.FooterHeightPx = PositiveOrZero(footerHeightPx)
            ' Cell height has a 54 px floor: an invalid input gives 54, and a valid 40 is also
            ' raised to 54.
            Me.CellHeightPx = Math.Max(54.0F, PositiveOrDefault(cellHeightPx, 54.0F))
            Me.CellGapPx = PositiveOrZero(cellGapPx)
            Me.WidgetRadiusPx = PositiveOrZero(widgetRadiusPx)
            Me.WidgetPaddingPx = PositiveOrZero(widgetPaddingPx)
            Me.AccentRailWidthPx = PositiveOrZero(accentRailWidthPx)
            Me.MaxVisibleWidgets = Math.Max(1, maxVisibleWidgets)
            Me.MaxColumns = Math.Max(1, maxColumns)
            ' MinColumns is pinned into 1..MaxColumns, so the column range can never invert. For
            ' example, in Compact mode MaxColumns is 2, so a larger token minimum ends up as
            ' MinColumns 2.
            Me.MinColumns = Math.Max(1, Math.Min(minColumns, Me.MaxColumns))
            Me.ShowHeader = showHeader
            Me.ShowSummary = showSummary
            Me.ShowFooter = showFooter
            Me.ShowCaption = showCaption
            Me.ShowAccentRail = showAccentRail
        End Sub

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property PaddingPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property FooterHeightPx As Single
        Friend ReadOnly Property CellHeightPx As Single
        Friend ReadOnly Property CellGapPx As Single
        Friend ReadOnly Property WidgetRadiusPx As Single
        Friend ReadOnly Property WidgetPaddingPx As Single
        Friend ReadOnly Property AccentRailWidthPx As Single
        Friend ReadOnly Property MaxVisibleWidgets As Integer
        Friend ReadOnly Property MaxColumns As Integer
        Friend ReadOnly Property MinColumns As Integer
        Friend ReadOnly Property ShowHeader As Boolean
        Friend ReadOnly Property ShowSummary As Boolean
        Friend ReadOnly Property ShowFooter As Boolean
        Friend ReadOnly Property ShowCaption As Boolean
        Friend ReadOnly Property ShowAccentRail As Boolean

        ''' <summary>
        ''' Builds the plan for one profile, replacing a Nothing profile exactly as the constructor
        ''' does.
        ''' </summary>
        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIODashboardGridLayoutPlan
            Dim resolvedProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SkiaSharp.SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            ' Each derived scale is the base scale times a factor from the profile, floored at
            ' 0.64. For example, DpiScale 1.5 and ChromeScale 0.8 give chromeDpi 1.2, so the
            ' header, footer, radius and rail become their Dip tokens times 1.2. Padding and gaps
            ' use gapDpi instead, and cell height uses contentDpi.
            Dim baseDpi = Math.Max(0.64F, resolvedProfile.DpiScale)
            Dim chromeDpi = Math.Max(0.64F, baseDpi * resolvedProfile.ChromeScale)
            Dim gapDpi = Math.Max(0.64F, baseDpi * resolvedProfile.GapScale)
            Dim contentDpi = Math.Max(0.64F, baseDpi * resolvedProfile.ContentScale)
            Dim columnLimit As Integer
            ' The column limit narrows with the mode: the token maximum in Full, at most 3 in
            ' Dense, 2 in Compact, and 1 in every other mode.
            Select Case resolvedProfile.Mode
                Case DRAVOLIOResponsiveLayoutMode.Full
                    columnLimit = Values.DashboardGridTokens.MaxColumns
                Case DRAVOLIOResponsiveLayoutMode.Dense
                    columnLimit = Math.Min(3, Values.DashboardGridTokens.MaxColumns)
                Case DRAVOLIOResponsiveLayoutMode.Compact
                    columnLimit = 2
                Case Else
                    columnLimit = 1
            End Select
            Return New DRAVOLIODashboardGridLayoutPlan(
                profile:=resolvedProfile,
                paddingPx:=Values.DashboardGridTokens.PaddingDip * gapDpi,
                headerHeightPx:=If(resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed, 0.0F, Values.DashboardGridTokens.HeaderHeightDip * chromeDpi),
                footerHeightPx:=If(resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense, Values.DashboardGridTokens.FooterHeightDip * chromeDpi, 0.0F),
                cellHeightPx:=Values.DashboardGridTokens.CellHeightDip * contentDpi,
                cellGapPx:=Values.DashboardGridTokens.CellGapDip * gapDpi,
                widgetRadiusPx:=Values.DashboardGridTokens.WidgetRadiusDip * chromeDpi,
                widgetPaddingPx:=Values.DashboardGridTokens.WidgetPaddingDip * gapDpi,
                accentRailWidthPx:=Values.DashboardGridTokens.AccentRailWidthDip * chromeDpi,
                maxVisibleWidgets:=If(resolvedProfile.IsCompactOrSmaller, 8, Values.DashboardGridTokens.MaxVisibleWidgets),
                maxColumns:=columnLimit,
                minColumns:=If(columnLimit = 1, 1, Values.DashboardGridTokens.MinColumns),
                showHeader:=resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed,
                showSummary:=resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full AndAlso resolvedProfile.AvailableSizeDip.Width >= 520.0F,
                showFooter:=resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense,
                showCaption:=Not resolvedProfile.IsCompactOrSmaller,
                showAccentRail:=Not resolvedProfile.IsMinimalOrSmaller)
        End Function

        ''' <summary>
        ''' Divides the width by Dpi, counts how many CellMinWidthDip-wide cells fit, and clamps
        ''' that count to MinColumns..MaxColumns. For example, 1000 px at Dpi 1.25 is 800 dip; with
        ''' a 160 dip minimum that gives floor(5) = 5 before clamping. Widths of 1 px or less,
        ''' including zero and negatives, return 1.
        ''' </summary>
        Friend Function ResolveColumnCount(widthPx As Single) As Integer
            If widthPx <= 1.0F Then Return 1

            ' A NaN width passes the guard above and makes CInt throw an OverflowException, as
            ' does a width whose quotient lies outside the Integer range.
            Dim value = CInt(Math.Floor(widthPx / Math.Max(0.64F, Me.Dpi) / Values.DashboardGridTokens.CellMinWidthDip))
            If value < Me.MinColumns Then value = Me.MinColumns
            If value > Me.MaxColumns Then value = Me.MaxColumns
            Return Math.Max(1, value)
        End Function

        ''' <summary>
        ''' Used for values that must be strictly positive: NaN, infinities, zero and negatives all
        ''' yield the fallback.
        ''' </summary>
        Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return fallback
            Return value
        End Function

        ''' <summary>
        ''' Like PositiveOrDefault, except that zero is kept and every invalid value becomes 0.
        ''' </summary>
        Private Shared Function PositiveOrZero(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function
    End Class

End Namespace
