' Collects the stateless rules the dashboard grid applies to its text, indexes and colors. These
' cover cleanup and length limits for titles, values, captions and keys, clamping of indexes and
' spans, keeping a selected item inside a scrolled window, fitting columns, the summary string,
' and theme colors with built-in fallbacks. Every member is Shared, and the private constructor
' prevents instances. The Has… functions return constant True; CreateDefault in the readiness
' manifest reads them to fill its flags.
Option Explicit On
Option Strict On

Imports ZenleNor.Localization
Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIODashboardGridPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A blank or Nothing title becomes "Dashboard"; any other title is normalized and limited
        ''' to 64 characters. Widget titles below follow the same pattern with "Widget" and 72
        ''' characters.
        ''' </summary>
        Friend Shared Function NormalizeTitle(value As String) As String
            Dim text = NormalizeText(value)
            If text.Length = 0 Then Return "Dashboard"

            Return ClampText(text, 64)
        End Function

        Friend Shared Function NormalizeWidgetTitle(value As String) As String
            Dim text = NormalizeText(value)
            If text.Length = 0 Then Return "Widget"

            Return ClampText(text, 72)
        End Function

        ''' <summary>
        ''' Values and captions get no placeholder, so blank input stays empty.
        ''' </summary>
        Friend Shared Function NormalizeValue(value As String) As String
            Return ClampText(NormalizeText(value), 48)
        End Function

        Friend Shared Function NormalizeCaption(value As String) As String
            Return ClampText(NormalizeText(value), 96)
        End Function

        ''' <summary>
        ''' A blank key becomes fallbackPrefix plus the ordinal in invariant digits, with ordinals
        ''' below 1 treated as 1, so ("", "w", 0) gives "w1". Spaces then become hyphens, so "Net
        ''' sales" becomes "Net-sales".
        ''' </summary>
        Friend Shared Function NormalizeKey(value As String, fallbackPrefix As String, ordinal As Integer) As String
            Dim text = NormalizeText(value)
            If text.Length = 0 Then text = fallbackPrefix & Math.Max(1, ordinal).ToString(System.Globalization.CultureInfo.InvariantCulture)
            text = text.Replace(" "c, "-"c)
            Return ClampText(text, 64)
        End Function

        ''' <summary>
        ''' Trims the ends, then keeps replacing double spaces until none remain, so "  a    b "
        ''' becomes "a b". Only space characters inside the text are collapsed; tabs and other inner
        ''' whitespace stay as they are.
        ''' </summary>
        Friend Shared Function NormalizeText(value As String) As String
            If value Is Nothing Then Return String.Empty

            Dim text = value.Trim()
            If text.Length = 0 Then Return String.Empty

            Do While text.Contains("  ")
                text = text.Replace("  ", " ")
            Loop

            Return text
        End Function

        ''' <summary>
        ''' Text that is too long keeps maxLength - 1 characters plus an ellipsis, so the result is
        ''' exactly maxLength long; a 70-character title at 64 keeps 63 characters plus "…". A
        ''' maxLength of zero or less turns the limit off, and Nothing becomes empty.
        ''' </summary>
        Friend Shared Function ClampText(value As String, maxLength As Integer) As String
            Dim text = If(value, String.Empty)
            If maxLength <= 0 OrElse text.Length <= maxLength Then Return text

            Return text.Substring(0, Math.Max(0, maxLength - 1)) & "…"
        End Function

        ''' <summary>
        ''' Returns -1 for an empty collection; otherwise it pins the index into 0..count-1.
        ''' </summary>
        Friend Shared Function ClampIndex(index As Integer, count As Integer) As Integer
            If count <= 0 Then Return -1
            If index < 0 Then Return 0
            If index >= count Then Return count - 1
            Return index
        End Function

        ''' <summary>
        ''' The lower bound is checked first, so a value below 1 returns 1 even when maxValue is
        ''' smaller than 1.
        ''' </summary>
        Friend Shared Function ClampSpan(value As Integer, maxValue As Integer) As Integer
            If value < 1 Then Return 1
            If value > maxValue Then Return maxValue
            Return value
        End Function

        ''' <summary>
        ''' Unlike the plan's method, the bounds come straight from the tokens rather than from a
        ''' mode, and a dpi of 0.01 or less counts as 1.0. There is also no shortcut for tiny
        ''' widths, so a zero width yields the token minimum.
        ''' </summary>
        Friend Shared Function ResolveColumnCount(widthPx As Single, dpi As Single) As Integer
            Dim scale = If(dpi <= 0.01F, 1.0F, dpi)
            Dim value = CInt(Math.Floor(widthPx / scale / Values.DashboardGridTokens.CellMinWidthDip))
            If value < Values.DashboardGridTokens.MinColumns Then Return Values.DashboardGridTokens.MinColumns
            If value > Values.DashboardGridTokens.MaxColumns Then Return Values.DashboardGridTokens.MaxColumns
            Return value
        End Function

        ''' <summary>
        ''' Returns the first index of a window of visibleCount items that contains the clamped
        ''' index. It moves the window only as far as needed and never past count - visibleCount.
        ''' With count 10 and visibleCount 4, index 6 from first 0 gives 3; index 9 from first 8 is
        ''' already inside but is pulled back to 6.
        ''' </summary>
        Friend Shared Function EnsureVisibleIndex(index As Integer, firstIndex As Integer, count As Integer, visibleCount As Integer) As Integer
            If count <= 0 OrElse visibleCount <= 0 Then Return 0

            Dim resolvedIndex = ClampIndex(index, count)
            Dim resolvedFirst = Math.Max(0, firstIndex)
            Dim maxFirst = Math.Max(0, count - visibleCount)

            If resolvedIndex < resolvedFirst Then resolvedFirst = resolvedIndex
            If resolvedIndex >= resolvedFirst + visibleCount Then resolvedFirst = resolvedIndex - visibleCount + 1
            If resolvedFirst > maxFirst Then resolvedFirst = maxFirst
            If resolvedFirst < 0 Then resolvedFirst = 0

            Return resolvedFirst
        End Function

        ''' <summary>
        ''' Any failure while asking localization for the text direction is passed to the silencer,
        ''' labeled with this method's name, and reported as left-to-right.
        ''' </summary>
        Friend Shared Function ResolveRightToLeft() As Boolean
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIODashboardGridPolicy.ResolveRightToLeft")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Shows a 1-based position over the count, formatted in the current culture, so (5, 2)
        ''' gives "3 / 5 widgets" and (1, 0) gives "1 / 1 widget". A negative selection shows as 1,
        ''' and a count of zero or less gives "0 widgets".
        ''' </summary>
        Friend Shared Function BuildSummary(widgetCount As Integer, selectedIndex As Integer) As String
            If widgetCount <= 0 Then Return "0 widgets"

            Dim selected = Math.Max(0, selectedIndex) + 1
            Dim noun = If(widgetCount = 1, "widget", "widgets")
            Return selected.ToString(System.Globalization.CultureInfo.CurrentCulture) & " / " & widgetCount.ToString(System.Globalization.CultureInfo.CurrentCulture) & " " & noun
        End Function

        ''' <summary>
        ''' The brand primary color wins over the semantic info color; a Nothing context or missing
        ''' themes fall back to a fixed color.
        ''' </summary>
        Friend Shared Function ResolveAccentColor(ctx As Theming.JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info

            Return New SKColor(64, 132, 246)
        End Function

        ''' <summary>
        ''' Both text colors take the theme color when a text theme exists, otherwise a built-in
        ''' default, and always apply the matching alpha token.
        ''' </summary>
        Friend Shared Function ResolvePrimaryTextColor(ctx As Theming.JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText.WithAlpha(Values.DashboardGridTokens.TextAlpha)
            Return Values.Color.Text.Primary.WithAlpha(Values.DashboardGridTokens.TextAlpha)
        End Function

        Friend Shared Function ResolveMutedTextColor(ctx As Theming.JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.SecondaryText.WithAlpha(Values.DashboardGridTokens.MutedTextAlpha)
            Return Values.Color.Text.Secondary.WithAlpha(Values.DashboardGridTokens.MutedTextAlpha)
        End Function

        ''' <summary>
        ''' CreateDefault in the readiness manifest reads these constant answers. If any of them
        ''' returned False, the manifest's status would change to the matching blocked value.
        ''' </summary>
        Friend Shared Function HasNoDataRefreshPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoChartEnginePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoStoragePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoProviderPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoResponsiveShellOwnershipPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function
    End Class

End Namespace
