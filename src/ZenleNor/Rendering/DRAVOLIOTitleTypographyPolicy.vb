' Shared helpers that prepare a title for drawing. They collapse its whitespace to one line, build
' a paint from the context's Title style, truncate the text with an ellipsis to fit, align it by
' text direction, pick theme colors and compute a baseline. FitTitleText and ResolveTextIsRtl both
' normalize first, so fitting and direction detection see the same text. A missing context,
' typography or paint leads to defaults or Nothing.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.Theming
Imports ZenleNor.TextRendering

Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOTitleTypographyPolicy
        Private Sub New()
        End Sub

        Friend Shared Function NormalizeTitleText(value As String) As String
            Dim t As String = If(value, String.Empty)
            t = t.Replace(ChrW(13) & ChrW(10), " ").Replace(ChrW(13), " ").Replace(ChrW(10), " ").Replace(ChrW(9), " ")
            ' A whitespace-only string is not caught here; it reaches Trim and comes back empty.
            If t.Length = 0 Then Return String.Empty
            ' Each pass halves runs of spaces: four spaces become two, then one.
            Do While t.Contains("  ")
                t = t.Replace("  ", " ")
            Loop
            Return t.Trim()
        End Function

        Friend Shared Function ResolveTitlePaint(ctx As JalriRexContext, textColor As SKColor) As SKPaint
            ' Callers get Nothing here, and FitTitleText then returns the normalized text without
            ' truncating it.
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return Nothing
            Dim paint As SKPaint = ctx.Typography.CreatePaint(ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Title, textColor)
            If paint Is Nothing Then Return Nothing
            paint.IsAntialias = True
            paint.IsDither = True
            paint.SubpixelText = True
            paint.LcdRenderText = True
            Return paint
        End Function

        Friend Shared Function FitTitleText(value As String, availableWidthPx As Single, paint As SKPaint) As String
            Dim t As String = NormalizeTitleText(value)
            If t.Length = 0 Then Return String.Empty
            If paint Is Nothing Then Return t
            ' Non-empty text in a width of 1 px or less collapses to the ellipsis alone.
            If availableWidthPx <= 1.0F Then Return "…"
            Return DRAVOLIOTextCore.FitEllipsis(t, availableWidthPx, paint)
        End Function

        Friend Shared Function ResolveTextIsRtl(value As String) As Boolean
            Return DRAVOLIOShapedText.IsRtl(NormalizeTitleText(value))
        End Function

        Friend Shared Function ResolveTitleTextX(bounds As SKRect, textWidthPx As Single, leftInsetPx As Single, rightInsetPx As Single, isRtl As Boolean) As Single
            ' Right-aligns the text: with bounds 0 to 200, a right inset of 8 and a width of 50, x
            ' = 142. Negative insets and widths count as zero.
            If isRtl Then
                Return bounds.Right - Math.Max(0.0F, rightInsetPx) - Math.Max(0.0F, textWidthPx)
            End If
            Return bounds.Left + Math.Max(0.0F, leftInsetPx)
        End Function

        Friend Shared Sub ResolveTitleColors(ctx As JalriRexContext, ByRef textColor As SKColor, ByRef dividerColor As SKColor)
            ' These defaults apply when there is no context or no theme color source.
            textColor = New SKColor(54, 67, 84)
            dividerColor = New SKColor(72, 112, 142, 110)
            If ctx Is Nothing Then Return

            Dim rawTheme As IMASAppTheme = ctx.Theme
            ' Colors from the theme's selector item title take priority and end the lookup.
            If rawTheme IsNot Nothing AndAlso DRAVOLIOAppThemeContracts.Families(rawTheme).SelectorItem IsNot Nothing Then
                Dim titleTheme As DRAVOLIOSelectorItemTitleTheme = DRAVOLIOAppThemeContracts.Families(rawTheme).SelectorItem.Title
                textColor = titleTheme.TextColor
                dividerColor = titleTheme.DividerColor
                Return
            End If

            If ctx.TextColorTheme IsNot Nothing Then
                textColor = ctx.TextColorTheme.PrimaryText
                dividerColor = ZenleNor.Values.ColorMath.WithAlpha(ctx.TextColorTheme.MutedText, 110)
            End If
        End Sub

        Friend Shared Function ResolveBaselineY(ctx As JalriRexContext, bounds As SKRect, paint As SKPaint) As Single
            If ctx IsNot Nothing AndAlso ctx.Typography IsNot Nothing Then
                Return ctx.Typography.BaselineY(bounds, paint)
            End If
            If paint Is Nothing Then Return bounds.MidY
            Dim metrics As SKFontMetrics = paint.FontMetrics
            ' Skia ascent is negative, so for MidY 20, ascent -12 and descent 4 the baseline is 20
            ' - (-4) = 24, which centers the glyph box vertically.
            Return bounds.MidY - ((metrics.Ascent + metrics.Descent) * 0.5F)
        End Function
    End Class
End Namespace
