' Works out how a badge is drawn. It cleans, shortens and collapses the label, picks fill and text
' colours from the theme context with fallbacks, and derives the content, dot, minimum and desired
' sizes from BadgeTokens. A caller normally gets the fill from ResolveEffectiveFillColor and
' passes that colour to ResolveTextColor, so the text contrast follows the tone and the disabled
' state. Every policy member is Shared and holds no state. BuildReadinessManifest returns the
' Ready manifest, in which every flag is True.
Imports System.Text
Imports SkiaSharp
Imports ZenleNor.Values
Imports ZenleNor.Theming

Namespace ZenleNor.Controls
''' <summary>
''' Immutable set of readiness flags, assigned only through the constructor.
''' </summary>
Friend NotInheritable Class DRAVOLIOBadgeReadinessManifest
    Friend Sub New(
        status As DRAVOLIOBadgeReadinessStatus,
        hasVisualPolicy As Boolean,
        hasToneMatrix As Boolean,
        hasOverflowPolicy As Boolean,
        hasDisabledStatePolicy As Boolean,
        hasSmallSizeProofPolicy As Boolean,
        parallelBadgeRouteAbsent As Boolean)
        Me.Status = status
        Me.HasVisualPolicy = hasVisualPolicy
        Me.HasToneMatrix = hasToneMatrix
        Me.HasOverflowPolicy = hasOverflowPolicy
        Me.HasDisabledStatePolicy = hasDisabledStatePolicy
        Me.HasSmallSizeProofPolicy = hasSmallSizeProofPolicy
        Me.ParallelBadgeRouteAbsent = parallelBadgeRouteAbsent
    End Sub

    Friend ReadOnly Property Status As DRAVOLIOBadgeReadinessStatus
    Friend ReadOnly Property HasVisualPolicy As Boolean
    Friend ReadOnly Property HasToneMatrix As Boolean
    Friend ReadOnly Property HasOverflowPolicy As Boolean
    Friend ReadOnly Property HasDisabledStatePolicy As Boolean
    Friend ReadOnly Property HasSmallSizeProofPolicy As Boolean
    Friend ReadOnly Property ParallelBadgeRouteAbsent As Boolean

    Friend Shared Function Ready() As DRAVOLIOBadgeReadinessManifest
        Return New DRAVOLIOBadgeReadinessManifest(
            DRAVOLIOBadgeReadinessStatus.Ready,
            hasVisualPolicy:=True,
            hasToneMatrix:=True,
            hasOverflowPolicy:=True,
            hasDisabledStatePolicy:=True,
            hasSmallSizeProofPolicy:=True,
            parallelBadgeRouteAbsent:=True)
    End Function
End Class

Friend NotInheritable Class DRAVOLIOBadgeVisualPolicy
    ''' <summary>
    ''' Truncation keeps MaxVisibleCharacters - 1 characters and adds an ellipsis, so a shortened
    ''' label is exactly this long.
    ''' </summary>
    Friend Const MaxVisibleCharacters As Integer = 14
    Friend Const NumericOverflowText As String = "999+"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Trims the text, collapses its whitespace, then truncates it. For example, "  New   items
    ''' waiting " becomes "New items waiting" (17 characters) and then "New items wai…". Nothing or
    ''' only whitespace gives an empty string.
    ''' </summary>
    Friend Shared Function NormalizeText(value As String) As String
        Dim normalized = (If(value, String.Empty)).Trim()
        If normalized.Length = 0 Then Return String.Empty

        ' Collapsing runs before the length check, so repeated spaces do not use up the visible
        ' limit.
        normalized = CollapseInlineWhitespace(normalized)
        If normalized.Length > MaxVisibleCharacters Then
            Return normalized.Substring(0, MaxVisibleCharacters - 1) & "…"
        End If

        Return normalized
    End Function

    Friend Shared Function ResolveRenderText(text As String) As String
        Dim normalized = NormalizeText(text)
        ' After normalizing, the text can only be empty or non-blank; empty input renders as a
        ' single space rather than an empty string.
        If String.IsNullOrWhiteSpace(normalized) Then Return " "
        ' A label of four or more digits such as "1000" becomes "999+", while "999" stays as it
        ' is. A label of 15 or more digits was already cut to end with "…", so it fails the
        ' all-digit test and stays truncated.
        If IsNumericOverflow(normalized) Then Return NumericOverflowText
        Return normalized
    End Function

    Friend Shared Function ResolveTextStyle() As DRAVOLIOTypography.DRAVOLIOTextStyle
        Return DRAVOLIOTypography.DRAVOLIOTextStyle.Micro
    End Function

    ''' <summary>
    ''' Insets each edge by the padding tokens scaled by dpi; the rectangle is not clamped.
    ''' </summary>
    Friend Shared Function BuildContentRect(bounds As SKRect, dpi As Single) As SKRect
        Return New SKRect(
            bounds.Left + BadgeTokens.PaddingHorizontalDip * dpi,
            bounds.Top + BadgeTokens.PaddingVerticalDip * dpi,
            bounds.Right - BadgeTokens.PaddingHorizontalDip * dpi,
            bounds.Bottom - BadgeTokens.PaddingVerticalDip * dpi)
    End Function

    Friend Shared Function BuildDotRect(bounds As SKRect, dpi As Single) As SKRect
        ' Diameter is the smaller of the bounds' short side and the scaled token diameter, so the
        ' dot always fits and stays centred.
        Dim dotSize As Single = System.Math.Min(System.Math.Min(bounds.Width, bounds.Height), BadgeTokens.DotDiameterDip * dpi)
        ' Dots of one pixel or less are not drawn.
        If dotSize <= 1.0F Then Return SKRect.Empty

        Return New SKRect(
            bounds.MidX - (dotSize / 2.0F),
            bounds.MidY - (dotSize / 2.0F),
            bounds.MidX + (dotSize / 2.0F),
            bounds.MidY + (dotSize / 2.0F))
    End Function

    ''' <summary>
    ''' When a theme is missing, the tone falls through to the semantic Info colour and then to
    ''' gray. For example, Success with no SemanticTheme ends at gray, and an unlisted tone with no
    ''' BrandTheme gets SemanticTheme.Info. A null context gives gray straight away.
    ''' </summary>
    Friend Shared Function ResolveToneColor(ctx As JalriRexContext, tone As DRAVOLIOToastTone) As SKColor
        If ctx Is Nothing Then Return SKColors.Gray

        Select Case tone
            Case DRAVOLIOToastTone.Success
                If ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Success
            Case DRAVOLIOToastTone.Warning
                If ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Warning
            Case DRAVOLIOToastTone.Danger
                If ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Danger
            Case DRAVOLIOToastTone.Info
                If ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
            Case Else
                If ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
        End Select

        If ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
        Return SKColors.Gray
    End Function

    Friend Shared Function ResolveEffectiveFillColor(ctx As JalriRexContext, tone As DRAVOLIOToastTone, enabled As Boolean) As SKColor
        Dim fillColor = ResolveToneColor(ctx, tone)
        ' The disabled alpha is applied to the tone colour; IsLight ignores alpha, so the text
        ' colour choice does not change.
        If Not enabled Then Return fillColor.WithAlpha(BadgeTokens.DisabledAlpha)
        Return fillColor
    End Function

    ''' <summary>
    ''' Light fills get the primary (dark) text colour and other fills get the inverse colour or
    ''' white, falling back to built-in values when no text theme is present.
    ''' </summary>
    Friend Shared Function ResolveTextColor(ctx As JalriRexContext, fillColor As SKColor) As SKColor
        If IsLight(fillColor) Then
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText
            Return ZenleNor.Values.Color.Text.Primary
        End If

        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.InverseText
        Return SKColors.White
    End Function

    Friend Shared Function ResolveMinimumSize(dotOnly As Boolean) As SKSize
        If dotOnly Then Return New SKSize(BadgeTokens.DotMinSizeDip, BadgeTokens.DotMinSizeDip)
        Return New SKSize(BadgeTokens.MinWidthDip, BadgeTokens.MinHeightDip)
    End Function

    Friend Shared Function ResolveMinimumSize(textSize As SKSize, dotOnly As Boolean) As SKSize
        If dotOnly Then Return ResolveMinimumSize(dotOnly:=True)
        ' Width is 16 plus the measured text width plus a safety margin, never less than
        ' MinWidthDip. Height stays at MinHeightDip. Values are in DIPs and are not scaled.
        Return New SKSize(System.Math.Max(BadgeTokens.MinWidthDip, 16.0F + SanitizeTextExtent(textSize.Width) + BadgeTokens.TextMeasureSafetyDip), BadgeTokens.MinHeightDip)
    End Function

    Friend Shared Function ResolveDesiredSize(textSize As SKSize, dotOnly As Boolean) As SKSize
        If dotOnly Then Return ResolveMinimumSize(dotOnly:=True)
        ' Unlike the minimum size, the height grows with the text: 6 plus the measured height,
        ' never less than MinHeightDip.
        Return New SKSize(
            System.Math.Max(BadgeTokens.MinWidthDip, 16.0F + SanitizeTextExtent(textSize.Width) + BadgeTokens.TextMeasureSafetyDip),
            System.Math.Max(BadgeTokens.MinHeightDip, 6.0F + SanitizeTextExtent(textSize.Height)))
    End Function

    Friend Shared Function BuildReadinessManifest() As DRAVOLIOBadgeReadinessManifest
        Return DRAVOLIOBadgeReadinessManifest.Ready()
    End Function

    Private Shared Function SanitizeTextExtent(value As Single) As Single
        ' NaN, infinite or negative measurements count as zero, so the sizes fall back to the
        ' token minimums.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
        Return value
    End Function

    Private Shared Function IsNumericOverflow(text As String) As Boolean
        If String.IsNullOrWhiteSpace(text) Then Return False

        Dim normalized = text.Trim()
        ' Three digits or fewer never count as overflow.
        If normalized.Length <= 3 Then Return False

        For Each ch In normalized
            If Not Char.IsDigit(ch) Then Return False
        Next ch

        Return True
    End Function

    Private Shared Function IsLight(color As SKColor) As Boolean
        ' Weighted luminance on 0–255 channels. For example, yellow (255,255,0) gives about 236.6,
        ' which is light, and red (255,0,0) gives about 54.2, which is dark.
        Dim luminance As Single = CSng(
            (0.2126 * color.Red) +
            (0.7152 * color.Green) +
            (0.0722 * color.Blue))
        Return luminance >= 156.0F
    End Function

    ''' <summary>
    ''' Each run of whitespace characters, including tabs and line breaks, becomes one space; the
    ''' result is trimmed again.
    ''' </summary>
    Private Shared Function CollapseInlineWhitespace(value As String) As String
        Dim normalized = If(value, String.Empty)
        If normalized.Length = 0 Then Return String.Empty

        Dim builder As New StringBuilder(normalized.Length)
        Dim previousWasWhitespace = False

        For Each ch In normalized
            If Char.IsWhiteSpace(ch) Then
                If Not previousWasWhitespace Then builder.Append(" "c)
                previousWasWhitespace = True
                Continue For
            End If

            builder.Append(ch)
            previousWasWhitespace = False
        Next ch

        Return builder.ToString().Trim()
    End Function
End Class
End Namespace
