' Turns a resolved responsive profile into pixel sizes and visibility switches for the agenda
' view. Create derives scale factors from the profile, multiplies the agenda tokens by them, and
' uses the layout mode to choose the visible parts and the row count. The private constructor then
' sanitizes every value, so a plan holds finite, non-negative sizes, a row height of at least 24
' and at least one row. When given Nothing, both paths resolve a default profile from an empty
' context and Thresholds.
Imports ZenleNor.Layout

Namespace ZenleNor.Components

''' <summary>
''' Immutable physical layout plan for DRAVOLIOAgendaView.
''' </summary>
Friend NotInheritable Class DRAVOLIOAgendaViewLayoutPlan
    Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
    Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
    Friend ReadOnly Property Dpi As Single
    Friend ReadOnly Property PaddingPx As Single
    Friend ReadOnly Property HeaderHeightPx As Single
    Friend ReadOnly Property FooterHeightPx As Single
    Friend ReadOnly Property RowHeightPx As Single
    Friend ReadOnly Property RowGapPx As Single
    Friend ReadOnly Property EventRadiusPx As Single
    Friend ReadOnly Property TimeRailWidthPx As Single
    Friend ReadOnly Property TimePillWidthPx As Single
    Friend ReadOnly Property TimePillHeightPx As Single
    Friend ReadOnly Property NavButtonSizePx As Single
    Friend ReadOnly Property MaxVisibleRows As Integer
    Friend ReadOnly Property ShowHeader As Boolean
    Friend ReadOnly Property ShowHeaderSubtitle As Boolean
    Friend ReadOnly Property ShowFooter As Boolean
    Friend ReadOnly Property ShowTimeRail As Boolean
    Friend ReadOnly Property ShowEventDetail As Boolean

    ''' <summary>
    ''' Every size goes through PositiveOrZero, so NaN, infinite and negative inputs are stored as
    ''' 0.
    ''' </summary>
    Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                    paddingPx As Single,
                    headerHeightPx As Single,
                    footerHeightPx As Single,
                    rowHeightPx As Single,
                    rowGapPx As Single,
                    eventRadiusPx As Single,
                    timeRailWidthPx As Single,
                    timePillWidthPx As Single,
                    timePillHeightPx As Single,
                    navButtonSizePx As Single,
                    maxVisibleRows As Integer,
                    showHeader As Boolean,
                    showHeaderSubtitle As Boolean,
                    showFooter As Boolean,
                    showTimeRail As Boolean,
                    showEventDetail As Boolean)
        Dim resolvedProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SkiaSharp.SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
        Me.ResponsiveProfile = resolvedProfile
        Me.Mode = resolvedProfile.Mode
        ' Dpi comes from the profile's DpiScale, not from an argument. A NaN or non-positive scale
        ' becomes 1, and 0.5 is raised to 0.64.
        Me.Dpi = Math.Max(0.64F, PositiveOrDefault(resolvedProfile.DpiScale, 1.0F))
        Me.PaddingPx = PositiveOrZero(paddingPx)
        Me.HeaderHeightPx = PositiveOrZero(headerHeightPx)
        Me.FooterHeightPx = PositiveOrZero(footerHeightPx)
        ' A NaN or non-positive row height falls back to 24, and a positive 18 is also raised to
        ' 24.
        Me.RowHeightPx = Math.Max(24.0F, PositiveOrDefault(rowHeightPx, 24.0F))
        Me.RowGapPx = PositiveOrZero(rowGapPx)
        Me.EventRadiusPx = PositiveOrZero(eventRadiusPx)
        Me.TimeRailWidthPx = PositiveOrZero(timeRailWidthPx)
        Me.TimePillWidthPx = PositiveOrZero(timePillWidthPx)
        Me.TimePillHeightPx = PositiveOrZero(timePillHeightPx)
        Me.NavButtonSizePx = PositiveOrZero(navButtonSizePx)
        ' Zero or negative row counts become 1.
        Me.MaxVisibleRows = Math.Max(1, maxVisibleRows)
        Me.ShowHeader = showHeader
        Me.ShowHeaderSubtitle = showHeaderSubtitle
        Me.ShowFooter = showFooter
        Me.ShowTimeRail = showTimeRail
        Me.ShowEventDetail = showEventDetail
    End Sub

    Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOAgendaViewLayoutPlan
        Dim resolvedProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SkiaSharp.SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
        ' Each scale is the DPI scale times the profile's own factor, with a floor of 0.64.
        ' DpiScale 1.5 and ChromeScale 0.8 give 1.2, while DpiScale 1 and GapScale 0.5 give 0.5,
        ' raised to 0.64. A NaN DpiScale passes through Math.Max and makes every scale NaN. The
        ' constructor then turns the resulting sizes into 0, and the row height into 24.
        Dim dpiScale = Math.Max(0.64F, resolvedProfile.DpiScale)
        Dim chromeScale = Math.Max(0.64F, dpiScale * resolvedProfile.ChromeScale)
        Dim gapScale = Math.Max(0.64F, dpiScale * resolvedProfile.GapScale)
        Dim contentScale = Math.Max(0.64F, dpiScale * resolvedProfile.ContentScale)
        ' The header is hidden only in Collapsed mode. The subtitle, footer and event detail
        ' appear only in Full and Dense.
        Dim headerVisible = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
        Dim headerSubtitleVisible = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
        Dim footerVisible = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
        ' The rail needs a mode other than Minimal or Collapsed and an available width of at least
        ' 300 dip. A Compact layout 280 dip wide therefore hides it.
        Dim timeRailVisible = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Minimal AndAlso resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed AndAlso resolvedProfile.AvailableSizeDip.Width >= 300.0F
        Dim eventDetailVisible = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
        Dim visibleRows As Integer
        ' Full uses MaxVisibleEvents, Dense caps that at 5, Compact uses 4, and every other mode,
        ' including Minimal and Collapsed, uses 3.
        Select Case resolvedProfile.Mode
            Case DRAVOLIOResponsiveLayoutMode.Full
                visibleRows = Values.AgendaViewTokens.MaxVisibleEvents
            Case DRAVOLIOResponsiveLayoutMode.Dense
                visibleRows = Math.Min(5, Values.AgendaViewTokens.MaxVisibleEvents)
            Case DRAVOLIOResponsiveLayoutMode.Compact
                visibleRows = 4
            Case Else
                visibleRows = 3
        End Select
        ' A hidden header, footer or time rail gets a size of 0. Padding and row gap scale with
        ' gapScale, row height with contentScale, and all other sizes with chromeScale.
        Return New DRAVOLIOAgendaViewLayoutPlan(
            resolvedProfile,
            Values.AgendaViewTokens.PaddingDip * gapScale,
            If(headerVisible, Values.AgendaViewTokens.HeaderHeightDip * chromeScale, 0.0F),
            If(footerVisible, Values.AgendaViewTokens.FooterHeightDip * chromeScale, 0.0F),
            Values.AgendaViewTokens.RowHeightDip * contentScale,
            Values.AgendaViewTokens.RowGapDip * gapScale,
            Values.AgendaViewTokens.EventRadiusDip * chromeScale,
            If(timeRailVisible, Values.AgendaViewTokens.TimeRailWidthDip * chromeScale, 0.0F),
            Values.AgendaViewTokens.TimePillWidthDip * chromeScale,
            Values.AgendaViewTokens.TimePillHeightDip * chromeScale,
            Values.AgendaViewTokens.NavButtonSizeDip * chromeScale,
            visibleRows,
            headerVisible,
            headerSubtitleVisible,
            footerVisible,
            timeRailVisible,
            eventDetailVisible)
    End Function

    ''' <summary>
    ''' Zero counts as missing here and gets the fallback, unlike in PositiveOrZero.
    ''' </summary>
    Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return fallback
        Return value
    End Function

    Private Shared Function PositiveOrZero(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
        Return value
    End Function

    ''' <summary>
    ''' These are the breakpoints handed to the resolver only when no profile is given.
    ''' </summary>
    Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(760.0F, 460.0F, 430.0F, 320.0F, 300.0F, 230.0F, 210.0F, 150.0F)
End Class

End Namespace
