' Shared, stateless helpers that turn raw inputs into what a month-grid calendar view displays.
' NormalizeDate cuts dates to midnight, and every month-based method goes through FirstOfMonth so
' the month is always held as day 1; BuildVisibleDates and BuildMonthTitle derive the grid and
' heading from that month. Week start, weekday labels and the title read
' CultureInfo.CurrentCulture on each call. Color resolvers fall back from the theming context to
' fixed values, and the Has* flags are read by the readiness manifest.
Imports System.Globalization

Namespace ZenleNor.Components
Friend NotInheritable Class DRAVOLIOCalendarViewPolicy
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Null becomes empty, whitespace is trimmed, and an empty result falls back to "Calendar"; a
    ''' title over 80 characters keeps its first 80, drops trailing spaces there and gains an
    ''' ellipsis, so a 100-character title returns at most 81 characters.
    ''' </summary>
    Friend Shared Function NormalizeTitle(value As String) As String
        Dim result As String = If(value, String.Empty).Trim()
        If result.Length = 0 Then
            result = "Calendar"
        End If

        If result.Length > 80 Then
            result = result.Substring(0, 80).TrimEnd() & "…"
        End If

        Return result
    End Function

    Friend Shared Function NormalizeDate(value As Date) As Date
        Return value.Date
    End Function

    Friend Shared Function FirstOfMonth(value As Date) As Date
        Dim day = NormalizeDate(value)
        Return New Date(day.Year, day.Month, 1)
    End Function

    Friend Shared Function NormalizeNullableDate(value As Date?) As Date?
        If Not value.HasValue Then Return Nothing
        Return NormalizeDate(value.Value)
    End Function

    Friend Shared Function NormalizeDisplayMonth(value As Date) As Date
        Return FirstOfMonth(value)
    End Function

    ''' <summary>
    ''' Adding from day 1 means the day is never clamped: 31 Jan plus 1 gives 1 Feb. When AddMonths
    ''' throws past the Date range, the result saturates to the earliest Date for negative deltas or
    ''' to 1 Dec 9999 otherwise.
    ''' </summary>
    Friend Shared Function AddMonthsSafe(value As Date, delta As Integer) As Date
        Try
            Return FirstOfMonth(value).AddMonths(delta)
        Catch
            If delta < 0 Then
                Return DateTime.MinValue
            Else
                Return New Date(9999, 12, 1)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Both bounds are inclusive, and they are compared and returned as passed, without
    ''' NormalizeDate.
    ''' </summary>
    Friend Shared Function ClampToRange(value As Date, minimumDate As Date?, maximumDate As Date?) As Date
        Dim day = NormalizeDate(value)
        If minimumDate.HasValue AndAlso day < minimumDate.Value Then Return minimumDate.Value
        If maximumDate.HasValue AndAlso day > maximumDate.Value Then Return maximumDate.Value
        Return day
    End Function

    Friend Shared Function IsDateEnabled(value As Date, minimumDate As Date?, maximumDate As Date?) As Boolean
        Dim day = NormalizeDate(value)
        If minimumDate.HasValue AndAlso day < minimumDate.Value Then Return False
        If maximumDate.HasValue AndAlso day > maximumDate.Value Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Falls back to Monday only when the current culture or its date format is missing.
    ''' </summary>
    Friend Shared Function ResolveFirstDayOfWeek() As DayOfWeek
        Dim culture = CultureInfo.CurrentCulture
        If culture IsNot Nothing AndAlso culture.DateTimeFormat IsNot Nothing Then
            Return culture.DateTimeFormat.FirstDayOfWeek
        End If
        Return DayOfWeek.Monday
    End Function

    Friend Shared Function ResolveRightToLeft() As Boolean
        Return ZenleNor.Localization.DRAVOLIOLocalization.IsCurrentRightToLeft()
    End Function

    Friend Shared Function BuildVisibleDates(displayMonth As Date, firstDayOfWeek As DayOfWeek) As Date()
        Dim firstDate = FirstOfMonth(displayMonth)
        ' Counts days from the week start back to day 1: a month starting on Wednesday with a
        ' Monday week start gives (3 - 1 + 7) Mod 7 = 2 leading days, and a Sunday start gives 6;
        ' the + 7 keeps the operand non-negative.
        Dim leadingDays = (CInt(firstDate.DayOfWeek) - CInt(firstDayOfWeek) + 7) Mod 7
        Dim gridStart = firstDate.AddDays(-leadingDays)
        ' 42 cells are six full weeks, enough for the worst case of 6 leading days plus 31 days;
        ' remaining cells run into the next month.
        Dim result(41) As Date

        For index = 0 To result.Length - 1
            result(index) = gridStart.AddDays(index)
        Next

        Return result
    End Function

    Friend Shared Function BuildWeekdayLabels(firstDayOfWeek As DayOfWeek) As String()
        Dim result(6) As String
        Dim formatInfo = CultureInfo.CurrentCulture.DateTimeFormat
        Dim dayNames = If(formatInfo IsNot Nothing, formatInfo.AbbreviatedDayNames, DateTimeFormatInfo.InvariantInfo.AbbreviatedDayNames)

        For index = 0 To result.Length - 1
            ' AbbreviatedDayNames is indexed from Sunday = 0, so the rotation wraps: with Monday
            ' first, the last column is (1 + 6) Mod 7 = 0, Sunday.
            Dim dayIndex = (CInt(firstDayOfWeek) + index) Mod 7
            Dim label = dayNames(dayIndex)
            ' A blank culture name is replaced by the first two letters of the enum name, such as
            ' "Mo".
            If String.IsNullOrWhiteSpace(label) Then
                label = CType(dayIndex, DayOfWeek).ToString().Substring(0, 2)
            End If
            result(index) = label
        Next

        Return result
    End Function

    Friend Shared Function BuildMonthTitle(displayMonth As Date) As String
        Return FirstOfMonth(displayMonth).ToString("MMMM yyyy", CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Precedence is brand primary, then the semantic info color, then a fixed color.
    ''' </summary>
    Friend Shared Function ResolveAccentColor(ctx As ZenleNor.Theming.JalriRexContext) As SkiaSharp.SKColor
        If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
        If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
        Return New SkiaSharp.SKColor(&H40, &H84, &HF6)
    End Function

    Friend Shared Function ResolvePrimaryTextColor(ctx As ZenleNor.Theming.JalriRexContext) As SkiaSharp.SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText.WithAlpha(ZenleNor.Values.CalendarViewTokens.PrimaryTextAlpha)
        Return ZenleNor.Values.Color.Text.Primary.WithAlpha(ZenleNor.Values.CalendarViewTokens.PrimaryTextAlpha)
    End Function

    Friend Shared Function ResolveSecondaryTextColor(ctx As ZenleNor.Theming.JalriRexContext) As SkiaSharp.SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.SecondaryText.WithAlpha(ZenleNor.Values.CalendarViewTokens.SecondaryTextAlpha)
        Return ZenleNor.Values.Color.Text.Secondary.WithAlpha(ZenleNor.Values.CalendarViewTokens.SecondaryTextAlpha)
    End Function

    ''' <summary>
    ''' Disabled text reuses the secondary text color with only the alpha changed.
    ''' </summary>
    Friend Shared Function ResolveDisabledTextColor(ctx As ZenleNor.Theming.JalriRexContext) As SkiaSharp.SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.SecondaryText.WithAlpha(ZenleNor.Values.CalendarViewTokens.DisabledTextAlpha)
        Return ZenleNor.Values.Color.Text.Secondary.WithAlpha(ZenleNor.Values.CalendarViewTokens.DisabledTextAlpha)
    End Function

    ''' <summary>
    ''' These four flags are constant True; the readiness manifest reads three of them to choose its
    ''' status.
    ''' </summary>
    Friend Shared Function HasNoAgendaStorePath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoSchedulerEnginePath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoExternalCalendarProviderPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
        Return True
    End Function
End Class
End Namespace
