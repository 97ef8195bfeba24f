' Holds fixed layout sizes in device-independent units, alpha levels and a default title for a
' calendar view. They are constants on a class whose private constructor blocks instances. There
' is no logic, so consumers read the values directly and any edit changes every calendar view that
' uses them.
Namespace ZenleNor.Values
    ''' <summary>
    ''' Structural budgets for the standalone DRAVOLIOCalendarView surface.
    ''' The calendar view owns browsing/date-cell interaction directly; it is not a
    ''' combobox, popup, or DateTimePicker-skinned control.
    ''' </summary>
    Friend NotInheritable Class CalendarViewTokens

        ''' <summary>
        ''' Widths keep the order 320 minimum, 420 preferred and 720 maximum, and that order should
        ''' survive any edit.
        ''' </summary>
        Friend Const MinWidthDip As Single = 320.0F
        Friend Const PreferredWidthDip As Single = 420.0F
        Friend Const MaxWidthDip As Single = 720.0F
        Friend Const MinHeightDip As Single = 340.0F
        ''' <summary>
        ''' The contract minimums of 210 sit well below the 320 by 340 structural minimums, so they
        ''' give a separate, smaller floor.
        ''' </summary>
        Friend Const ContractMinWidthDip As Single = 210.0F
        Friend Const ContractMinHeightDip As Single = 210.0F
        Friend Const PreferredHeightDip As Single = 420.0F

        Friend Const PaddingDip As Single = 18.0F
        Friend Const HeaderHeightDip As Single = 46.0F
        Friend Const WeekdayHeightDip As Single = 26.0F
        Friend Const GridGapDip As Single = 6.0F
        Friend Const CellRadiusDip As Single = 12.0F
        Friend Const NavButtonSizeDip As Single = 30.0F
        Friend Const FocusStrokeDip As Single = 2.0F

        ''' <summary>
        ''' Alphas are bytes from 0 to 255. Text levels rise from disabled 82 through outside-day 96
        ''' and secondary 166 to primary 232, and pressed 54 is stronger than hover 32.
        ''' </summary>
        Friend Const HeaderDividerAlpha As Byte = 52
        Friend Const PrimaryTextAlpha As Byte = 232
        Friend Const SecondaryTextAlpha As Byte = 166
        Friend Const DisabledTextAlpha As Byte = 82
        Friend Const OutsideDayTextAlpha As Byte = 96
        Friend Const CellHoverAlpha As Byte = 32
        Friend Const CellPressedAlpha As Byte = 54
        Friend Const SelectedFillAlpha As Byte = 210
        Friend Const TodayStrokeAlpha As Byte = 180
        Friend Const NavHoverAlpha As Byte = 36
        Friend Const NavPressedAlpha As Byte = 64
        Friend Const WeekendWashAlpha As Byte = 15

        Friend Const DefaultTitle As String = "Calendar"

        Private Sub New()
        End Sub

    End Class
End Namespace
