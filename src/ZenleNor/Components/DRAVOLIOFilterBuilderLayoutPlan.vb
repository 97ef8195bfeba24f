' Turns a responsive layout profile into fixed pixel sizes, visibility flags and row and chip
' limits for the filter builder. Create substitutes a profile resolved from an empty context and
' default size when given Nothing. It then derives chrome, gap and content scale factors from the
' profile's DPI and multiplies the FilterBuilderTokens base sizes by them. The private constructor
' sanitizes each numeric value again, so plans can only come from Create and never change
' afterwards.
Imports System
Imports ZenleNor.Layout

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOFilterBuilderLayoutPlan
        ''' <summary>
        ''' Eight values passed to DRAVOLIOResponsiveLayoutResolver.FromLogicalSize only when no
        ''' profile is supplied, both in Create and in the constructor. The plan's own width checks
        ''' use the literals below instead.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(640.0F, 320.0F, 500.0F, 260.0F, 340.0F, 200.0F, 230.0F, 140.0F)

        ''' <summary>
        ''' A Nothing profile is replaced before any field is read, so the mode and width rules
        ''' below always have a profile to inspect.
        ''' </summary>
        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOFilterBuilderLayoutPlan
            Dim effectiveProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SkiaSharp.SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            ' Each factor is floored at 0.64. For example, DpiScale 1.5 with ChromeScale 0.8 gives
            ' chromeScale 1.2, while DpiScale 0.5 becomes 0.64 and ChromeScale 0.5 then yields
            ' 0.32, raised to 0.64.
            Dim dpi As Single = Math.Max(0.64F, effectiveProfile.DpiScale)
            Dim chromeScale As Single = Math.Max(0.64F, dpi * effectiveProfile.ChromeScale)
            Dim gapScale As Single = Math.Max(0.64F, dpi * effectiveProfile.GapScale)
            Dim contentScale As Single = Math.Max(0.64F, dpi * effectiveProfile.ContentScale)
            ' Only Collapsed hides the header. The title also needs Normal or Dense, or at least
            ' 360 DIP of width, so a Compact profile 400 wide still shows it.
            Dim showHeader As Boolean = effectiveProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim showTitle As Boolean = effectiveProfile.Mode = DRAVOLIOResponsiveLayoutMode.Normal OrElse effectiveProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense OrElse effectiveProfile.AvailableSizeDip.Width >= 360.0F
            ' The footer appears only in Normal and Dense. The clear action appears in Normal, or
            ' in any mode at 460 DIP or wider.
            Dim showFooter As Boolean = effectiveProfile.Mode = DRAVOLIOResponsiveLayoutMode.Normal OrElse effectiveProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            Dim showClearAction As Boolean = effectiveProfile.Mode = DRAVOLIOResponsiveLayoutMode.Normal OrElse effectiveProfile.AvailableSizeDip.Width >= 460.0F
            ' The remove action needs a mode other than Minimal or Collapsed and at least 330 DIP,
            ' so Compact at 320 hides it.
            Dim showRemoveAction As Boolean = effectiveProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Minimal AndAlso effectiveProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed AndAlso effectiveProfile.AvailableSizeDip.Width >= 330.0F
            ' Minimal, Collapsed, or any width under 300 gives 1 row, and Compact or width under
            ' 420 gives 2. Otherwise the result is 3: Normal at 400 wide gives 2, and Normal at
            ' 500 gives 3.
            Dim maxVisibleRows As Integer = If(effectiveProfile.Mode = DRAVOLIOResponsiveLayoutMode.Minimal OrElse effectiveProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed, 1, If(effectiveProfile.AvailableSizeDip.Width < 300.0F, 1, If(effectiveProfile.Mode = DRAVOLIOResponsiveLayoutMode.Compact OrElse effectiveProfile.AvailableSizeDip.Width < 420.0F, 2, 3)))
            ' Normal and Dense allow 5 chips, Compact 4, and every other mode 3.
            Dim maxConditionChips As Integer = If(effectiveProfile.Mode = DRAVOLIOResponsiveLayoutMode.Normal OrElse effectiveProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense, 5, If(effectiveProfile.Mode = DRAVOLIOResponsiveLayoutMode.Compact, 4, 3))
            ' A hidden header or footer gets height 0 instead of its scaled token height. The
            ' trailing ShowToggleText argument is true except in Minimal and Collapsed. Padding,
            ' gaps and chip spacing follow gapScale, row height follows contentScale, and the
            ' remaining chrome follows chromeScale.
            Return New DRAVOLIOFilterBuilderLayoutPlan(effectiveProfile, ZenleNor.Values.FilterBuilderTokens.PaddingDip * gapScale, If(showHeader, ZenleNor.Values.FilterBuilderTokens.HeaderHeightDip * chromeScale, 0.0F), ZenleNor.Values.FilterBuilderTokens.RowHeightDip * contentScale, ZenleNor.Values.FilterBuilderTokens.RowGapDip * gapScale, If(showFooter, ZenleNor.Values.FilterBuilderTokens.FooterHeightDip * chromeScale, 0.0F), 68.0F * chromeScale, ZenleNor.Values.FilterBuilderTokens.ActionButtonHeightDip * chromeScale, 8.0F * gapScale, ZenleNor.Values.FilterBuilderTokens.RowRadiusDip * chromeScale, 10.0F * gapScale, 44.0F * chromeScale, 28.0F * chromeScale, 6.0F * gapScale, maxVisibleRows, showHeader, showTitle, showFooter, showClearAction, showRemoveAction,
                                                effectiveProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Minimal AndAlso effectiveProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed, maxConditionChips)
        End Function

        ''' <summary>
        ''' Replaces NaN, infinity, zero and negatives with the fallback. For example, 0 becomes the
        ''' fallback, while PositiveOrZero keeps 0.
        ''' </summary>
        Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F, fallback, value)
        End Function

        ''' <summary>
        ''' NaN, infinity and negatives become 0, and zero or positive values pass through
        ''' unchanged.
        ''' </summary>
        Private Shared Function PositiveOrZero(value As Single) As Single
            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F, 0.0F, value)
        End Function

        ''' <summary>
        ''' Every property is assigned once in the constructor and has no setter, so a plan is an
        ''' immutable snapshot of one profile.
        ''' </summary>
        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property PaddingPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property RowHeightPx As Single
        Friend ReadOnly Property RowGapPx As Single
        Friend ReadOnly Property FooterHeightPx As Single
        Friend ReadOnly Property ActionButtonWidthPx As Single
        Friend ReadOnly Property ActionButtonHeightPx As Single
        Friend ReadOnly Property ActionButtonGapPx As Single
        Friend ReadOnly Property RowRadiusPx As Single
        Friend ReadOnly Property RowInsetPx As Single
        Friend ReadOnly Property ToggleWidthPx As Single
        Friend ReadOnly Property StepWidthPx As Single
        Friend ReadOnly Property ChipGapPx As Single
        Friend ReadOnly Property MaxVisibleRows As Integer
        Friend ReadOnly Property ShowHeader As Boolean
        Friend ReadOnly Property ShowTitle As Boolean
        Friend ReadOnly Property ShowFooter As Boolean
        Friend ReadOnly Property ShowClearAction As Boolean
        Friend ReadOnly Property ShowRemoveAction As Boolean
        Friend ReadOnly Property ShowToggleText As Boolean
        Friend ReadOnly Property MaxConditionChips As Integer

        ''' <summary>
        ''' Re-validates all inputs independently of Create, repeating the profile fallback and
        ''' applying floors, so no size leaves as NaN or negative and no count drops below 1.
        ''' </summary>
        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile, paddingPx As Single, headerHeightPx As Single, rowHeightPx As Single, rowGapPx As Single, footerHeightPx As Single, actionButtonWidthPx As Single, actionButtonHeightPx As Single, actionButtonGapPx As Single, rowRadiusPx As Single, rowInsetPx As Single, toggleWidthPx As Single, stepWidthPx As Single, chipGapPx As Single, maxVisibleRows As Integer,
                        showHeader As Boolean, showTitle As Boolean, showFooter As Boolean, showClearAction As Boolean, showRemoveAction As Boolean, showToggleText As Boolean, maxConditionChips As Integer)
            Dim safeProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SkiaSharp.SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            Me.ResponsiveProfile = safeProfile
            Me.Mode = safeProfile.Mode
            ' A NaN or non-positive DpiScale counts as 1.0, and the result is still floored at
            ' 0.64.
            Me.Dpi = Math.Max(0.64F, PositiveOrDefault(safeProfile.DpiScale, 1.0F))
            Me.PaddingPx = PositiveOrZero(paddingPx)
            Me.HeaderHeightPx = PositiveOrZero(headerHeightPx)
            ' Rows are never shorter than 24 px: NaN becomes 24, and 18 is raised to 24.
            Me.RowHeightPx = Math.Max(24.0F, PositiveOrDefault(rowHeightPx, 24.0F))
            Me.RowGapPx = PositiveOrZero(rowGapPx)
            Me.FooterHeightPx = PositiveOrZero(footerHeightPx)
            Me.ActionButtonWidthPx = PositiveOrZero(actionButtonWidthPx)
            Me.ActionButtonHeightPx = PositiveOrZero(actionButtonHeightPx)
            Me.ActionButtonGapPx = PositiveOrZero(actionButtonGapPx)
            Me.RowRadiusPx = PositiveOrZero(rowRadiusPx)
            Me.RowInsetPx = PositiveOrZero(rowInsetPx)
            Me.ToggleWidthPx = PositiveOrZero(toggleWidthPx)
            Me.StepWidthPx = PositiveOrZero(stepWidthPx)
            Me.ChipGapPx = PositiveOrZero(chipGapPx)
            ' Both limits are floored at 1, so a caller can always show at least one row and one
            ' chip.
            Me.MaxVisibleRows = Math.Max(1, maxVisibleRows)
            Me.ShowHeader = showHeader
            Me.ShowTitle = showTitle
            Me.ShowFooter = showFooter
            Me.ShowClearAction = showClearAction
            Me.ShowRemoveAction = showRemoveAction
            Me.ShowToggleText = showToggleText
            Me.MaxConditionChips = Math.Max(1, maxConditionChips)
        End Sub
    End Class
End Namespace
