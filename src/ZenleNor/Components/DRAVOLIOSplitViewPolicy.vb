' Applies the split view's text, ratio, direction and color rules, so controls and layout code get
' normalized values instead of raw input. Text passes through NormalizeText, which trims and
' collapses spaces, and then ClampText, which shortens it with an ellipsis; the title, pane-title
' and pane-text helpers add a fallback and a length limit. Pane ratios are clamped one by one,
' then scaled together so the two side panes never take more than the combined cap. The color
' helpers fall back from theme objects to fixed values when the context or one of its themes is
' null.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOSplitViewPolicy
        Private Sub New()
        End Sub

        Friend Shared Function NormalizeTitle(value As String) As String
            Dim normalized = NormalizeText(value)
            ' An empty or whitespace-only title yields this literal, not
            ' SplitViewTokens.DefaultTitle.
            If normalized.Length = 0 Then Return "Split view"
            Return ClampText(normalized, 64)
        End Function

        Friend Shared Function NormalizePaneTitle(value As String, fallback As String) As String
            Dim normalized = NormalizeText(value)
            If normalized.Length = 0 Then Return fallback
            Return ClampText(normalized, 48)
        End Function

        Friend Shared Function NormalizePaneText(value As String, fallback As String) As String
            Dim normalized = NormalizeText(value)
            If normalized.Length = 0 Then Return fallback
            Return ClampText(normalized, 130)
        End Function

        ''' <summary>
        ''' Null, empty and whitespace-only input all return an empty string, which the callers
        ''' treat as "use the fallback".
        ''' </summary>
        Friend Shared Function NormalizeText(value As String) As String
            If value Is Nothing Then Return String.Empty
            Dim normalized = value.Trim()
            If normalized.Length = 0 Then Return String.Empty

            ' Each pass halves runs of spaces, so "a    b" becomes "a  b" and then "a b". Only the
            ' space character is collapsed; tabs and other whitespace stay.
            Do While normalized.Contains("  ")
                normalized = normalized.Replace("  ", " ")
            Loop

            Return normalized
        End Function

        Friend Shared Function ClampText(value As String, maxLength As Integer) As String
            Dim normalized = If(value, String.Empty)
            ' A maxLength of zero or less means no limit.
            If maxLength <= 0 OrElse normalized.Length <= maxLength Then Return normalized
            ' The result is exactly maxLength characters long: a 70-character title with a limit
            ' of 64 becomes 63 characters plus "…".
            Return normalized.Substring(0, Math.Max(0, maxLength - 1)) & "…"
        End Function

        Friend Shared Function ClampRatio(value As Single) As Single
            ' A non-finite value maps to the left default of 0.26 even when the right ratio is
            ' being clamped.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return SplitViewTokens.DefaultLeftRatio
            If value < SplitViewTokens.MinPaneRatio Then Return SplitViewTokens.MinPaneRatio
            If value > SplitViewTokens.MaxPaneRatio Then Return SplitViewTokens.MaxPaneRatio
            Return value
        End Function

        Friend Shared Sub NormalizeSideRatios(ByRef leftRatio As Single,
                                              ByRef rightRatio As Single)
            leftRatio = ClampRatio(leftRatio)
            rightRatio = ClampRatio(rightRatio)

            ' Both ratios are clamped first, so the sum can only exceed the cap when both are
            ' large.
            Dim combined = leftRatio + rightRatio
            If combined <= SplitViewTokens.MaxCombinedSideRatio Then Return

            ' The scaling keeps the proportion between the sides. For example, 0.42 and 0.42 sum
            ' to 0.84, the scale is 0.7 / 0.84 ≈ 0.833, and each side becomes 0.35. The re-clamp
            ' keeps each side inside the 0.14–0.42 range.
            Dim scale = SplitViewTokens.MaxCombinedSideRatio / combined
            leftRatio = ClampRatio(leftRatio * scale)
            rightRatio = ClampRatio(rightRatio * scale)
        End Sub

        Friend Shared Function BuildSummary(leftCollapsed As Boolean,
                                            rightCollapsed As Boolean,
                                            leftRatio As Single,
                                            rightRatio As Single) As String
            ' The ratio is shown as a whole percentage formatted in the current culture; for
            ' example, (False, True, 0.26, 0.3) gives "left 26% / right collapsed".
            Dim leftText = If(leftCollapsed, "left collapsed", "left " & Math.Round(CDbl(leftRatio * 100.0F)).ToString(CultureInfo.CurrentCulture) & "%")
            Dim rightText = If(rightCollapsed, "right collapsed", "right " & Math.Round(CDbl(rightRatio * 100.0F)).ToString(CultureInfo.CurrentCulture) & "%")
            Return leftText & " / " & rightText
        End Function

        Friend Shared Function ResolveRightToLeft() As Boolean
            ' If the localization lookup throws, the exception goes to the silencer and the layout
            ' falls back to left-to-right.
            Try
                Return Localization.DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOSplitViewPolicy.ResolveRightToLeft", "ResolveRightToLeft")
                Return False
            End Try
        End Function

        Friend Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
            ' The brand primary color comes first, then the semantic Info color, then a fixed blue
            ' when the context or both themes are null.
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If
            Return New SKColor(64, 132, 246)
        End Function

        Friend Shared Function ResolvePrimaryTextColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                ' The theme color's own alpha is replaced, so primary text always draws at the
                ' TextAlpha opacity whatever the theme supplies.
                Return ctx.TextColorTheme.PrimaryText.WithAlpha(SplitViewTokens.TextAlpha)
            End If
            Return Values.Color.Text.Primary.WithAlpha(SplitViewTokens.TextAlpha)
        End Function

        Friend Shared Function ResolveMutedTextColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                ' Muted text keeps the theme's secondary color but always uses MutedTextAlpha in
                ' place of the theme's own alpha.
                Return ctx.TextColorTheme.SecondaryText.WithAlpha(SplitViewTokens.MutedTextAlpha)
            End If
            Return Values.Color.Text.Secondary.WithAlpha(SplitViewTokens.MutedTextAlpha)
        End Function

        ''' <summary>
        ''' These constant flags feed DRAVOLIOSplitViewReadinessManifest.CreateDefault. Any of them
        ''' returning False switches that status to a blocked value.
        ''' </summary>
        Friend Shared Function HasNoDockLayoutEnginePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoChildHostingPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoShellRouterPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoPersistencePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoNativePanelPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function
    End Class
End Namespace
