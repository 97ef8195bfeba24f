' Holds popup sizes, calendar grid spacing, alpha levels, icon dimensions, a placeholder string
' and a popup owner key for a date picker. There is no logic here; consumers read each value
' directly, so an edit reaches every date picker popup.
Namespace ZenleNor.Values
    ''' <summary>
    ''' Structural budgets for DRAVOLIODatePicker popup composition.
    ''' The date picker owns the calendar popup lifecycle and paints against standard
    ''' DrawListBoxBase + DrawScrollableFlyoutSurface — interaction parity with DRAVOLIOListBox.
    ''' </summary>
    Friend NotInheritable Class DatePickerTokens

        Friend Const Placeholder As String = "Select date..."

        ''' <summary>
        ''' The 292 by 326 popup keeps its width 44 above the 248 minimum.
        ''' </summary>
        Friend Const CalendarPopupWidthDip As Single = 292.0F
        Friend Const CalendarPopupHeightDip As Single = 326.0F
        Friend Const CalendarPopupMinWidthDip As Single = 248.0F
        Friend Const CalendarPopupGapDip As Single = 6.0F

        Friend Const CalendarOuterPadDip As Single = 12.0F
        Friend Const CalendarInnerPadDip As Single = 8.0F
        ''' <summary>
        ''' The 42 header plus the 24 weekday row take 66 of the 326 popup height before any day
        ''' cell, and each day cell is at least 30 high.
        ''' </summary>
        Friend Const CalendarHeaderHeightDip As Single = 42.0F
        Friend Const CalendarWeekdayHeightDip As Single = 24.0F
        Friend Const CalendarCellGapDip As Single = 4.0F
        Friend Const CalendarCellMinHeightDip As Single = 30.0F
        Friend Const CalendarNavButtonDip As Single = 30.0F
        Friend Const CalendarSelectedRadiusDip As Single = 9.0F
        Friend Const CalendarTodayRingDip As Single = 1.25F

        ''' <summary>
        ''' Alphas are bytes. Hover 34 is lighter than pressed 54, and the selected fill at 220 is
        ''' close to opaque, while outside-month 138 stays brighter than disabled 96.
        ''' </summary>
        Friend Const CalendarDisabledAlpha As Byte = 96
        Friend Const CalendarOutsideMonthAlpha As Byte = 138
        Friend Const CalendarHoverAlpha As Byte = 34
        Friend Const CalendarPressedAlpha As Byte = 54
        Friend Const CalendarSelectedFillAlpha As Byte = 220
        Friend Const CalendarIconStrokeDip As Single = 1.45F
        Friend Const CalendarIconWidthDip As Single = 15.0F
        Friend Const CalendarIconHeightDip As Single = 16.0F

        Friend Const CalendarPopupOwnerKey As String = "DRAVOLIO.DatePicker.Calendar"

        Private Sub New()
        End Sub

    End Class
End Namespace
