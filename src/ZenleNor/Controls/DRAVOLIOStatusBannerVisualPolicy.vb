' Turns raw banner inputs into display-ready values. Text is normalized: line endings are unified,
' whitespace runs collapsed, blank lines dropped and length capped. Empty titles and messages fall
' back to fixed strings, and tones outside the five known values map to Info before choosing
' icons, default titles and theme colors. BuildWrappedLines normalizes text, word-wraps each line
' greedily through AddWrappedLine up to a line limit, then passes the last kept line to
' FitLastLine. ResolveTextIsRtl tests the combined title and message, falling back to the
' localization's current direction. The Has* functions return a constant True.
Imports System.Text
Imports ZenleNor.TextRendering
Imports ZenleNor.Icons

Namespace ZenleNor.Controls
    ''' <summary>
    ''' Shared visual policy for DRAVOLIOStatusBanner.
    ''' The policy applies the Status Banner rules: tone grammar,
    ''' icon kinds, wrapping, bidi layout, token colors, and accent-shape widths.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOStatusBannerVisualPolicy
        ''' <summary>
        ''' These caps are character counts enforced by NormalizeText. BuildWrappedLines also picks
        ''' one of them based on its line limit.
        ''' </summary>
        Friend Const MaxTitleLength As Integer = 120
        Friend Const MaxMessageLength As Integer = 320
        Friend Const MaxMessageLines As Integer = 2

        ''' <summary>
        ''' A private constructor keeps the type a holder of shared members only.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' For example, "  Hello\r\n\r\n  big \t world " becomes "Hello\nbig world". A maxLength of
        ''' zero or below disables truncation.
        ''' </summary>
        Friend Shared Function NormalizeText(value As String,
                                             maxLength As Integer) As String
            Dim source = If(value, String.Empty)
            ' CrLf is replaced before a lone Cr, so each CRLF becomes one line break instead of
            ' two.
            source = source.Replace(ControlChars.CrLf, ControlChars.Lf)
            source = source.Replace(ControlChars.Cr, ControlChars.Lf)

            Dim lines = source.Split(New String() {ControlChars.Lf}, StringSplitOptions.None)
            Dim builder As New StringBuilder(source.Length)

            For Each rawLine In lines
                ' CollapseSpaces reduces tabs and other whitespace runs to a single space, then
                ' Trim removes edge spaces.
                Dim line = CollapseSpaces(If(rawLine, String.Empty)).Trim()

                ' Whitespace-only lines are dropped, so consecutive breaks collapse into one.
                If line.Length = 0 Then Continue For

                If builder.Length > 0 Then builder.Append(ControlChars.Lf)
                builder.Append(line)
            Next

            Dim result = builder.ToString()
            Dim limit = Math.Max(0, maxLength)

            ' The cut is applied after lines are joined, so Lf separators count toward the limit,
            ' and the cut may fall mid-word.
            If limit > 0 AndAlso result.Length > limit Then result = result.Substring(0, limit)

            Return result
        End Function

        Friend Shared Function NormalizeTitle(value As String) As String
            Return NormalizeText(value, MaxTitleLength)
        End Function

        Friend Shared Function NormalizeMessage(value As String) As String
            Return NormalizeText(value, MaxMessageLength)
        End Function

        ''' <summary>
        ''' Any value outside the five listed tones, such as a cast integer, becomes Info.
        ''' </summary>
        Friend Shared Function NormalizeTone(value As DRAVOLIOToastTone) As DRAVOLIOToastTone
            Select Case value
                Case DRAVOLIOToastTone.Info,
                     DRAVOLIOToastTone.Success,
                     DRAVOLIOToastTone.Warning,
                     DRAVOLIOToastTone.Danger,
                     DRAVOLIOToastTone.Neutral
                    Return value
                Case Else
                    Return DRAVOLIOToastTone.Info
            End Select
        End Function

        Friend Shared Function ResolveTitleText(title As String,
                                                tone As DRAVOLIOToastTone) As String
            ' A title that is empty after normalization takes the tone's default: whitespace with
            ' Danger yields "Error".
            Dim normalized = NormalizeTitle(title)

            If normalized.Length > 0 Then Return normalized

            Return ResolveDefaultTitle(tone)
        End Function

        Friend Shared Function ResolveMessageText(message As String) As String
            Dim normalized = NormalizeMessage(message)

            If normalized.Length > 0 Then Return normalized

            Return "Status information"
        End Function

        Friend Shared Function ResolveIconKind(tone As DRAVOLIOToastTone) As DRAVOLIOIconKind
            ' Neutral and unknown tones share the Info icon with Info.
            Select Case NormalizeTone(tone)
                Case DRAVOLIOToastTone.Success
                    Return DRAVOLIOIconKind.Success
                Case DRAVOLIOToastTone.Warning
                    Return DRAVOLIOIconKind.Warning
                Case DRAVOLIOToastTone.Danger
                    Return DRAVOLIOIconKind.Failure
                Case Else
                    Return DRAVOLIOIconKind.Info
            End Select
        End Function

        Friend Shared Function ResolveAccentSegmentWidth(showIcon As Boolean) As Single
            Return If(showIcon, Values.StatusBannerTokens.AccentSegmentWithIconWidthDip, Values.StatusBannerTokens.AccentSegmentWithoutIconWidthDip)
        End Function

        ''' <summary>
        ''' With a semantic theme, Success, Warning, Danger and Info return its colors. Neutral is
        ''' not listed there, so it falls through to the semantic Info color. The brand primary is
        ''' used only for Info when no semantic theme exists. Gray appears only when neither theme
        ''' applies.
        ''' </summary>
        Friend Shared Function ResolveToneColor(ctx As Theming.JalriRexContext,
                                                tone As DRAVOLIOToastTone) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Select Case NormalizeTone(tone)
                    Case DRAVOLIOToastTone.Success : Return ctx.SemanticTheme.Success
                    Case DRAVOLIOToastTone.Warning : Return ctx.SemanticTheme.Warning
                    Case DRAVOLIOToastTone.Danger : Return ctx.SemanticTheme.Danger
                    Case DRAVOLIOToastTone.Info : Return ctx.SemanticTheme.Info
                End Select
            End If

            If NormalizeTone(tone) = DRAVOLIOToastTone.Info AndAlso ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If

            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If

            Return SkiaSharp.SKColors.Gray
        End Function

        Friend Shared Function ResolveTitleColor(ctx As Theming.JalriRexContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.PrimaryText.WithAlpha(Values.StatusBannerTokens.TitleTextAlpha)
            End If

            Return Values.Color.Text.Primary.WithAlpha(Values.StatusBannerTokens.TitleTextAlpha)
        End Function

        Friend Shared Function ResolveMessageColor(ctx As Theming.JalriRexContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText.WithAlpha(Values.StatusBannerTokens.MessageTextAlpha)
            End If

            Return Values.Color.Text.Secondary.WithAlpha(Values.StatusBannerTokens.MessageTextAlpha)
        End Function

        Friend Shared Function BuildWrappedLines(text As String,
                                                 paint As SkiaSharp.SKPaint,
                                                 maxWidthPx As Single,
                                                 maxLines As Integer) As List(Of String)
            Dim result As New List(Of String)()
            ' A limit of one line or fewer uses the title cap; any larger limit uses the message
            ' cap.
            Dim normalized = NormalizeText(text, If(maxLines <= 1, MaxTitleLength, MaxMessageLength))

            ' Empty text or a missing paint yields an empty list rather than an exception.
            If normalized.Length = 0 OrElse paint Is Nothing Then Return result

            ' Width is floored at 12 px and the line limit at 1, so wrapping still proceeds for
            ' zero or negative inputs.
            Dim width = Math.Max(12.0F, maxWidthPx)
            Dim lineLimit = Math.Max(1, maxLines)
            Dim rawLines = normalized.Split(New String() {ControlChars.Lf}, StringSplitOptions.None)

            For Each rawLine In rawLines
                AddWrappedLine(result, rawLine, paint, width, lineLimit)

                ' AddWrappedLine already refuses to add past the limit; this stops further source
                ' lines from being processed. The RemoveRange below is only a guard.
                If result.Count >= lineLimit Then Exit For
            Next

            If result.Count > lineLimit Then result.RemoveRange(lineLimit, result.Count - lineLimit)

            ' The ellipsis step runs only once the limit is reached. FitLastLine changes that line
            ' only if it is itself wider than the width, for example a single overlong word.
            If result.Count = lineLimit AndAlso result.Count > 0 Then
                result(result.Count - 1) = FitLastLine(result(result.Count - 1), paint, width)
            End If

            Return result
        End Function

        Friend Shared Function ResolveTextIsRtl(title As String,
                                                message As String) As Boolean
            ' Title and message are joined with a space so one direction test covers both.
            Dim sample = ((If(title, String.Empty)) & " " & (If(message, String.Empty))).Trim()

            If sample.Length = 0 Then Return Localization.DRAVOLIOLocalization.IsCurrentRightToLeft()

            Try
                Return DRAVOLIOShapedText.IsRtl(sample)
            Catch ex As Exception
                ' A shaping failure is passed to the silencer and the localization direction is
                ' used instead of propagating the exception.
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex, Nothing)
                Return Localization.DRAVOLIOLocalization.IsCurrentRightToLeft()
            End Try
        End Function

        Friend Shared Function HasSemanticTonePolicy() As Boolean
            Return True
        End Function

        Friend Shared Function HasOfficialIconPolicy() As Boolean
            Return True
        End Function

        Friend Shared Function HasWrappingPolicy() As Boolean
            Return True
        End Function

        Friend Shared Function HasIntegratedAccentShapePolicy() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoParallelNotificationRoute() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Neutral maps to "Status"; Info and unknown tones map to "Information".
        ''' </summary>
        Private Shared Function ResolveDefaultTitle(tone As DRAVOLIOToastTone) As String
            Select Case NormalizeTone(tone)
                Case DRAVOLIOToastTone.Success : Return "Success"
                Case DRAVOLIOToastTone.Warning : Return "Warning"
                Case DRAVOLIOToastTone.Danger : Return "Error"
                Case DRAVOLIOToastTone.Neutral : Return "Status"
                Case Else : Return "Information"
            End Select
        End Function

        Private Shared Sub AddWrappedLine(result As List(Of String),
                                          line As String,
                                          paint As SkiaSharp.SKPaint,
                                          maxWidthPx As Single,
                                          maxLines As Integer)
            ' Returns without adding anything when the list is already full, so callers can invoke
            ' it once per source line.
            If result Is Nothing OrElse paint Is Nothing OrElse result.Count >= maxLines Then Return

            Dim source = CollapseSpaces(If(line, String.Empty)).Trim()
            If source.Length = 0 Then Return

            Dim words = source.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim segment = String.Empty

            For Each word In words
                Dim candidate = If(segment.Length = 0, word, segment & " " & word)

                ' A word starting an empty segment is accepted even if it is too wide, so an
                ' overlong word gets its own line. For example, at width 100, if "aaa bbb"
                ' measures 120, "aaa" is emitted and "bbb" starts the next segment.
                If DRAVOLIOShapedText.MeasureWidth(candidate, paint) <= maxWidthPx OrElse segment.Length = 0 Then
                    segment = candidate
                    Continue For
                End If

                result.Add(segment)

                ' When the limit is hit mid-line, the remaining words are dropped.
                If result.Count >= maxLines Then Exit For

                segment = word
            Next

            ' The unfinished segment is flushed only if room remains.
            If segment.Length > 0 AndAlso result.Count < maxLines Then result.Add(segment)
        End Sub

        Private Shared Function FitLastLine(value As String,
                                            paint As SkiaSharp.SKPaint,
                                            maxWidthPx As Single) As String
            Dim source = If(value, String.Empty)

            If source.Length = 0 OrElse paint Is Nothing Then Return source
            If DRAVOLIOShapedText.MeasureWidth(source, paint) <= maxWidthPx Then Return source

            ' Only a line that overflows the width is ellipsized by FitEllipsis.
            Return DRAVOLIOTextCore.FitEllipsis(source, maxWidthPx, paint)
        End Function

        Private Shared Function CollapseSpaces(value As String) As String
            If String.IsNullOrEmpty(value) Then Return String.Empty

            Dim builder As New StringBuilder(value.Length)
            Dim lastWasSpace As Boolean

            For Each ch In value
                ' Char.IsWhiteSpace is true for Lf, so this check must come first to keep line
                ' breaks from becoming spaces.
                If ch = ControlChars.Lf Then
                    builder.Append(ch)
                    lastWasSpace = False
                    Continue For
                End If

                ' A whitespace run such as a tab followed by spaces becomes a single space.
                If Char.IsWhiteSpace(ch) Then
                    If Not lastWasSpace Then builder.Append(" "c)

                    lastWasSpace = True
                    Continue For
                End If

                builder.Append(ch)
                lastWasSpace = False
            Next

            Return builder.ToString()
        End Function
    End Class
End Namespace
