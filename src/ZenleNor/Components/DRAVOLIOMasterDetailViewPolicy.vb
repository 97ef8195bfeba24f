' Stateless rules that the master-detail view uses for text, selection and colors. The text
' helpers first trim and collapse spaces through NormalizeText, substitute a default when the
' result is empty, then cut to a per-field limit through ClampText. SplitDetailLines word-wraps on
' top of the detail normalizer. The index helpers keep selection and scrolling in range, the color
' helpers walk the context's themes down to fixed fallbacks, and the constant Has checks feed the
' readiness manifest.
Imports System.Globalization
Imports SkiaSharp
Imports ZenleNor.Localization
Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOMasterDetailViewPolicy
        Private Sub New()
        End Sub

        Friend Shared Function NormalizeTitle(value As String) As String
            Dim safe = NormalizeText(value)
            If safe.Length = 0 Then Return "Master detail"
            Return ClampText(safe, 64)
        End Function

        Friend Shared Function NormalizeItemTitle(value As String) As String
            Dim safe = NormalizeText(value)
            If safe.Length = 0 Then Return "Item"
            Return ClampText(safe, 72)
        End Function

        Friend Shared Function NormalizeSubtitle(value As String) As String
            Return ClampText(NormalizeText(value), 96)
        End Function

        ''' <summary>
        ''' An empty detail title borrows the item title through NormalizeItemTitle, so an empty
        ''' fallback also ends as "Item"; the result is then clamped to 96.
        ''' </summary>
        Friend Shared Function NormalizeDetailTitle(value As String, fallback As String) As String
            Dim safe = NormalizeText(value)
            If safe.Length = 0 Then safe = NormalizeItemTitle(fallback)
            Return ClampText(safe, 96)
        End Function

        Friend Shared Function NormalizeDetailText(value As String) As String
            Dim safe = NormalizeText(value)
            If safe.Length = 0 Then
                Return "Select a master item to review its product-facing details. Applications own data loading and actions."
            End If
            Return ClampText(safe, 420)
        End Function

        Friend Shared Function NormalizeBadgeText(value As String) As String
            Return ClampText(NormalizeText(value), 18)
        End Function

        ''' <summary>
        ''' Empty input becomes the prefix plus a 1-based ordinal, with an ordinal of 0 or less
        ''' counted as 1. Spaces then become hyphens: "  Order   Lines " gives "Order-Lines", and
        ''' Nothing with prefix "item" and ordinal 0 gives "item1".
        ''' </summary>
        Friend Shared Function NormalizeKey(value As String, fallbackPrefix As String, ordinal As Integer) As String
            Dim safe = NormalizeText(value)
            If safe.Length = 0 Then safe = fallbackPrefix & Math.Max(1, ordinal).ToString(CultureInfo.InvariantCulture)
            safe = safe.Replace(" "c, "-"c)
            Return ClampText(safe, 64)
        End Function

        ''' <summary>
        ''' Only the space character is collapsed. The loop repeats because one Replace pass only
        ''' halves a run: four spaces become two, then one.
        ''' </summary>
        Friend Shared Function NormalizeText(value As String) As String
            If value Is Nothing Then Return String.Empty
            Dim safe = value.Trim()
            If safe.Length = 0 Then Return String.Empty
            Do While safe.Contains("  ")
                safe = safe.Replace("  ", " ")
            Loop
            Return safe
        End Function

        ''' <summary>
        ''' Over-long text keeps maxLength − 1 characters plus an ellipsis, so the result is exactly
        ''' maxLength long: 70 characters at 64 gives 63 plus "…". A limit of 0 or less disables
        ''' clamping.
        ''' </summary>
        Friend Shared Function ClampText(value As String, maxLength As Integer) As String
            Dim safe = If(value, String.Empty)
            If maxLength <= 0 OrElse safe.Length <= maxLength Then Return safe
            Return safe.Substring(0, Math.Max(0, maxLength - 1)) & "…"
        End Function

        ''' <summary>
        ''' Returns -1 only for an empty list; otherwise it pins index into [0, count − 1].
        ''' </summary>
        Friend Shared Function ClampIndex(index As Integer, count As Integer) As Integer
            If count <= 0 Then Return -1
            If index < 0 Then Return 0
            If index >= count Then Return count - 1
            Return index
        End Function

        ''' <summary>
        ''' Returns the first visible row after scrolling as little as needed to show index. With
        ''' count 10, visible 3, first 0 and index 5, 5 ≥ 0 + 3, so first becomes 5 − 3 + 1 = 3. The
        ''' result is capped at count − visible, here 7.
        ''' </summary>
        Friend Shared Function EnsureVisibleIndex(index As Integer, firstIndex As Integer, count As Integer, visibleCount As Integer) As Integer
            If count <= 0 OrElse visibleCount <= 0 Then Return 0
            Dim target = ClampIndex(index, count)
            Dim nextFirst = Math.Max(0, firstIndex)
            Dim maxFirst = Math.Max(0, count - visibleCount)
            If target < nextFirst Then nextFirst = target
            If target >= nextFirst + visibleCount Then nextFirst = target - visibleCount + 1
            If nextFirst > maxFirst Then nextFirst = maxFirst
            If nextFirst < 0 Then nextFirst = 0
            Return nextFirst
        End Function

        ''' <summary>
        ''' Any failure while reading the culture's direction is passed to the silencer and treated
        ''' as left-to-right.
        ''' </summary>
        Friend Shared Function ResolveRightToLeft() As Boolean
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOMasterDetailViewPolicy.ResolveRightToLeft", NameOf(ResolveRightToLeft))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Shows a 1-based position: itemCount 5 with selectedIndex 2 gives "3 / 5 items". A
        ''' negative selection shows as 1, and digits use the current culture.
        ''' </summary>
        Friend Shared Function BuildSummary(itemCount As Integer, selectedIndex As Integer) As String
            If itemCount <= 0 Then Return "0 items"
            Dim selected = (Math.Max(0, selectedIndex) + 1).ToString(CultureInfo.CurrentCulture)
            Dim total = itemCount.ToString(CultureInfo.CurrentCulture)
            Dim noun = If(itemCount = 1, "item", "items")
            Return selected & " / " & total & " " & noun
        End Function

        ''' <summary>
        ''' Greedy word wrap over normalized text, so empty input wraps the default detail message.
        ''' A word starts a new line only if the current line has text, so a word longer than
        ''' maxChars sits alone unsplit. Words past maxLines are dropped with no ellipsis. "alpha
        ''' beta gamma" at 10 chars and 2 lines gives "alpha beta" and "gamma".
        ''' </summary>
        Friend Shared Function SplitDetailLines(value As String, maxChars As Integer, maxLines As Integer) As List(Of String)
            Dim lines As New List(Of String)()
            Dim safe = NormalizeDetailText(value)
            If maxChars <= 8 OrElse maxLines <= 0 Then
                lines.Add(safe)
                Return lines
            End If
            Dim words = safe.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim current = String.Empty
            For Each word In words
                Dim candidate = If(current.Length = 0, word, current & " " & word)
                If candidate.Length > maxChars AndAlso current.Length > 0 Then
                    lines.Add(current)
                    current = word
                    If lines.Count >= maxLines Then Exit For
                Else
                    current = candidate
                End If
            Next
            If lines.Count < maxLines AndAlso current.Length > 0 Then lines.Add(current)
            If lines.Count = 0 Then lines.Add(safe)
            Return lines
        End Function

        ''' <summary>
        ''' Brand primary wins over the semantic info color; the fixed RGB value is used only when
        ''' the context or both of these themes are missing.
        ''' </summary>
        Friend Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
            Return New SKColor(64, 132, 246)
        End Function

        Friend Shared Function ResolvePrimaryTextColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText.WithAlpha(MasterDetailViewTokens.TextAlpha)
            Return Color.Text.Primary.WithAlpha(MasterDetailViewTokens.TextAlpha)
        End Function

        Friend Shared Function ResolveMutedTextColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.SecondaryText.WithAlpha(MasterDetailViewTokens.MutedTextAlpha)
            Return Color.Text.Secondary.WithAlpha(MasterDetailViewTokens.MutedTextAlpha)
        End Function

        ''' <summary>
        ''' These six checks return a constant True; the manifest's CreateDefault reads them to
        ''' derive its status.
        ''' </summary>
        Friend Shared Function HasNoDataBindingPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoObjectInspectorPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoStoragePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoProviderPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoRouterPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function

    End Class
End Namespace
