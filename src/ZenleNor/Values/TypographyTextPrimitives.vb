' Draws one line of text into a rectangle on a SkiaSharp canvas and picks text colors for
' input-like controls. Both public overloads end in DrawSingleLineTextCore. It rejects empty or
' too-small input, fits the text with an ellipsis, measures it, aligns it horizontally, centres
' its baseline, and then paints optional emboss and shadow layers before the main text at the same
' snapped position. Each layer gets its own paint from DRAVOLIOTypography.GetPaint for its style
' and color. Optional colors left at their default are swapped for white or black through
' ResolveOptionalColor.
Imports ZenleNor.General
Imports ZenleNor.Theming

Namespace ZenleNor.Values

    ''' <summary>
    ''' Text shape primitive services.
    ''' Keeps the app layer free of SKPaint setup while preserving
    ''' control-owned interaction/layout logic.
    ''' </summary>
    Friend NotInheritable Class TypographyTextPrimitives

        Private Sub New()
        End Sub

        ''' <summary>
        ''' ResolveAlignedX compares only the numeric value, so every alias behaves exactly like the
        ''' member whose value it shares.
        ''' </summary>
        Friend Enum TextAlign As Integer
            Left = 0
            Center = 1
            Right = 2
            ' Text is always centred vertically, so these name the same alignments.
            LeftCenter = Left
            RightCenter = Right
            Start = Left
        End Enum

        ''' <summary>
        ''' Takes its typography from the context and returns silently when the context or its
        ''' Typography is Nothing. It is the only public entry point that passes
        ''' truncateWithEllipsis through.
        ''' </summary>
        Friend Shared Sub DrawSingleLineText(canvas As SkiaSharp.SKCanvas,
                                             ctx As JalriRexContext,
                                             text As String,
                                             bounds As SkiaSharp.SKRect,
                                             dpi As Single,
                                             style As DRAVOLIOTypography.DRAVOLIOTextStyle,
                                             color As SkiaSharp.SKColor,
                                             Optional align As TextAlign = TextAlign.Left,
                                             Optional drawShadow As Boolean = False,
                                             Optional shadowColor As SkiaSharp.SKColor = Nothing,
                                             Optional shadowDyDip As Single = 0.6F,
                                             Optional shadowAlpha As Byte = 18,
                                             Optional embossAlpha As Byte = 0,
                                             Optional embossDyDip As Single = 0.75F,
                                             Optional embossHighlight As SkiaSharp.SKColor = Nothing,
                                             Optional embossShadow As SkiaSharp.SKColor = Nothing,
                                             Optional truncateWithEllipsis As Boolean = True)

            If ctx Is Nothing Then Exit Sub
            Dim typography As DRAVOLIOTypography = ctx.Typography
            If typography Is Nothing Then Exit Sub
            DrawSingleLineTextCore(canvas, typography, text, bounds, dpi, style, color,
                                    align, drawShadow, shadowColor, shadowDyDip,
                                    shadowAlpha, embossAlpha, embossDyDip,
                                    embossHighlight, embossShadow, truncateWithEllipsis)
        End Sub

        ''' <summary>
        ''' This overload has no truncation parameter, so the core always applies its default of
        ''' True and text that is too wide is always ellipsized.
        ''' </summary>
        Friend Shared Sub DrawSingleLineText(canvas As SkiaSharp.SKCanvas,
                                             typography As DRAVOLIOTypography,
                                             text As String,
                                             bounds As SkiaSharp.SKRect,
                                             dpi As Single,
                                             style As DRAVOLIOTypography.DRAVOLIOTextStyle,
                                             color As SkiaSharp.SKColor,
                                             Optional align As TextAlign = TextAlign.Left,
                                             Optional drawShadow As Boolean = False,
                                             Optional shadowColor As SkiaSharp.SKColor = Nothing,
                                             Optional shadowDyDip As Single = 0.6F,
                                             Optional shadowAlpha As Byte = 18,
                                             Optional embossAlpha As Byte = 0,
                                             Optional embossDyDip As Single = 0.75F,
                                             Optional embossHighlight As SkiaSharp.SKColor = Nothing,
                                             Optional embossShadow As SkiaSharp.SKColor = Nothing)

            DrawSingleLineTextCore(canvas, typography, text, bounds, dpi, style, color,
                                    align, drawShadow, shadowColor, shadowDyDip,
                                    shadowAlpha, embossAlpha, embossDyDip,
                                    embossHighlight, embossShadow)
        End Sub

        Private Shared Sub DrawSingleLineTextCore(canvas As SkiaSharp.SKCanvas,
                                                 typography As DRAVOLIOTypography,
                                                 text As String,
                                                 bounds As SkiaSharp.SKRect,
                                                 dpi As Single,
                                                 style As DRAVOLIOTypography.DRAVOLIOTextStyle,
                                                 color As SkiaSharp.SKColor,
                                                 align As TextAlign,
                                                 drawShadow As Boolean,
                                                 shadowColor As SkiaSharp.SKColor,
                                                 shadowDyDip As Single,
                                                 shadowAlpha As Byte,
                                                 embossAlpha As Byte,
                                                 embossDyDip As Single,
                                                 embossHighlight As SkiaSharp.SKColor,
                                                 embossShadow As SkiaSharp.SKColor,
                                                 Optional truncateWithEllipsis As Boolean = True)

            If canvas Is Nothing OrElse typography Is Nothing Then Exit Sub
            ' Bounds 2 units or less in either dimension are skipped, so a collapsed layout draws
            ' nothing instead of a clipped fragment.
            If bounds.Width <= 2 OrElse bounds.Height <= 2 Then Exit Sub

            Dim t = If(text, String.Empty)
            If t.Length = 0 Then Exit Sub

            ' The dpi is normalised once here, and the emboss and shadow offsets below are
            ' multiplied by this value.
            dpi = PixelSnap.SafeDpi(dpi)

            ' Unified text path: DRAVOLIOTypography + DRAVOLIOTextCore + DRAVOLIOShapedText.
            Dim paint As SkiaSharp.SKPaint = typography.GetPaint(style, color)
            If paint Is Nothing Then Exit Sub

            ' Text is fitted to the full bounds width unless the caller turns truncation off. If
            ' nothing survives fitting, nothing is drawn.
            Dim fitted = If(truncateWithEllipsis, DRAVOLIOTextCore.FitEllipsis(t, bounds.Width, paint), t)
            If fitted.Length = 0 Then Exit Sub

            ' Width is measured after fitting, so alignment uses the ellipsized string and not the
            ' original text.
            Dim tw = ZenleNor.TextRendering.DRAVOLIOShapedText.MeasureWidth(fitted, paint)
            ' One snapped x and one baseline are shared by the emboss, shadow and main layers,
            ' which keeps the layers aligned with each other.
            Dim x = ZenleNor.TextInput.DRAVOLIOTextCrispRendering.SnapTextX(ResolveAlignedX(bounds, tw, align))
            Dim y = ZenleNor.TextInput.DRAVOLIOTextCrispRendering.SnapBaseline(ResolveCenteredBaselineY(bounds, paint))

            ' Emboss is drawn first and shadow second, then the main text goes on top of both.
            ' Changing this order changes which layer is visible where they overlap.
            If embossAlpha > 0 Then
                DrawEmbossText(canvas, typography, fitted, x, y, dpi, style, embossAlpha,
                               embossDyDip, embossHighlight, embossShadow)
            End If
            If drawShadow AndAlso shadowAlpha > 0 Then
                DrawShadowText(canvas, typography, fitted, x, y, dpi, style, shadowColor,
                               shadowDyDip, shadowAlpha)
            End If

            ' Main text is drawn last with the caller's color, so it is never covered by the
            ' effect layers.
            ZenleNor.TextRendering.DRAVOLIOShapedText.Draw(canvas, fitted, x, y, paint)
        End Sub

        ''' <summary>
        ''' Example: with Left 10, Right 110 and text width 40, Center gives 60 - 20 = 40 and Right
        ''' gives 70. With truncation off and text wider than the bounds, Center and Right start
        ''' left of bounds.Left.
        ''' </summary>
        Private Shared Function ResolveAlignedX(bounds As SkiaSharp.SKRect,
                                                textWidth As Single,
                                                align As TextAlign) As Single
            Select Case align
                Case TextAlign.Center
                    Return bounds.MidX - textWidth / 2.0F
                Case TextAlign.Right
                    Return bounds.Right - textWidth
                Case Else
                    Return bounds.Left
            End Select
        End Function

        Private Shared Function ResolveCenteredBaselineY(bounds As SkiaSharp.SKRect,
                                                         paint As SkiaSharp.SKPaint) As Single
            Return ZenleNor.TextRendering.DRAVOLIOTextMetrics.ResolveCenteredBaselineY(bounds, paint)
        End Function

        ''' <summary>
        ''' Paints the text twice around the main baseline, once dy above in the highlight color and
        ''' once dy below in the shadow color, with both at embossAlpha. For example, with dpi 2 and
        ''' the default 0.75 the offset is 1.5 units each way.
        ''' </summary>
        Private Shared Sub DrawEmbossText(canvas As SkiaSharp.SKCanvas,
                                          typography As DRAVOLIOTypography,
                                          fitted As String,
                                          x As Single,
                                          baselineY As Single,
                                          dpi As Single,
                                          style As DRAVOLIOTypography.DRAVOLIOTextStyle,
                                          embossAlpha As Byte,
                                          embossDyDip As Single,
                                          embossHighlight As SkiaSharp.SKColor,
                                          embossShadow As SkiaSharp.SKColor)

            ' This guard makes the helper do nothing when alpha is zero, even if it is called
            ' without the caller's own check.
            If embossAlpha = 0 Then Exit Sub

            Dim dy = embossDyDip * dpi
            Dim highlight = ResolveOptionalColor(embossHighlight, SkiaSharp.SKColors.White).WithAlpha(embossAlpha)
            Dim shadow = ResolveOptionalColor(embossShadow, SkiaSharp.SKColors.Black).WithAlpha(embossAlpha)

            ' Each layer asks for its own paint and is skipped on its own if GetPaint returns
            ' Nothing. A missing highlight paint does not stop the shadow pass.
            Dim highlightPaint As SkiaSharp.SKPaint = typography.GetPaint(style, highlight)
            If highlightPaint IsNot Nothing Then
                ZenleNor.TextRendering.DRAVOLIOShapedText.Draw(
                    canvas, fitted, x, baselineY - dy, highlightPaint)
            End If

            Dim shadowPaint As SkiaSharp.SKPaint = typography.GetPaint(style, shadow)
            If shadowPaint IsNot Nothing Then
                ZenleNor.TextRendering.DRAVOLIOShapedText.Draw(
                    canvas, fitted, x, baselineY + dy, shadowPaint)
            End If
        End Sub

        ''' <summary>
        ''' Draws one copy below the baseline, offset by shadowDyDip times dpi. For example, the
        ''' default 0.6 at dpi 2 moves it down 1.2 units. Unlike the emboss, nothing is drawn above.
        ''' </summary>
        Private Shared Sub DrawShadowText(canvas As SkiaSharp.SKCanvas,
                                          typography As DRAVOLIOTypography,
                                          fitted As String,
                                          x As Single,
                                          baselineY As Single,
                                          dpi As Single,
                                          style As DRAVOLIOTypography.DRAVOLIOTextStyle,
                                          shadowColor As SkiaSharp.SKColor,
                                          shadowDyDip As Single,
                                          shadowAlpha As Byte)

            If shadowAlpha = 0 Then Exit Sub

            ' An omitted shadowColor falls back to black. Its own alpha is always replaced by
            ' shadowAlpha, so only its RGB part matters.
            Dim shadow = ResolveOptionalColor(shadowColor, SkiaSharp.SKColors.Black).WithAlpha(shadowAlpha)
            Dim shadowPaint As SkiaSharp.SKPaint = typography.GetPaint(style, shadow)
            If shadowPaint IsNot Nothing Then
                ZenleNor.TextRendering.DRAVOLIOShapedText.Draw(
                    canvas, fitted, x, baselineY + shadowDyDip * dpi, shadowPaint)
            End If
        End Sub

        ''' <summary>
        ''' Optional SKColor parameters declared as Nothing arrive as all-zero structs, and this
        ''' check swaps them for the fallback. An explicitly passed transparent black cannot be told
        ''' apart and is replaced too.
        ''' </summary>
        Private Shared Function ResolveOptionalColor(candidate As SkiaSharp.SKColor,
                                                     fallbackColor As SkiaSharp.SKColor) As SkiaSharp.SKColor
            Return If(IsUnsetColor(candidate), fallbackColor, candidate)
        End Function

        Private Shared Function IsUnsetColor(c As SkiaSharp.SKColor) As Boolean
            ' All four channels must be zero. Any color with alpha 0 but a non-zero RGB value
            ' counts as set and is kept.
            Return c.Alpha = 0 AndAlso c.Red = 0 AndAlso c.Green = 0 AndAlso c.Blue = 0
        End Function

        ''' <summary>
        ''' Checks run in a fixed order. A missing theme gives black, disabled wins over everything
        ''' else, null or empty text gives the placeholder color, and anything else gets the normal
        ''' color. As a result, an empty disabled field uses Disabled and not Placeholder.
        ''' </summary>
        Friend Shared Function ResolveInputLikeTextColor(th As ZenleNor.Theming.IMASInputTheme,
                                                         isDisabled As Boolean,
                                                         rawText As String) As SkiaSharp.SKColor
            If th Is Nothing Then Return SkiaSharp.SKColors.Black
            If isDisabled Then Return th.Text.Disabled
            If String.IsNullOrEmpty(rawText) Then Return th.Text.Placeholder
            Return th.Text.Normal
        End Function
    End Class
End Namespace
