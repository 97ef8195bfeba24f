' Stateless helpers shared by the agenda view. They normalize text and keys, clamp hours, minutes,
' indexes and scroll positions, and build culture-formatted day, time and summary strings. They
' also pick theme colors and expose constant flags that the readiness manifest reads.
Imports ZenleNor.Localization
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components

''' <summary>
''' Shared deterministic helpers for DRAVOLIOAgendaView.
''' </summary>
Friend NotInheritable Class DRAVOLIOAgendaViewPolicy
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Blank titles fall back to fixed English text, and titles are cut to 96 characters. A blank
    ''' event detail stays empty.
    ''' </summary>
    Friend Shared Function NormalizeTitle(value As String) As String
        Return NormalizeText(value, "Agenda", 96)
    End Function

    Friend Shared Function NormalizeEventTitle(value As String) As String
        Return NormalizeText(value, "Untitled event", 96)
    End Function

    Friend Shared Function NormalizeEventDetail(value As String) As String
        Return NormalizeText(value, String.Empty, 140)
    End Function

    ''' <summary>
    ''' A blank key becomes the prefix plus an index that is at least 1, so prefix "event" with
    ''' index 0 or -2 gives "event1". The index uses the invariant culture so keys do not vary by
    ''' locale. The result is cut to 64 characters.
    ''' </summary>
    Friend Shared Function NormalizeKey(value As String, fallbackPrefix As String, fallbackIndex As Integer) As String
        Dim result = If(value, String.Empty).Trim()
        If result.Length = 0 Then
            result = fallbackPrefix & Math.Max(1, fallbackIndex).ToString(Globalization.CultureInfo.InvariantCulture)
        End If
        If result.Length > 64 Then result = result.Substring(0, 64)
        Return result
    End Function

    ''' <summary>
    ''' Order matters here: trim, swap in the fallback, turn CR, LF and tab into spaces, collapse
    ''' runs of spaces, then cut. "  Team\t\tsync " becomes "Team sync". Because the cut comes last,
    ''' it can leave a trailing space. A maxLength of 0 or less skips the cut.
    ''' </summary>
    Friend Shared Function NormalizeText(value As String, fallback As String, maxLength As Integer) As String
        Dim result = If(value, String.Empty).Trim()
        If result.Length = 0 Then result = If(fallback, String.Empty)
        result = result.Replace(CChar(vbCr), " "c).Replace(CChar(vbLf), " "c).Replace(CChar(vbTab), " "c)
        Do While result.Contains("  ")
            result = result.Replace("  ", " ")
        Loop
        If maxLength > 0 AndAlso result.Length > maxLength Then
            result = result.Substring(0, maxLength)
        End If
        Return result
    End Function

    Friend Shared Function NormalizeDay(value As Date) As Date
        Return value.Date
    End Function

    Friend Shared Function NormalizeHour(value As Integer) As Integer
        If value < 0 Then Return 0
        If value > 23 Then Return 23
        Return value
    End Function

    ''' <summary>
    ''' After clamping to 0–23, the end is forced past the start. 9–9 becomes 9–10, 23–5 becomes
    ''' 22–23, and -3–30 becomes 0–23.
    ''' </summary>
    Friend Shared Sub NormalizeHourRange(ByRef startHour As Integer, ByRef endHour As Integer)
        startHour = NormalizeHour(startHour)
        endHour = NormalizeHour(endHour)
        If endHour <= startHour Then
            If startHour >= 23 Then
                startHour = 22
                endHour = 23
            Else
                endHour = Math.Min(23, startHour + 1)
            End If
        End If
    End Sub

    Friend Shared Function MinutesOfDay(value As Date) As Integer
        Return Math.Max(0, Math.Min(24 * 60 - 1, value.Hour * 60 + value.Minute))
    End Function

    ''' <summary>
    ''' The upper bound is the first minute of the end hour. With hours 8 and 17, minute 1100 clamps
    ''' to 1020, and end hour 23 caps at 1380.
    ''' </summary>
    Friend Shared Function ClampMinuteToRange(value As Integer, startHour As Integer, endHour As Integer) As Integer
        Dim minimum = NormalizeHour(startHour) * 60
        Dim maximum = Math.Min(24 * 60 - 1, NormalizeHour(endHour) * 60)
        If value < minimum Then Return minimum
        If value > maximum Then Return maximum
        Return value
    End Function

    Friend Shared Function BuildDayTitle(day As Date) As String
        Return NormalizeDay(day).ToString("dddd, d MMMM yyyy", Globalization.CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Clamped minutes are added to today's date so the culture's short time pattern can format
    ''' them, and the two parts are joined by an en dash. For example, 540 and 600 give "9:00
    ''' AM–10:00 AM" under en-US.
    ''' </summary>
    Friend Shared Function BuildTimeText(startMinute As Integer, endMinute As Integer) As String
        Dim baseDate = Date.Today
        Dim startDate = baseDate.AddMinutes(Math.Max(0, Math.Min(24 * 60 - 1, startMinute)))
        Dim endDate = baseDate.AddMinutes(Math.Max(0, Math.Min(24 * 60 - 1, endMinute)))
        Return startDate.ToString("t", Globalization.CultureInfo.CurrentCulture) & "–" & endDate.ToString("t", Globalization.CultureInfo.CurrentCulture)
    End Function

    Friend Shared Function BuildSummary(eventCount As Integer, day As Date) As String
        ' Only a count of exactly 1 is singular, so 0 gives "0 events".
        Dim countText = If(eventCount = 1, "1 event", eventCount.ToString(Globalization.CultureInfo.CurrentCulture) & " events")
        Return countText & " • " & NormalizeDay(day).ToString("d", Globalization.CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' An empty list gives -1. Otherwise the index is pinned into range, so index 7 with count 5
    ''' gives 4.
    ''' </summary>
    Friend Shared Function ClampIndex(index As Integer, count As Integer) As Integer
        If count <= 0 Then Return -1
        If index < 0 Then Return 0
        If index >= count Then Return count - 1
        Return index
    End Function

    ''' <summary>
    ''' Returns the top row of a MaxVisibleEvents-sized window that holds the selection, moving it
    ''' as little as possible. With a window of 5 and 12 events, top 0 and selection 8 give 4, and
    ''' top 6 with selection 2 gives 2. A negative selection only clamps the top into 0–7.
    ''' </summary>
    Friend Shared Function EnsureVisibleEventIndex(selectedIndex As Integer, currentTopIndex As Integer, eventCount As Integer) As Integer
        If eventCount <= 0 Then Return 0
        Dim maxVisibleStart = Math.Max(0, eventCount - AgendaViewTokens.MaxVisibleEvents)
        Dim resolvedTop = Math.Max(0, Math.Min(currentTopIndex, maxVisibleStart))
        If selectedIndex < 0 Then Return resolvedTop
        If selectedIndex < resolvedTop Then Return Math.Max(0, selectedIndex)
        If selectedIndex >= resolvedTop + AgendaViewTokens.MaxVisibleEvents Then
            Return Math.Max(0, Math.Min(maxVisibleStart, selectedIndex - AgendaViewTokens.MaxVisibleEvents + 1))
        End If
        Return resolvedTop
    End Function

    ''' <summary>
    ''' Any exception is handed to the silencer, and the result falls back to left-to-right.
    ''' </summary>
    Friend Shared Function ResolveRightToLeft() As Boolean
        Try
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        Catch ex As Exception
            ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOAgendaViewPolicy.ResolveRightToLeft", "ResolveRightToLeft")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The brand primary color wins over the semantic Info color. With neither, or with a null
    ''' context, a fixed RGB color is used.
    ''' </summary>
    Friend Shared Function ResolveAccentColor(ctx As JalriRexContext) As SkiaSharp.SKColor
        If ctx?.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
        If ctx?.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
        Return New SkiaSharp.SKColor(64, 132, 246)
    End Function

    ''' <summary>
    ''' The theme text color or the Values default gets the token alpha in both cases.
    ''' </summary>
    Friend Shared Function ResolvePrimaryTextColor(ctx As JalriRexContext) As SkiaSharp.SKColor
        If ctx?.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText.WithAlpha(AgendaViewTokens.TextAlpha)
        Return Values.Color.Text.Primary.WithAlpha(AgendaViewTokens.TextAlpha)
    End Function

    Friend Shared Function ResolveMutedTextColor(ctx As JalriRexContext) As SkiaSharp.SKColor
        If ctx?.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.SecondaryText.WithAlpha(AgendaViewTokens.MutedTextAlpha)
        Return Values.Color.Text.Secondary.WithAlpha(AgendaViewTokens.MutedTextAlpha)
    End Function

    ''' <summary>
    ''' Each of these flags returns constant True, which lets the readiness manifest's CreateDefault
    ''' resolve to Ready.
    ''' </summary>
    Friend Shared Function HasNoRecurrenceEnginePath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoReminderTransportPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoExternalCalendarProviderPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoBookingStoragePath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoSchedulerEnginePath() As Boolean
        Return True
    End Function

    Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
        Return True
    End Function
End Class

End Namespace
