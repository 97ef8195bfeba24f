' Provides shared helpers that clean carousel text, keys and selection indices, and that pick
' theme colors with fallbacks. Text goes through NormalizeText, which trims and collapses repeated
' spaces, and then ClampText, with a length cap per field and placeholder titles for empty input.
' The index helpers clamp or wrap a selection against an item count and return -1 when the list is
' empty. The color resolvers prefer the context's themes and fall back to Values tokens. The Has…
' checks return constant values.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Globalization

Namespace ZenleNor.Components
''' <summary>
''' Normalizes DRAVOLIO content carousel input without entering image, media, clock, or onboarding lanes.
''' </summary>
Friend NotInheritable Class DRAVOLIOContentCarouselPolicy
    ''' <summary>
    ''' Private and empty, so the class cannot be instantiated and is used only through its shared
    ''' members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Empty input gets a placeholder; text longer than 72 characters becomes its first 71
    ''' characters plus an ellipsis, so the result is exactly 72.
    ''' </summary>
    Friend Shared Function NormalizeTitle(value As String) As String
        Dim text As String = NormalizeText(value)
        If text.Length = 0 Then
            Return "Content carousel"
        End If

        Return ClampText(text, 72)
    End Function

    Friend Shared Function NormalizeItemTitle(value As String) As String
        Dim text As String = NormalizeText(value)
        If text.Length = 0 Then
            Return "Untitled item"
        End If

        Return ClampText(text, 86)
    End Function

    ''' <summary>
    ''' Subtitle and detail have no placeholder and may return an empty string.
    ''' </summary>
    Friend Shared Function NormalizeSubtitle(value As String) As String
        Return ClampText(NormalizeText(value), 96)
    End Function

    Friend Shared Function NormalizeDetail(value As String) As String
        Return ClampText(NormalizeText(value), 180)
    End Function

    ''' <summary>
    ''' For example, Nothing with prefix "item-" and ordinal 0 gives "item-1"; "a  b" first
    ''' collapses to "a b" and then becomes "a-b". Clamping at 64 can leave an ellipsis character in
    ''' the key.
    ''' </summary>
    Friend Shared Function NormalizeKey(value As String, fallbackPrefix As String, ordinal As Integer) As String
        Dim text As String = NormalizeText(value)
        If text.Length = 0 Then
            text = fallbackPrefix & Math.Max(1, ordinal).ToString(CultureInfo.InvariantCulture)
        End If

        text = text.Replace(" "c, "-"c)
        Return ClampText(text, 64)
    End Function

    Friend Shared Function NormalizeText(value As String) As String
        If value Is Nothing Then
            Return String.Empty
        End If

        Dim text As String = value.Trim()
        If text.Length = 0 Then
            Return String.Empty
        End If

        ' A single Replace pass on three spaces leaves two, so the loop repeats until none remain;
        ' only plain spaces are collapsed, not tabs or newlines.
        Do While text.Contains("  ")
            text = text.Replace("  ", " ")
        Loop

        Return text
    End Function

    ''' <summary>
    ''' A maxLength of zero or less means no limit; for example, "abcdef" with 4 gives "abc…", and
    ''' maxLength 1 gives just "…".
    ''' </summary>
    Friend Shared Function ClampText(value As String, maxLength As Integer) As String
        Dim text As String = If(value, String.Empty)
        If maxLength <= 0 OrElse text.Length <= maxLength Then
            Return text
        End If

        Return text.Substring(0, Math.Max(0, maxLength - 1)) & "…"
    End Function

    ''' <summary>
    ''' For example, with count 3, index 5 gives 2, index -2 gives 0, and count 0 gives -1.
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
    ''' The current index is clamped before delta is applied; for example, with count 5, current 4
    ''' and delta 2, looping gives 6-5=1 and not looping gives 4. The loops step one count at a
    ''' time, so a very large delta takes many iterations.
    ''' </summary>
    Friend Shared Function MoveIndex(currentIndex As Integer, delta As Integer, count As Integer, isLooping As Boolean) As Integer
        If count <= 0 Then
            Return -1
        End If

        Dim target As Integer = ClampIndex(currentIndex, count) + delta
        If isLooping Then
            Do While target < 0
                target += count
            Loop

            Do While target >= count
                target -= count
            Loop

            Return target
        End If

        Return ClampIndex(target, count)
    End Function

    ''' <summary>
    ''' Any failure while reading the localization direction is passed to the silencer and treated
    ''' as left-to-right.
    ''' </summary>
    Friend Shared Function ResolveRightToLeft() As Boolean
        Try
            Return Localization.DRAVOLIOLocalization.IsCurrentRightToLeft()
        Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                ex,
                "DRAVOLIOContentCarouselPolicy.ResolveRightToLeft",
                NameOf(ResolveRightToLeft),
                "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\ContentCarousel\DRAVOLIOContentCarouselPolicy.vb",
                99)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For example, itemCount 3 and selectedIndex 1 give "2 / 3 items". Only a negative index is
    ''' corrected, to "1"; the upper bound is not checked. Numbers use the current culture, while
    ''' keys use the invariant culture.
    ''' </summary>
    Friend Shared Function BuildSummary(itemCount As Integer, selectedIndex As Integer) As String
        If itemCount <= 0 Then
            Return "0 items"
        End If

        Dim currentNumber As String = (Math.Max(0, selectedIndex) + 1).ToString(CultureInfo.CurrentCulture)
        Dim totalNumber As String = itemCount.ToString(CultureInfo.CurrentCulture)
        Dim itemWord As String = If(itemCount = 1, "item", "items")
        Return currentNumber & " / " & totalNumber & " " & itemWord
    End Function

    ''' <summary>
    ''' Prefers the brand primary, then the semantic info color, then a fixed opaque color when the
    ''' context or both themes are missing.
    ''' </summary>
    Friend Shared Function ResolveAccentColor(ctx As Theming.JalriRexContext) As SkiaSharp.SKColor
        If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
            Return ctx.BrandTheme.BrandPrimary
        End If

        If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
            Return ctx.SemanticTheme.Info
        End If

        Return New SkiaSharp.SKColor(64, 132, 246)
    End Function

    ''' <summary>
    ''' The TextAlpha token is applied in both branches, so theme and default colors share the same
    ''' transparency.
    ''' </summary>
    Friend Shared Function ResolvePrimaryTextColor(ctx As Theming.JalriRexContext) As SkiaSharp.SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.PrimaryText.WithAlpha(Values.ContentCarouselTokens.TextAlpha)
        End If

        Return Values.Color.Text.Primary.WithAlpha(Values.ContentCarouselTokens.TextAlpha)
    End Function

    ''' <summary>
    ''' Same fallback order as the primary text color, using the secondary text color and
    ''' MutedTextAlpha.
    ''' </summary>
    Friend Shared Function ResolveMutedTextColor(ctx As Theming.JalriRexContext) As SkiaSharp.SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.SecondaryText.WithAlpha(Values.ContentCarouselTokens.MutedTextAlpha)
        End If

        Return Values.Color.Text.Secondary.WithAlpha(Values.ContentCarouselTokens.MutedTextAlpha)
    End Function

    ''' <summary>
    ''' These results feed DRAVOLIOContentCarouselReadinessManifest.CreateDefault, where any False
    ''' changes the reported status.
    ''' </summary>
    Friend Shared Function HasNoGalleryOrImageViewerPath() As Boolean
        ' Returns a constant, with no inspection of other code; the same holds for each Has…
        ' function below.
        Return True
    End Function

    Friend Shared Function HasNoImageLoadingPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoSlideDeckEnginePath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoOnboardingFlowPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoContentProviderPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoAutoRotationClockPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoTransitionSchedulerPath() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Always True, so the reported focus-ring suppression never varies at run time.
    ''' </summary>
    Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
        Return True
    End Function
End Class
End Namespace
