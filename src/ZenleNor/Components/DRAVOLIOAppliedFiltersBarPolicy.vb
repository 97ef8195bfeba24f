' Shared helpers that normalize and clamp the bar's strings and build chip and summary text. They
' also estimate chip width, read right-to-left state and pick theme colors with fixed fallbacks.
' The text normalizers share one pattern: NormalizeText, then a default word for empty input, then
' ClampText to a per-field length. The constant flag functions feed the readiness manifest.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports ZenleNor.Diagnostics
Imports ZenleNor.Localization
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components
Friend NotInheritable Class DRAVOLIOAppliedFiltersBarPolicy

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each Normalize function maps Nothing, empty or all-space input to its own default, so
    ''' callers never get an empty string back.
    ''' </summary>
    Friend Shared Function NormalizeTitle(value As String) As String
        Dim safe As String = NormalizeText(value)
        If safe.Length = 0 Then Return "Applied filters"
        Return ClampText(safe, 64)
    End Function

    Friend Shared Function NormalizeSavedViewName(value As String) As String
        Dim safe As String = NormalizeText(value)
        If safe.Length = 0 Then Return "Unsaved view"
        Return ClampText(safe, 64)
    End Function

    Friend Shared Function NormalizeFieldLabel(value As String) As String
        Dim safe As String = NormalizeText(value)
        If safe.Length = 0 Then Return "Field"
        Return ClampText(safe, 42)
    End Function

    Friend Shared Function NormalizeOperatorText(value As String) As String
        Dim safe As String = NormalizeText(value)
        If safe.Length = 0 Then Return "is"
        Return ClampText(safe, 24)
    End Function

    ''' <summary>
    ''' Line feeds become spaces only after whitespace collapsing; the clamp to 68 runs last.
    ''' </summary>
    Friend Shared Function NormalizeValueText(value As String) As String
        Dim safe As String = NormalizeText(value)
        If safe.Length = 0 Then Return "Any"
        Return ClampText(safe.Replace(ControlChars.Lf, " "), 68)
    End Function

    ''' <summary>
    ''' Returns empty for Nothing, then trims. It replaces double spaces until none remain: "a    b"
    ''' becomes "a  b", then "a b". Only space characters collapse; inner tabs are kept.
    ''' </summary>
    Friend Shared Function NormalizeText(value As String) As String
        If value Is Nothing Then Return String.Empty
        Dim safe As String = value.Trim()
        If safe.Length = 0 Then Return String.Empty
        Do While safe.Contains("  ")
            safe = safe.Replace("  ", " ")
        Loop
        Return safe
    End Function

    ''' <summary>
    ''' A maxLength of zero or less means no limit. Otherwise it keeps maxLength − 1 characters plus
    ''' an ellipsis, so a 70-character title clamped at 64 becomes 63 characters and "…", 64 in
    ''' total.
    ''' </summary>
    Friend Shared Function ClampText(value As String, maxLength As Integer) As String
        Dim safe As String = If(value, String.Empty)
        If maxLength <= 0 OrElse safe.Length <= maxLength Then Return safe
        Return safe.Substring(0, Math.Max(0, maxLength - 1)) & "…"
    End Function

    ''' <summary>
    ''' Empty inputs produce "Field is Any".
    ''' </summary>
    Friend Shared Function BuildChipText(fieldLabel As String, operatorText As String, valueText As String) As String
        Return NormalizeFieldLabel(fieldLabel) & " " & NormalizeOperatorText(operatorText) & " " & NormalizeValueText(valueText)
    End Function

    ''' <summary>
    ''' A negative count displays as 0, and the singular form is used only for exactly 1. For
    ''' example, (3, Nothing) gives "3 active filters • Unsaved view".
    ''' </summary>
    Friend Shared Function BuildSummary(filterCount As Integer, savedViewName As String) As String
        Dim count As String = Math.Max(0, filterCount).ToString(CultureInfo.CurrentCulture)
        Dim base As String = count & If(filterCount = 1, " active filter", " active filters")
        Return base & " • " & NormalizeSavedViewName(savedViewName)
    End Function

    ''' <summary>
    ''' The length is floored at 4, then the width is 34 + 6.3 per character, clamped to 96–260. Ten
    ''' characters give 97. Four give 59.2, raised to 96. From 36 characters on, the result is 260.
    ''' </summary>
    Friend Shared Function EstimateChipWidthDip(text As String) As Single
        Dim safeLength As Integer = Math.Max(4, If(text, String.Empty).Length)
        Return Math.Min(260.0F, Math.Max(96.0F, 34.0F + (CSng(safeLength) * 6.3F)))
    End Function

    ''' <summary>
    ''' A localization failure is passed to the silencer and reported as left-to-right, so layout
    ''' still proceeds.
    ''' </summary>
    Friend Shared Function ResolveRightToLeft() As Boolean
        Try
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOAppliedFiltersBarPolicy.ResolveRightToLeft", NameOf(ResolveRightToLeft))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Falls back from brand primary to semantic Info, then to a fixed RGB color when neither theme
    ''' is present.
    ''' </summary>
    Friend Shared Function ResolveAccentColor(ctx As JalriRexContext) As SkiaSharp.SKColor
        If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
        If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
        Return New SkiaSharp.SKColor(64, 132, 246)
    End Function

    Friend Shared Function ResolvePrimaryTextColor(ctx As JalriRexContext) As SkiaSharp.SKColor
        ' The text alpha is applied both with and without a theme, so text looks the same either way.
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText.WithAlpha(AppliedFiltersBarTokens.TextAlpha)
        Return Color.Text.Primary.WithAlpha(AppliedFiltersBarTokens.TextAlpha)
    End Function

    ''' <summary>
    ''' Follows the same theme-or-default pattern as primary text, using the muted alpha.
    ''' </summary>
    Friend Shared Function ResolveMutedTextColor(ctx As JalriRexContext) As SkiaSharp.SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.SecondaryText.WithAlpha(AppliedFiltersBarTokens.MutedTextAlpha)
        Return Color.Text.Secondary.WithAlpha(AppliedFiltersBarTokens.MutedTextAlpha)
    End Function

    ''' <summary>
    ''' These constant flags feed DRAVOLIOAppliedFiltersBarReadinessManifest.CreateDefault.
    ''' </summary>
    Friend Shared Function HasNoQueryExecutionPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoProviderSynchronizationPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoSavedViewStoragePath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoDataGridOwnershipPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
        Return True
    End Function

End Class
End Namespace
