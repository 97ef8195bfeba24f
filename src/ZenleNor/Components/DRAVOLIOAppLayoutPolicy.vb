' Shared helpers for the app layout's text, mode summary, theme colors and readiness guards. The
' text normalizers all run NormalizeText, fall back to a default when the result is empty, and
' then cut to a per-field limit with ClampText. ResolveMode and BuildSummary turn a width and
' panel flags into a bullet-separated description. The color resolvers fall from the context's
' themes to fixed colors. DRAVOLIOAppLayoutReadinessManifest.CreateDefault reads the guard
' functions.
Imports ZenleNor.Diagnostics
Imports ZenleNor.Localization
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOAppLayoutPolicy

        ''' <summary>
        ''' There are no instances; every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

#Region "Text"

        ''' <summary>
        ''' The limits are 64 characters for the title, 56 for a section title, 140 for section text
        ''' and 110 for status. ClampText keeps the result, ellipsis included, within each limit.
        ''' </summary>
        Friend Shared Function NormalizeTitle(value As String) As String
            Dim text As String = NormalizeText(value)
            If text.Length = 0 Then Return AppLayoutTokens.DefaultTitle
            Return ClampText(text, 64)
        End Function

        ''' <summary>
        ''' The fallback is returned as given, without trimming or clamping.
        ''' </summary>
        Friend Shared Function NormalizeSectionTitle(value As String, fallback As String) As String
            Dim text As String = NormalizeText(value)
            If text.Length = 0 Then Return fallback
            Return ClampText(text, 56)
        End Function

        Friend Shared Function NormalizeSectionText(value As String, fallback As String) As String
            Dim text As String = NormalizeText(value)
            If text.Length = 0 Then Return fallback
            Return ClampText(text, 140)
        End Function

        Friend Shared Function NormalizeStatusText(value As String) As String
            Dim text As String = NormalizeText(value)
            If text.Length = 0 Then Return AppLayoutTokens.DefaultStatusText
            Return ClampText(text, 110)
        End Function

        ''' <summary>
        ''' Nothing becomes an empty string, and whitespace is trimmed from both ends. Only runs of
        ''' the space character are collapsed inside the text, so tabs and newlines in the middle
        ''' stay.
        ''' </summary>
        Friend Shared Function NormalizeText(value As String) As String
            If value Is Nothing Then Return String.Empty

            Dim text As String = value.Trim()
            If text.Length = 0 Then Return String.Empty

            ' A single Replace pass halves each run of spaces rather than collapsing it, so "a
            ' b" becomes "a  b" and needs a second pass to reach "a b".
            Do While text.Contains("  ")
                text = text.Replace("  ", " ")
            Loop

            Return text
        End Function

        ''' <summary>
        ''' Nothing becomes an empty string, and a maxLength of zero or less means no limit.
        ''' Otherwise the text keeps maxLength − 1 characters plus "…", so a 70-character title
        ''' clamped to 64 returns 63 characters and the ellipsis.
        ''' </summary>
        Friend Shared Function ClampText(value As String, maxLength As Integer) As String
            Dim text As String = If(value, String.Empty)
            If maxLength <= 0 OrElse text.Length <= maxLength Then Return text
            Return text.Substring(0, Math.Max(0, maxLength - 1)) & "…"
        End Function

#End Region

#Region "Summary"

        ''' <summary>
        ''' The comparisons are strict, so 720 gives "Balanced" and 1040 gives "Wide". A NaN width
        ''' fails both tests and also gives "Wide".
        ''' </summary>
        Friend Shared Function ResolveMode(widthDip As Single) As String
            If widthDip < AppLayoutTokens.MediumBreakpointDip Then Return "Compact"
            If widthDip < AppLayoutTokens.WideBreakpointDip Then Return "Balanced"
            Return "Wide"
        End Function

        ''' <summary>
        ''' For example, width 800 with navigation, no details and a status bar returns "Balanced •
        ''' nav • no details • status".
        ''' </summary>
        Friend Shared Function BuildSummary(widthDip As Single,
                                            showNavigation As Boolean,
                                            showDetails As Boolean,
                                            showStatus As Boolean) As String

            Dim mode As String = ResolveMode(widthDip)
            Dim navText As String = If(showNavigation, "nav", "no nav")
            Dim detailsText As String = If(showDetails, "details", "no details")
            Dim statusText As String = If(showStatus, "status", "no status")

            Return mode & " • " & navText & " • " & detailsText & " • " & statusText

        End Function

#End Region

#Region "Theme values"

        ''' <summary>
        ''' Any exception from the localization lookup goes to the silencer, and the layout is then
        ''' treated as left-to-right.
        ''' </summary>
        Friend Shared Function ResolveRightToLeft() As Boolean
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOAppLayoutPolicy) & "." & NameOf(ResolveRightToLeft), NameOf(ResolveRightToLeft))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The order is the brand primary color, then the semantic Info color, then a fixed RGB
        ''' color when the context or both themes are missing.
        ''' </summary>
        Friend Shared Function ResolveAccentColor(ctx As JalriRexContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
            Return New SkiaSharp.SKColor(64, 132, 246)
        End Function

        ''' <summary>
        ''' Both branches apply TextAlpha, so only the base color depends on whether a text theme is
        ''' present.
        ''' </summary>
        Friend Shared Function ResolvePrimaryTextColor(ctx As JalriRexContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.PrimaryText.WithAlpha(AppLayoutTokens.TextAlpha)
            End If
            Return Color.Text.Primary.WithAlpha(AppLayoutTokens.TextAlpha)
        End Function

        Friend Shared Function ResolveMutedTextColor(ctx As JalriRexContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText.WithAlpha(AppLayoutTokens.MutedTextAlpha)
            End If
            Return Color.Text.Secondary.WithAlpha(AppLayoutTokens.MutedTextAlpha)
        End Function

#End Region

#Region "Responsibility guards"

        ''' <summary>
        ''' Each guard returns a constant True. CreateDefault copies these results into the
        ''' manifest's flags and status.
        ''' </summary>
        Friend Shared Function HasNoRouterPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoPageHostOwnershipPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoChildHostingPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoPersistencePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoNativeShellPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function

#End Region

    End Class

End Namespace
