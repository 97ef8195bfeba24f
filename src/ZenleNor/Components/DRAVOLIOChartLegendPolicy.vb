' Holds the shared rules for legend content and appearance: text cleanup and truncation for
' titles, labels, values and keys, index clamping and scroll-window calculation for selection, the
' summary string, reading direction, and colours taken from the theme context with fixed
' fallbacks. Every member is shared and the constructor is private, so the class serves only as a
' set of functions. The Normalize methods run NormalizeText first and ClampText last, so their
' output is trimmed, has no doubled spaces and fits its length limit. A group of functions
' returning True feeds the readiness manifest.
Imports System
Imports System.Globalization
Imports ZenleNor.Diagnostics
Imports ZenleNor.Localization
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOChartLegendPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Empty or whitespace-only titles get a default; other titles are cut to 64 characters,
        ''' including the ellipsis.
        ''' </summary>
        Friend Shared Function NormalizeTitle(value As String) As String
            Dim resolved = NormalizeText(value)
            If resolved.Length = 0 Then
                Return "Chart legend"
            End If

            Return ClampText(resolved, 64)
        End Function

        ''' <summary>
        ''' Same pattern as titles, with its own default and a 72-character limit.
        ''' </summary>
        Friend Shared Function NormalizeLabel(value As String) As String
            Dim resolved = NormalizeText(value)
            If resolved.Length = 0 Then
                Return "Series"
            End If

            Return ClampText(resolved, 72)
        End Function

        ''' <summary>
        ''' Unlike titles and labels, an empty value stays empty so that no placeholder appears in
        ''' the value column; the limit is 42.
        ''' </summary>
        Friend Shared Function NormalizeValueText(value As String) As String
            Return ClampText(NormalizeText(value), 42)
        End Function

        ''' <summary>
        ''' A blank key becomes the prefix plus a one-based ordinal, with ordinals below 1 raised to
        ''' 1, so prefix "item" with ordinal 0 gives "item1". Spaces turn into hyphens after that,
        ''' including any in the prefix, and the 64-character cap can leave an ellipsis in the key.
        ''' </summary>
        Friend Shared Function NormalizeKey(value As String, fallbackPrefix As String, ordinal As Integer) As String
            Dim resolved = NormalizeText(value)
            If resolved.Length = 0 Then
                resolved = fallbackPrefix & Math.Max(1, ordinal).ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If

            resolved = resolved.Replace(" "c, "-"c)
            Return ClampText(resolved, 64)
        End Function

        Friend Shared Function NormalizeText(value As String) As String
            If value Is Nothing Then
                Return String.Empty
            End If

            Dim normalized = value.Trim()
            ' Replace makes one pass, so long runs need repeated passes: four spaces become two,
            ' then one. Only the space character is collapsed; tabs and other whitespace inside
            ' the text are left alone.
            While normalized.Contains("  ")
                normalized = normalized.Replace("  ", " ")
            End While

            Return normalized
        End Function

        Friend Shared Function ClampText(value As String, maxLength As Integer) As String
            Dim resolved = If(value, String.Empty)
            If maxLength <= 0 OrElse resolved.Length <= maxLength Then
                Return resolved
            End If

            ' Keeps maxLength - 1 characters and appends an ellipsis, so the result is exactly
            ' maxLength long; a 70-character title with limit 64 keeps 63 characters plus the
            ' ellipsis. A limit of zero or less turns clamping off.
            Return resolved.Substring(0, Math.Max(0, maxLength - 1)) & "…"
        End Function

        ''' <summary>
        ''' Returns -1 when there is nothing to select; otherwise it pins the index into 0..count-1.
        ''' </summary>
        Friend Shared Function ClampIndex(index As Integer, count As Integer) As Integer
            If count <= 0 Then
                Return -1
            End If

            If index < 0 Then
                Return 0
            End If

            If index >= count Then
                Return count - 1
            End If

            Return index
        End Function

        ''' <summary>
        ''' Finds the first row of the visible window so the selected row is shown while moving the
        ''' window as little as possible. With count 10, visibleCount 4, firstIndex 0 and index 7,
        ''' the selection lies past the window, so the start becomes 4; index 9 gives 6, which is
        ''' also the largest allowed start. An empty list or window returns 0.
        ''' </summary>
        Friend Shared Function EnsureVisibleIndex(index As Integer,
                                              firstIndex As Integer,
                                              count As Integer,
                                              visibleCount As Integer) As Integer
            If count <= 0 OrElse visibleCount <= 0 Then
                Return 0
            End If

            Dim selected = ClampIndex(index, count)
            Dim nextFirst = Math.Max(0, firstIndex)
            Dim maxFirst = Math.Max(0, count - visibleCount)
            If selected < nextFirst Then
                nextFirst = selected
            End If
            If selected >= nextFirst + visibleCount Then
                nextFirst = selected - visibleCount + 1
            End If
            If nextFirst > maxFirst Then
                nextFirst = maxFirst
            End If
            If nextFirst < 0 Then
                nextFirst = 0
            End If
            Return nextFirst
        End Function

        Friend Shared Function BuildSummary(itemCount As Integer, selectedIndex As Integer) As String
            If itemCount <= 0 Then
                Return "0 items"
            End If

            Dim itemLabel = If(itemCount = 1, "item", "items")
            ' Numbers use the current culture, and the selection is shown one-based, so itemCount
            ' 5 with selectedIndex 2 gives "3 / 5 items"; a negative index leaves the position
            ' out.
            Dim count = itemCount.ToString(System.Globalization.CultureInfo.CurrentCulture)
            If selectedIndex < 0 Then
                Return count & " " & itemLabel
            End If

            Return (selectedIndex + 1).ToString(System.Globalization.CultureInfo.CurrentCulture) & " / " & count & " " & itemLabel
        End Function

        Friend Shared Function ResolveRightToLeft() As Boolean
            ' Any failure while reading the culture's direction goes to the silencer and is
            ' treated as left-to-right so layout can continue.
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOChartLegendPolicy.ResolveRightToLeft", "ResolveRightToLeft")
                Return False
            End Try
        End Function

        Friend Shared Function ResolveAccentColor(ctx As JalriRexContext) As SkiaSharp.SKColor
            ' Brand primary comes first, then the semantic info colour, then a fixed colour when
            ' the context or both themes are missing.
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If

            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If

            Return New SkiaSharp.SKColor(64, 132, 246)
        End Function

        Friend Shared Function ResolvePrimaryTextColor(ctx As JalriRexContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                ' Theme text and the fallback text colour get the same token alpha, so the opacity
                ' does not depend on which source is used.
                Return ctx.TextColorTheme.PrimaryText.WithAlpha(ChartLegendTokens.TextAlpha)
            End If

            Return Color.Text.Primary.WithAlpha(ChartLegendTokens.TextAlpha)
        End Function

        Friend Shared Function ResolveMutedTextColor(ctx As JalriRexContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText.WithAlpha(ChartLegendTokens.MutedTextAlpha)
            End If

            Return Color.Text.Secondary.WithAlpha(ChartLegendTokens.MutedTextAlpha)
        End Function

        Friend Shared Function ResolveSwatchColor(colorArgb As UInteger,
                                              index As Integer,
                                              accent As SkiaSharp.SKColor) As SkiaSharp.SKColor
            ' A non-zero ARGB value is used as given; zero means no colour was set, so the row
            ' takes a palette colour by position.
            If colorArgb <> 0UI Then
                Return New SkiaSharp.SKColor(colorArgb)
            End If

            ' Math.Abs lets negative indices reuse the palette, and the modulo repeats it every
            ' eight rows, so index 9 maps to slot 1 and index -3 to slot 3. Slot 0 uses the
            ' accent, so the first series matches the theme.
            Select Case Math.Abs(index) Mod 8
                Case 0
                    Return accent
                Case 1
                    Return New SkiaSharp.SKColor(34, 197, 94)
                Case 2
                    Return New SkiaSharp.SKColor(245, 158, 11)
                Case 3
                    Return New SkiaSharp.SKColor(168, 85, 247)
                Case 4
                    Return New SkiaSharp.SKColor(236, 72, 153)
                Case 5
                    Return New SkiaSharp.SKColor(14, 165, 233)
                Case 6
                    Return New SkiaSharp.SKColor(239, 68, 68)
                Case Else
                    Return New SkiaSharp.SKColor(100, 116, 139)
            End Select
        End Function

        ''' <summary>
        ''' These functions return True unconditionally; CreateDefault in the readiness manifest
        ''' reads them to set its flags and its status.
        ''' </summary>
        Friend Shared Function HasNoChartRendererPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoAnalyticsPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoProviderPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoStoragePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function
    End Class
End Namespace
