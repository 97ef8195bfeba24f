' Renders a small glyph button as an optional rounded background plus an icon, with colors chosen
' from the button's visual state, its intent and the theme in ctx. Draw clamps opacity, picks a
' corner radius from the bounds, and asks ResolvePalette for fill, stroke and glyph colors; it
' then paints the background before the icon. The hover, pressed and focused helpers each check
' Toolbar first, then Danger, then an enabled theme interaction layer, and finally a text-color
' fallback. Every alpha is scaled by opacity through ScaleAlphaByte or ScaleColorAlpha. The two
' SKPaint objects are created once, reconfigured on each use and released by Dispose, after which
' Draw does nothing.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp
Imports ZenleNor.Theming
Imports ZenleNor.Controls
Imports ZenleNor.Values

Namespace ZenleNor.Rendering
    ''' <summary>
    ''' Internal Skia renderer for GlyphButton.
    ''' Owns reusable background pens and button-specific glyph/background token resolution.
    ''' GlyphButton remains a pure Skia control and does not create or depend on Windows Forms controls.
    '''
    ''' Rendering model:
    ''' - Flat background: anti-aliased filled round rect plus optional clean hairline stroke.
    ''' - Glyph: painted by DRAVOLIOIconPainter with stable, button-specific opacity tokens.
    ''' </summary>
    Friend NotInheritable Class GlyphButtonRenderer
        Implements IDisposable

        ''' <summary>
        ''' Holds the colors for one draw. A zero-alpha fill or stroke makes DrawBackground skip
        ''' that pass.
        ''' </summary>
        Private Structure GlyphButtonPalette
            Friend FillColor As SKColor
            Friend StrokeColor As SKColor
            Friend GlyphColor As SKColor
        End Structure

        ''' <summary>
        ''' Used both as the default for Draw's optional padding argument and as the fallback when
        ''' DrawIcon receives a negative or non-finite padding.
        ''' </summary>
        Private Const DefaultIconPaddingDip As Single = 2.0F

        ''' <summary>
        ''' Set by Dispose. Draw checks it first, so a disposed renderer never touches its released
        ''' paints.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Owned by this instance and reused across draws. DrawBackground resets antialias, dither,
        ''' style, color, shader, image filter and blend mode before each use, so settings from an
        ''' earlier draw do not carry over.
        ''' </summary>
        Private ReadOnly _backgroundFillPaint As SKPaint
        Private ReadOnly _backgroundStrokePaint As SKPaint

        Public Sub New()
            _backgroundFillPaint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill
            }
            _backgroundStrokePaint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke
            }
        End Sub

        ''' <summary>
        ''' Draws the GlyphButton background and glyph. Caller owns widget lifecycle and canvas orchestration.
        ''' </summary>
        Friend Sub Draw(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            boundsPx As SKRect,
            state As GlyphButtonVisualState,
            opacity As Single,
            intent As GlyphButtonIntent,
            iconKind As ZenleNor.Icons.DRAVOLIOIconKind,
            iconStyle As ZenleNor.Icons.DRAVOLIOIconStyle,
            Optional iconPaddingDip As Single = DefaultIconPaddingDip)

            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

            ' Opacity is clamped once here, so every alpha helper below sees a value in [0, 1].
            ' NaN or infinity becomes 1, which draws the tokens at full strength.
            opacity = Clamp01(opacity)

            ' dpi affects only the icon padding; the corner radius below is a pure pixel ratio.
            Dim dpi = ZenleNor.General.PixelSnap.SafeDpi(ctx.Dpi)
            ' The radius is 34% of the shorter side, so a 24 x 32 px button gets 8.16 px corners.
            Dim radiusPx = Math.Min(boundsPx.Width, boundsPx.Height) * 0.34F
            Dim palette = ResolvePalette(ctx, state, opacity, intent)

            ' The background is painted before the icon so the glyph stays on top.
            DrawBackground(canvas, boundsPx, radiusPx, palette)
            DrawIcon(canvas, boundsPx, dpi, iconKind, iconStyle, palette.GlyphColor, iconPaddingDip)
        End Sub

        Private Shared Sub DrawIcon(canvas As SKCanvas, boundsPx As SKRect, dpi As Single, iconKind As ZenleNor.Icons.DRAVOLIOIconKind, iconStyle As ZenleNor.Icons.DRAVOLIOIconStyle, glyphColor As SKColor, iconPaddingDip As Single)
            ' The icon is skipped when the kind is None or when the glyph color's alpha is already
            ' 0, as happens at opacity 0.
            If canvas Is Nothing OrElse iconKind = ZenleNor.Icons.DRAVOLIOIconKind.None OrElse glyphColor.Alpha = 0 Then Return
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

            dpi = ZenleNor.General.PixelSnap.SafeDpi(dpi)
            ' Negative, NaN or infinite padding falls back to the 2 dip default. Zero is accepted
            ' and lets the icon span the full bounds.
            If iconPaddingDip < 0 OrElse Single.IsNaN(iconPaddingDip) OrElse Single.IsInfinity(iconPaddingDip) Then iconPaddingDip = DefaultIconPaddingDip
            ' Padding is applied on all four sides: 2 dip at dpi 1.5 is 3 px, so a 24 px button
            ' leaves an 18 px icon rect.
            Dim iconPaddingPx = iconPaddingDip * dpi
            Dim iconRect = New SKRect(
                boundsPx.Left + iconPaddingPx,
                boundsPx.Top + iconPaddingPx,
                boundsPx.Right - iconPaddingPx,
                boundsPx.Bottom - iconPaddingPx)
            ' If the padding leaves 1 px or less in either direction, the icon is skipped.
            If iconRect.Width <= 1.0F OrElse iconRect.Height <= 1.0F Then Return

            ZenleNor.Icons.DRAVOLIOIconPainter.Draw(
                canvas,
                iconRect,
                dpi,
                iconKind,
                glyphColor,
                iconStyle,
                Nothing)
        End Sub

        ''' <summary>
        ''' The background starts transparent and the glyph starts at the Normal color. Every case
        ''' except Normal overwrites all three colors; Normal sets only the glyph, so it has no fill
        ''' or stroke. Focused reuses the hover fill and glyph but uses its own focus-ring stroke. A
        ''' state not listed keeps the transparent background and the Normal glyph.
        ''' </summary>
        Private Shared Function ResolvePalette(ctx As JalriRexContext,
                                              state As GlyphButtonVisualState,
                                              opacity As Single,
                                              intent As GlyphButtonIntent) As GlyphButtonPalette
            Dim result As New GlyphButtonPalette() With {
                .FillColor = SKColors.Transparent,
                .StrokeColor = SKColors.Transparent,
                .GlyphColor = ResolveNormalGlyph(ctx, opacity, intent)
            }

            ' GlyphButton is a generic small glyph action button. Chrome tints are reserved for
            ' toolbar intent; regular controls stay clean and rely on the icon accent.
            Select Case state
                Case GlyphButtonVisualState.Normal
                    result.GlyphColor = ResolveNormalGlyph(ctx, opacity, intent)

                Case GlyphButtonVisualState.Hover
                    result.FillColor = ResolveHoverFill(ctx, opacity, intent)
                    result.StrokeColor = ResolveHoverStroke(ctx, opacity, intent)
                    result.GlyphColor = ResolveHoverGlyph(ctx, opacity, intent)

                Case GlyphButtonVisualState.Pressed
                    result.FillColor = ResolvePressedFill(ctx, opacity, intent)
                    result.StrokeColor = ResolvePressedStroke(ctx, opacity, intent)
                    result.GlyphColor = ResolvePressedGlyph(ctx, opacity, intent)

                Case GlyphButtonVisualState.Focused
                    result.FillColor = ResolveHoverFill(ctx, opacity, intent)
                    result.StrokeColor = ResolveFocusedStroke(ctx, opacity, intent)
                    result.GlyphColor = ResolveHoverGlyph(ctx, opacity, intent)

                Case GlyphButtonVisualState.Disabled
                    result.FillColor = ResolveDisabledFill(ctx, opacity)
                    result.StrokeColor = ResolveDisabledStroke(ctx, opacity)
                    result.GlyphColor = ResolveDisabledGlyph(ctx, opacity)

            End Select

            Return result
        End Function

        ''' <summary>
        ''' Toolbar glyphs use the theme's inverse text color at 238 alpha; every other intent uses
        ''' muted text at 220. Both alphas are then scaled by opacity.
        ''' </summary>
        Private Shared Function ResolveNormalGlyph(ctx As JalriRexContext, opacity As Single, intent As GlyphButtonIntent) As SKColor
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(ctx.TextColorTheme.InverseText, ScaleAlphaByte(238, opacity))
            End If
            Return ColorMath.WithAlpha(ctx.TextColorTheme.MutedText, ScaleAlphaByte(220, opacity))
        End Function

        ''' <summary>
        ''' Toolbar gets a faint white wash and Danger gets a tint of the theme's semantic danger
        ''' color. Other intents use the theme hover fill layer at 30% of its own alpha when that
        ''' layer is enabled, and otherwise primary text mixed with white. For example, a layer
        ''' alpha of 200 at opacity 1 gives CInt(60) = 60.
        ''' </summary>
        Private Shared Function ResolveHoverFill(ctx As JalriRexContext, opacity As Single, intent As GlyphButtonIntent) As SKColor
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(SKColors.White, ScaleAlphaByte(26, opacity))
            End If
            If intent = GlyphButtonIntent.Danger Then
                Return ColorMath.WithAlpha(Theming.DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Semantics.Danger, ScaleAlphaByte(34, opacity))
            End If
            Dim layer = ctx.InteractionTheme.Hover.Fill
            If layer.Enabled Then
                Return ScaleColorAlpha(layer.Color, 0.3F * opacity)
            End If
            Return ColorMath.WithAlpha(ColorMath.Mix(ctx.TextColorTheme.PrimaryText, SKColors.White, 0.12F), ScaleAlphaByte(26, opacity))
        End Function

        ''' <summary>
        ''' The hover outline follows the same order. Danger mixes the danger color and primary text
        ''' with factor 0.18 at alpha 132, and the theme ring is kept at 42% of its own alpha.
        ''' </summary>
        Private Shared Function ResolveHoverStroke(ctx As JalriRexContext, opacity As Single, intent As GlyphButtonIntent) As SKColor
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(SKColors.White, ScaleAlphaByte(58, opacity))
            End If
            If intent = GlyphButtonIntent.Danger Then
                Return ColorMath.WithAlpha(ColorMath.MixPerceptual(Theming.DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Semantics.Danger, ctx.TextColorTheme.PrimaryText, 0.18F), ScaleAlphaByte(132, opacity))
            End If
            Dim layer = ctx.InteractionTheme.Hover.Ring
            If layer.Enabled Then
                Return ScaleColorAlpha(layer.Color, 0.42F * opacity)
            End If
            Return ColorMath.WithAlpha(ctx.TextColorTheme.MutedText, ScaleAlphaByte(44, opacity))
        End Function

        ''' <summary>
        ''' Toolbar uses fully opaque inverse text. With an enabled hover ring, primary text is
        ''' mixed with the ring color at 0.18; without one, plain primary text is used at 236.
        ''' </summary>
        Private Shared Function ResolveHoverGlyph(ctx As JalriRexContext, opacity As Single, intent As GlyphButtonIntent) As SKColor
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(ctx.TextColorTheme.InverseText, ScaleAlphaByte(255, opacity))
            End If
            If intent = GlyphButtonIntent.Danger Then
                Return ColorMath.WithAlpha(ColorMath.MixPerceptual(Theming.DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Semantics.Danger, ctx.TextColorTheme.PrimaryText, 0.1F), ScaleAlphaByte(248, opacity))
            End If
            Dim layer = ctx.InteractionTheme.Hover.Ring
            If layer.Enabled Then
                Return ColorMath.WithAlpha(ColorMath.MixPerceptual(ctx.TextColorTheme.PrimaryText, layer.Color, 0.18F), ScaleAlphaByte(236, opacity))
            End If
            Return ColorMath.WithAlpha(ctx.TextColorTheme.PrimaryText, ScaleAlphaByte(236, opacity))
        End Function

        ''' <summary>
        ''' The pressed fill follows the hover order with stronger alphas: 40 vs 26 for Toolbar, 52
        ''' vs 34 for Danger, and 38% vs 30% of the layer. Its fallback is mixed toward black
        ''' instead of toward white.
        ''' </summary>
        Private Shared Function ResolvePressedFill(ctx As JalriRexContext, opacity As Single, intent As GlyphButtonIntent) As SKColor
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(SKColors.White, ScaleAlphaByte(40, opacity))
            End If
            If intent = GlyphButtonIntent.Danger Then
                Return ColorMath.WithAlpha(Theming.DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Semantics.Danger, ScaleAlphaByte(52, opacity))
            End If
            Dim layer = ctx.InteractionTheme.Pressed.Fill
            If layer.Enabled Then
                Return ScaleColorAlpha(layer.Color, 0.38F * opacity)
            End If
            Return ColorMath.WithAlpha(ColorMath.Mix(ctx.TextColorTheme.PrimaryText, SKColors.Black, 0.12F), ScaleAlphaByte(42, opacity))
        End Function

        ''' <summary>
        ''' The pressed ring follows the same order, with a 52% layer multiplier and a muted-text
        ''' fallback at 66.
        ''' </summary>
        Private Shared Function ResolvePressedStroke(ctx As JalriRexContext, opacity As Single, intent As GlyphButtonIntent) As SKColor
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(SKColors.White, ScaleAlphaByte(86, opacity))
            End If
            If intent = GlyphButtonIntent.Danger Then
                Return ColorMath.WithAlpha(ColorMath.MixPerceptual(Theming.DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Semantics.Danger, ctx.TextColorTheme.PrimaryText, 0.12F), ScaleAlphaByte(156, opacity))
            End If
            Dim layer = ctx.InteractionTheme.Pressed.Ring
            If layer.Enabled Then
                Return ScaleColorAlpha(layer.Color, 0.52F * opacity)
            End If
            Return ColorMath.WithAlpha(ctx.TextColorTheme.MutedText, ScaleAlphaByte(66, opacity))
        End Function

        ''' <summary>
        ''' The focus ring uses the highest outline alphas in each branch: 112 for Toolbar, 184 for
        ''' Danger, 74% of the theme focus ring, or primary text at 96.
        ''' </summary>
        Private Shared Function ResolveFocusedStroke(ctx As JalriRexContext, opacity As Single, intent As GlyphButtonIntent) As SKColor
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(SKColors.White, ScaleAlphaByte(112, opacity))
            End If
            If intent = GlyphButtonIntent.Danger Then
                Return ColorMath.WithAlpha(ColorMath.MixPerceptual(Theming.DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Semantics.Danger, ctx.TextColorTheme.PrimaryText, 0.1F), ScaleAlphaByte(184, opacity))
            End If
            Dim layer = ctx.InteractionTheme.Focused.Ring
            If layer.Enabled Then
                Return ScaleColorAlpha(layer.Color, 0.74F * opacity)
            End If
            Return ColorMath.WithAlpha(ctx.TextColorTheme.PrimaryText, ScaleAlphaByte(96, opacity))
        End Function

        ''' <summary>
        ''' Toolbar and Danger both reach 255 alpha before opacity is applied. Otherwise primary
        ''' text is used at 250, mixed with the pressed ring color at 0.24 when that layer is
        ''' enabled.
        ''' </summary>
        Private Shared Function ResolvePressedGlyph(ctx As JalriRexContext, opacity As Single, intent As GlyphButtonIntent) As SKColor
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(ctx.TextColorTheme.InverseText, ScaleAlphaByte(255, opacity))
            End If
            If intent = GlyphButtonIntent.Danger Then
                Return ColorMath.WithAlpha(ColorMath.MixPerceptual(Theming.DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Semantics.Danger, ctx.TextColorTheme.PrimaryText, 0.06F), ScaleAlphaByte(255, opacity))
            End If
            Dim layer = ctx.InteractionTheme.Pressed.Ring
            If layer.Enabled Then
                Return ColorMath.WithAlpha(ColorMath.MixPerceptual(ctx.TextColorTheme.PrimaryText, layer.Color, 0.24F), ScaleAlphaByte(250, opacity))
            End If
            Return ColorMath.WithAlpha(ctx.TextColorTheme.PrimaryText, ScaleAlphaByte(250, opacity))
        End Function

        ''' <summary>
        ''' The disabled helpers take no intent, so Toolbar and Danger buttons look the same when
        ''' disabled. The fill uses the theme disabled layer at 34% of its alpha when that layer is
        ''' enabled, and otherwise disabled text at 14.
        ''' </summary>
        Private Shared Function ResolveDisabledFill(ctx As JalriRexContext, opacity As Single) As SKColor
            Dim layer = ctx.InteractionTheme.DisabledFill
            If layer.Enabled Then
                Return ScaleColorAlpha(layer.Color, 0.34F * opacity)
            End If
            Return ColorMath.WithAlpha(ctx.TextColorTheme.DisabledText, ScaleAlphaByte(14, opacity))
        End Function

        Private Shared Function ResolveDisabledStroke(ctx As JalriRexContext, opacity As Single) As SKColor
            Return ColorMath.WithAlpha(ctx.TextColorTheme.DisabledText, ScaleAlphaByte(20, opacity))
        End Function

        ''' <summary>
        ''' The disabled glyph uses alpha 120 before opacity, far above the 14 and 20 used for the
        ''' disabled background.
        ''' </summary>
        Private Shared Function ResolveDisabledGlyph(ctx As JalriRexContext, opacity As Single) As SKColor
            Return ColorMath.WithAlpha(ctx.TextColorTheme.DisabledText, ScaleAlphaByte(120, opacity))
        End Function

        ''' <summary>
        ''' Fill and stroke are separate passes on the same bounds and radius, and each is skipped
        ''' when its alpha is 0. The stroke is a fixed 1 px whatever the dpi, and Skia centers it on
        ''' the bounds edge.
        ''' </summary>
        Private Sub DrawBackground(canvas As SKCanvas, boundsPx As SKRect, radius As Single, palette As GlyphButtonPalette)
            If canvas Is Nothing OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

            If palette.FillColor.Alpha > 0 Then
                _backgroundFillPaint.IsAntialias = True
                _backgroundFillPaint.IsDither = True
                _backgroundFillPaint.Style = SKPaintStyle.Fill
                _backgroundFillPaint.Color = palette.FillColor
                _backgroundFillPaint.Shader = Nothing
                _backgroundFillPaint.ImageFilter = Nothing
                _backgroundFillPaint.BlendMode = SKBlendMode.SrcOver
                canvas.DrawRoundRect(boundsPx, radius, radius, _backgroundFillPaint)
            End If

            If palette.StrokeColor.Alpha > 0 Then
                _backgroundStrokePaint.IsAntialias = True
                _backgroundStrokePaint.IsDither = True
                _backgroundStrokePaint.Style = SKPaintStyle.Stroke
                _backgroundStrokePaint.StrokeWidth = 1.0F
                _backgroundStrokePaint.Color = palette.StrokeColor
                _backgroundStrokePaint.Shader = Nothing
                _backgroundStrokePaint.ImageFilter = Nothing
                _backgroundStrokePaint.BlendMode = SKBlendMode.SrcOver
                canvas.DrawRoundRect(boundsPx, radius, radius, _backgroundStrokePaint)
            End If
        End Sub

        ''' <summary>
        ''' Multiplies the color's own alpha instead of setting a new one, so theme layers keep
        ''' their relative strength: alpha 255 at mul 0.74 gives CInt(188.7) = 189. A mul of 0 or
        ''' below returns Transparent, which drops the color's RGB as well.
        ''' </summary>
        Private Shared Function ScaleColorAlpha(color As SKColor, mul As Single) As SKColor
            If mul <= 0F Then Return SKColors.Transparent
            Dim a = CInt(color.Alpha * mul)
            If a < 0 Then a = 0
            If a > 255 Then a = 255
            Return ColorMath.WithAlpha(color, CByte(a))
        End Function

        ''' <summary>
        ''' Scales a token alpha by opacity with CInt, which rounds halves to even: 25 at 0.5 gives
        ''' 12.5, which becomes 12. The 0 and 255 clamps keep the CByte conversion within range.
        ''' </summary>
        Private Shared Function ScaleAlphaByte(value As Byte, opacity As Single) As Byte
            If opacity <= 0F Then Return 0

            Dim scaled = CInt(value * opacity)
            If scaled < 0 Then scaled = 0
            If scaled > 255 Then scaled = 255
            Return CByte(scaled)
        End Function

        Private Shared Function Clamp01(value As Single) As Single
            ' Non-finite input is treated as fully opaque rather than invisible.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 1.0F
            If value < 0.0F Then Return 0.0F
            If value > 1.0F Then Return 1.0F
            Return value
        End Function

        ''' <summary>
        ''' Repeat calls return at once. The flag is set before disposing, so Draw stops even if
        ''' disposing a paint fails.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            SafeDispose(_backgroundFillPaint)
            SafeDispose(_backgroundStrokePaint)
        End Sub

        ''' <summary>
        ''' An exception from Dispose is caught and handed to
        ''' DRAVOLIOExceptionSilencer.SwallowDisposeCleanup with the tag "SafeDispose" instead of
        ''' being rethrown here. The second paint is therefore still disposed when the first one
        ''' fails.
        ''' </summary>
        Private Shared Sub SafeDispose(resource As IDisposable)
            If resource Is Nothing Then Return
            Try
                resource.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    Nothing,
                    "SafeDispose")
            End Try
        End Sub
    End Class
End Namespace
