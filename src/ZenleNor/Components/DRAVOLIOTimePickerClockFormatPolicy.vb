' Derives a clock format from a culture and supplies the hour text, the placeholder and the
' four-digit manual entry rules that the time picker uses. Resolve reads the culture's short time
' pattern to choose a 12- or 24-hour kind and adds the culture's AM/PM designators. The formatting
' helpers turn a TimeSpan into hour or "hhmm"/"HHmm" digits. The candidate check filters digits as
' they are typed, and TryBuildManualEditTime turns a finished four-digit entry back into a 24-hour
' TimeSpan. The formatting and parsing helpers treat a null clock format as a 24-hour clock.
Option Strict On
Option Explicit On

Imports System
Imports System.Globalization

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOTimePickerClockFormatPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A null culture falls back to the current culture. The designators are passed through as
        ''' the culture reports them, so empty ones become "AM"/"PM" in the clock format
        ''' constructor.
        ''' </summary>
        Friend Shared Function Resolve(culture As CultureInfo) As DRAVOLIOTimePickerClockFormat
            Dim ActiveCulture As CultureInfo = If(culture, CultureInfo.CurrentCulture)
            Dim [Format] As DateTimeFormatInfo = ActiveCulture.DateTimeFormat
            Dim Kind As DRAVOLIOTimePickerClockFormatKind = ResolveKind([Format])
            Return New DRAVOLIOTimePickerClockFormat(Kind, ActiveCulture, [Format].AMDesignator, [Format].PMDesignator)
        End Function

        ''' <summary>
        ''' The hour is taken after DRAVOLIOTimePicker.NormalizeTime and always has two invariant
        ''' digits. In 12-hour mode 13:05 gives "01", and both 00:xx and 12:xx give "12".
        ''' </summary>
        Friend Shared Function FormatHourDigits(value As TimeSpan, clockFormat As DRAVOLIOTimePickerClockFormat) As String
            Dim Normalized As TimeSpan = DRAVOLIOTimePicker.NormalizeTime(value, 1)
            Dim Hour As Integer = Normalized.Hours
            If clockFormat IsNot Nothing AndAlso clockFormat.UsesTwelveHourClock Then
                Hour = Hour Mod 12
                If Hour = 0 Then Hour = 12
            End If
            Return Hour.ToString("00", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The hour and minute digits are joined with no separator to match the four-digit manual
        ''' entry. For 14:07 this gives "0207" in 12-hour mode and "1407" in 24-hour mode.
        ''' </summary>
        Friend Shared Function FormatManualEditDigits(value As TimeSpan, clockFormat As DRAVOLIOTimePickerClockFormat) As String
            Dim Normalized As TimeSpan = DRAVOLIOTimePicker.NormalizeTime(value, 1)
            Return FormatHourDigits(Normalized, clockFormat) &
                   Normalized.Minutes.ToString("00", CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function FormatManualEditPlaceholder(clockFormat As DRAVOLIOTimePickerClockFormat) As String
            If clockFormat IsNot Nothing AndAlso clockFormat.UsesTwelveHourClock Then Return "hh:mm"
            Return "HH:mm"
        End Function

        Friend Shared Function FormatHourLabel(value As TimeSpan, clockFormat As DRAVOLIOTimePickerClockFormat) As String
            If clockFormat Is Nothing OrElse Not clockFormat.UsesTwelveHourClock Then Return "Hour"
            Return "Hour " & ResolveMeridiemDesignator(value, clockFormat)
        End Function

        ''' <summary>
        ''' Checks a partial entry while it is typed, not a finished time. Null is rejected and
        ''' empty is accepted so the field can be cleared. More than four characters or any
        ''' character outside '0'–'9' is rejected, and the typed prefix is then checked against the
        ''' clock's hour and minute ranges.
        ''' </summary>
        Friend Shared Function IsManualEditDigitsCandidateAllowed(digits As String,
                                                                  clockFormat As DRAVOLIOTimePickerClockFormat) As Boolean
            If digits Is Nothing Then Return False
            If digits.Length = 0 Then Return True
            If digits.Length > 4 Then Return False

            For Each c As Char In digits
                If c < "0"c OrElse c > "9"c Then Return False
            Next

            If clockFormat IsNot Nothing AndAlso clockFormat.UsesTwelveHourClock Then
                Return IsTwelveHourCandidateAllowed(digits)
            End If

            Return IsTwentyFourHourCandidateAllowed(digits)
        End Function

        ''' <summary>
        ''' Only a complete four-digit entry that passes the same prefix check is converted; on
        ''' failure value stays zero. A 12-hour entry carries no AM/PM, so the period comes from
        ''' periodReference. With a PM reference, "0315" becomes 15:15 and "1230" stays 12:30. With
        ''' an AM reference, "1230" becomes 00:30.
        ''' </summary>
        Friend Shared Function TryBuildManualEditTime(digits As String,
                                                      clockFormat As DRAVOLIOTimePickerClockFormat,
                                                      periodReference As TimeSpan,
                                                      ByRef value As TimeSpan) As Boolean
            value = TimeSpan.Zero
            If String.IsNullOrEmpty(digits) OrElse digits.Length <> 4 Then Return False
            If Not IsManualEditDigitsCandidateAllowed(digits, clockFormat) Then Return False

            ' The candidate check has already limited the hour to 00–23 or 01–12 and the minutes
            ' to 00–59, so the TimeSpan below stays in range.
            Dim Hour As Integer = Integer.Parse(digits.Substring(0, 2), CultureInfo.InvariantCulture)
            Dim Minute As Integer = Integer.Parse(digits.Substring(2, 2), CultureInfo.InvariantCulture)

            If clockFormat IsNot Nothing AndAlso clockFormat.UsesTwelveHourClock Then
                Dim IsPm As Boolean = DRAVOLIOTimePicker.NormalizeTime(periodReference, 1).Hours >= 12
                If Hour = 12 Then
                    Hour = If(IsPm, 12, 0)
                ElseIf IsPm Then
                    Hour += 12
                End If
            End If

            value = New TimeSpan(Hour, Minute, 0)
            Return True
        End Function

        Friend Shared Function ResolveMeridiemDesignator(value As TimeSpan,
                                                         clockFormat As DRAVOLIOTimePickerClockFormat) As String
            If clockFormat Is Nothing Then Return String.Empty
            Return If(DRAVOLIOTimePicker.NormalizeTime(value, 1).Hours >= 12,
                      clockFormat.PMDesignator,
                      clockFormat.AMDesignator)
        End Function

        ''' <summary>
        ''' The first unquoted hour letter in the short time pattern decides the kind. If the
        ''' pattern has no hour letter, a "tt" found anywhere in it, in any case, means 12-hour.
        ''' Anything else, including a null format, is 24-hour.
        ''' </summary>
        Private Shared Function ResolveKind([format] As DateTimeFormatInfo) As DRAVOLIOTimePickerClockFormatKind
            If [format] Is Nothing Then Return DRAVOLIOTimePickerClockFormatKind.TwentyFourHour

            Dim ShortPattern As String = If([format].ShortTimePattern, String.Empty)
            Dim FirstHourToken As Char = FirstUnescapedHourPatternMarker(ShortPattern)
            If FirstHourToken = "h"c Then Return DRAVOLIOTimePickerClockFormatKind.TwelveHour
            If FirstHourToken = "H"c Then Return DRAVOLIOTimePickerClockFormatKind.TwentyFourHour

            ' 防止部分运行环境未返回完整时间分段时，继续用时段标记作为 12 小时时钟回退信号。
            If ShortPattern.IndexOf("tt", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return DRAVOLIOTimePickerClockFormatKind.TwelveHour
            End If

            Return DRAVOLIOTimePickerClockFormatKind.TwentyFourHour
        End Function

        ''' <summary>
        ''' Scans the pattern, skipping backslash-escaped characters and text between matching
        ''' single or double quotes. It returns the first "h" or "H" outside them, or ChrW(0) if
        ''' there is none. For "'h' H:mm" the quoted h is skipped and "H" is returned.
        ''' </summary>
        Private Shared Function FirstUnescapedHourPatternMarker(pattern As String) As Char
            If String.IsNullOrEmpty(pattern) Then Return ChrW(0)

            Dim InLiteral As Boolean = False
            Dim LiteralDelimiter As Char = ChrW(0)
            Dim IsEscaped As Boolean = False

            For Each c As Char In pattern
                If IsEscaped Then
                    IsEscaped = False
                ElseIf c = "\"c Then
                    IsEscaped = True
                ElseIf c = "'"c OrElse c = """"c Then
                    ' A quote of the other kind inside a literal counts as literal text and does
                    ' not close it.
                    If InLiteral AndAlso LiteralDelimiter = c Then
                        InLiteral = False
                        LiteralDelimiter = ChrW(0)
                    ElseIf Not InLiteral Then
                        InLiteral = True
                        LiteralDelimiter = c
                    End If
                ElseIf Not InLiteral Then
                    If c = "h"c OrElse c = "H"c Then Return c
                End If
            Next

            Return ChrW(0)
        End Function

        ''' <summary>
        ''' Only the digits typed so far are checked. One digit always passes, the first two must
        ''' form an hour no greater than 23, and the third is the tens of minutes, so it must be
        ''' 0–5. For example "2" passes, while "24" and "236" fail.
        ''' </summary>
        Private Shared Function IsTwentyFourHourCandidateAllowed(digits As String) As Boolean
            If String.IsNullOrEmpty(digits) Then Return True
            If digits.Length >= 2 AndAlso (DigitValue(digits(0)) * 10 + DigitValue(digits(1))) > 23 Then Return False
            If digits.Length >= 3 AndAlso DigitValue(digits(2)) > 5 Then Return False
            Return True
        End Function

        ''' <summary>
        ''' A single digit passes so typing can continue. Once two digits exist they must form an
        ''' hour from 01 to 12, so "00" and "13" fail.
        ''' </summary>
        Private Shared Function IsTwelveHourCandidateAllowed(digits As String) As Boolean
            If String.IsNullOrEmpty(digits) Then Return True
            If digits.Length >= 2 Then
                Dim Hour As Integer = DigitValue(digits(0)) * 10 + DigitValue(digits(1))
                If Hour < 1 OrElse Hour > 12 Then Return False
            End If
            If digits.Length >= 3 AndAlso DigitValue(digits(2)) > 5 Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Callers have already limited the character to '0'–'9', so the result is 0–9.
        ''' </summary>
        Private Shared Function DigitValue(ch As Char) As Integer
            Return AscW(ch) - AscW("0"c)
        End Function

    End Class

End Namespace
