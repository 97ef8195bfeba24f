' Paints one checkbox frame onto a SkiaSharp canvas in a fixed back-to-front order: the acrylic
' box surface, a tinted inset base when checked, the state-driven interaction overlay, the check
' glyph, and finally the label. Draw is the only entry point. It builds the box and text
' rectangles with CheckBoxLayoutHelper, reads colours from the context's app and checkbox themes,
' and hands each layer to a private helper. The two sub-painters and both SKPaint objects are
' created once and reused on every frame, so paint colour and stroke width are overwritten before
' each use. Dispose releases all four, and after that Draw does nothing.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components
    ''' <summary>
    ''' CheckBox için kutu yüzeyini, seçili taban dolgusunu, etkileşim halkasını, onay işaretini ve metni çizer.
    ''' </summary>
    Friend NotInheritable Class CheckBoxPainter
        Implements IDisposable

        ''' <summary>
        ''' Set once by Dispose. Draw checks it so that a disposed painter returns without touching
        ''' released paints.
        ''' </summary>
        Private _disposed As Boolean
        Private ReadOnly _surface As DRAVOLIOVisualPrimitivesPainter
        Private ReadOnly _shadow As DRAVOLIOShadowPainter
        ''' <summary>
        ''' Stroke paint for the check mark. Round caps and joins soften the two ends and the bend
        ''' of the path. DrawCheckGlyph reassigns Color and StrokeWidth on every call.
        ''' </summary>
        Private ReadOnly _glyph As SKPaint
        ''' <summary>
        ''' Fill paint for the checked inset base. DrawValueBase reassigns its colour on every call.
        ''' </summary>
        Private ReadOnly _fill As SKPaint

        Public Sub New()
            _surface = New DRAVOLIOVisualPrimitivesPainter()
            _shadow = New DRAVOLIOShadowPainter()
            _glyph = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeJoin = SKStrokeJoin.Round
            }
            _fill = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill
            }
        End Sub

        ''' <summary>
        ''' The flag is set before anything is released, so a repeated call returns at once. Each
        ''' resource is released in its own Try, so one failing Dispose does not leave the others
        ''' alive; the exception goes to the silencer and is not rethrown.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            _disposed = True

            Try
                _surface.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Inputs\CheckBox\CheckBoxPainter.vb", 48)
            End Try

            Try
                _shadow.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Inputs\CheckBox\CheckBoxPainter.vb", 53)
            End Try

            Try
                _glyph.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Inputs\CheckBox\CheckBoxPainter.vb", 58)
            End Try

            Try
                _fill.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Inputs\CheckBox\CheckBoxPainter.vb", 63)
            End Try
        End Sub

        ''' <summary>
        ''' Later layers paint over earlier ones. The checked base sits above the acrylic surface
        ''' and below the interaction overlay, and the glyph and label come last so hover or press
        ''' tints never cover them. A missing canvas or context returns silently, but a missing
        ''' contract throws.
        ''' </summary>
        Friend Sub Draw(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, text As String, dpi As Single, isHover As Boolean, isPressed As Boolean, hasFocus As Boolean, isEnabled As Boolean, isChecked As Boolean, contract As DRAVOLIOResolvedComponentContract)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then
                Return
            End If
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then
                Return
            End If

            ' The scope object is not stored. Only its RequireAnyLayer call is made, naming the
            ' same six layers this method lists.
            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOCheckBox)(NameOf(CheckBoxPainter), contract, DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text, DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed, DRAVOLIORenderLayer.Focus).RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text, DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed, DRAVOLIORenderLayer.Focus)

            dpi = PixelSnap.SafeDpi(dpi)

            ' The layout is rebuilt from bounds and text on every frame. The control's
            ' PreciseHitTest calls BuildLayout the same way, so the drawn box and the clickable
            ' area come from one calculation.
            Dim layout As CheckBoxLayoutHelper.LayoutInfo = CheckBoxLayoutHelper.BuildLayout(ctx, boundsPx, text)
            If layout.BoxRect.Width <= 1.0F OrElse layout.BoxRect.Height <= 1.0F Then
                Return
            End If

            Dim theme As IMASAppTheme = ctx.Theme
            Dim cb As IMASCheckBoxTheme = ctx.CheckBoxTheme
            ' Checked before anything is drawn, so a partly configured theme yields an empty frame
            ' rather than a half-painted one.
            If theme Is Nothing OrElse cb Is Nothing OrElse cb.Text Is Nothing OrElse cb.Selection Is Nothing Then
                Return
            End If

            Dim foundationSurface As IMASFoundationSurfaceTheme = DRAVOLIOAppThemeContracts.Foundation(theme).Surface

            _surface.DrawAcrylicSurface(canvas, ctx, layout.BoxRect, dpi, contract)
            If isChecked Then
                DrawValueBase(canvas, layout.BoxRect, contract, dpi, cb, isEnabled)
            End If

            ' Collapses the five flags into one state for the overlay resolver; see
            ' ResolveCheckBoxMelneZaState for the priority order.
            Dim interactionState As MelneZaState = ResolveCheckBoxMelneZaState(isEnabled, isHover, isPressed, hasFocus, isChecked)
            Dim interactionSpec As DRAVOLIOVisualInteractionOverlaySpec = MelneZaResolver.Build(contract, interactionState, theme, DRAVOLIOVisualInteractionIntent.Normal)
            ' The overlay is skipped when the resolved spec enables neither fill nor ring, which
            ' avoids a draw call in quiet states.
            If interactionSpec.FillEnabled OrElse interactionSpec.RingEnabled Then
                DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, layout.BoxRect, contract, interactionSpec, dpi)
            End If
            If isChecked Then
                DrawCheckGlyph(canvas, layout.BoxRect, dpi, cb, isEnabled)
            End If
            DrawLabel(canvas, ctx, layout.TextRect, dpi, text, cb, isEnabled)
        End Sub

        Private Sub DrawValueBase(canvas As SKCanvas, boxRect As SKRect, contract As DRAVOLIOResolvedComponentContract, dpi As Single, cbTheme As IMASCheckBoxTheme, isEnabled As Boolean)
            If canvas Is Nothing Then
                Return
            End If
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If cbTheme Is Nothing OrElse cbTheme.Selection Is Nothing Then
                Return
            End If
            If boxRect.Width <= 1.0F OrElse boxRect.Height <= 1.0F Then
                Return
            End If

            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOCheckBox)(NameOf(CheckBoxPainter), contract, DRAVOLIORenderLayer.Surface).RequireAnyLayer(DRAVOLIORenderLayer.Surface)

            ' Lightens the theme's selection fill by mixing it 0.16 toward white.
            Dim pressedFillColor As SKColor = ColorMath.Mix(cbTheme.Selection.FillBase, SKColors.White, 0.16F)
            Dim pressedFillAlpha As Byte = CheckBoxTokens.CheckedFillAlpha
            If Not isEnabled Then
                ' A disabled box loses 20 alpha but never drops below 40. A token of 200 gives
                ' 180, and a token of 50 gives 40.
                pressedFillAlpha = CByte(Math.Max(40, CInt(pressedFillAlpha) - 20))
            End If

            ' The inset scales with dpi: 1.25 px at 1.0 and 2.5 px at 2.0.
            Dim pressedInsetPx As Single = 1.25F * dpi
            Dim pressedInsetRect As SKRect = PixelSnap.SnapRectHalf(PixelSnap.InsetAll(boxRect, pressedInsetPx))
            ' A box too small for the inset skips both the fill and the ring that follows.
            If pressedInsetRect.Width <= 1.0F OrElse pressedInsetRect.Height <= 1.0F Then
                Return
            End If

            Dim selectedSurfaceRadius As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, boxRect, dpi)
            ' The inner radius is derived from the outer surface radius and the inset, so the
            ' inset fill follows the box's corner curve instead of reusing the outer radius.
            Dim pressedInsetRadius As Single = CornerRadii.ResolveInsetRadiusPx(selectedSurfaceRadius, pressedInsetPx)

            _fill.Color = pressedFillColor.WithAlpha(pressedFillAlpha)
            canvas.DrawRoundRect(pressedInsetRect, pressedInsetRadius, pressedInsetRadius, _fill)

            Dim pressedRingColor As SKColor = ColorMath.Mix(cbTheme.Selection.RingBase, SKColors.White, 0.08F)
            ' A ring-only spec: the fill is off and transparent, and the ring is pulled 1 px × dpi
            ' inside the box edge.
            Dim pressedInteractionSpec As DRAVOLIOVisualInteractionOverlaySpec = New DRAVOLIOVisualInteractionOverlaySpec() With {
                .FillEnabled = False,
                .RingEnabled = True,
                .Fill = SKColors.Transparent,
                .Ring = pressedRingColor.WithAlpha(CheckBoxTokens.CheckedRingAlpha),
                .FillBlendMode = SKBlendMode.SrcOver,
                .ExtraFillInsetPx = 0.0F,
                .ExtraRingInsetPx = 1.0F * dpi,
                .Shape = DRAVOLIOVisualInteractionOverlayShape.Closed
            }
            ' This is the same overlay routine Draw uses for interaction states, here driven by
            ' the fixed ring-only spec above.
            DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, boxRect, contract, pressedInteractionSpec, dpi, 0.0F, 0.0F, 1.0F, 1.0F)
        End Sub

        Private Sub DrawCheckGlyph(canvas As SKCanvas, boxRect As SKRect, dpi As Single, cbTheme As IMASCheckBoxTheme, isEnabled As Boolean)
            If canvas Is Nothing OrElse cbTheme Is Nothing OrElse cbTheme.Selection Is Nothing Then
                Return
            End If
            If boxRect.Width <= 1.0F OrElse boxRect.Height <= 1.0F Then
                Return
            End If

            Dim glyphColor As SKColor = cbTheme.Selection.GlyphColor
            If Not isEnabled Then
                ' Disabled keeps the glyph's hue and only replaces its alpha with the disabled
                ' token.
                glyphColor = glyphColor.WithAlpha(CheckBoxTokens.DisabledGlyphAlpha)
            End If

            _glyph.Color = glyphColor
            ' Stroke width scales with dpi but has a floor of 1.15 px. For example, a token of 1.0
            ' at dpi 1 is raised to 1.15.
            _glyph.StrokeWidth = Math.Max(1.15F, CheckBoxTokens.GlyphStroke * dpi)

            ' Using disposes the path after drawing. A Nothing result means the box was too small,
            ' and the method exits without drawing.
            Using glyphPath As SKPath = ResolvePremiumCheckGlyphPath(boxRect, dpi)
                If glyphPath Is Nothing Then
                    Exit Sub
                End If

                canvas.DrawPath(glyphPath, _glyph)
            End Using
        End Sub


        ''' <summary>
        ''' Builds the check mark as two cubic Bézier segments inside the box inset by GlyphInset ×
        ''' dpi. All points are fractions of that rect, so the mark scales with the box. For a 20×20
        ''' rect at the origin, the stroke starts at (1.2, 11.2), dips to (7.6, 17.6) and ends at
        ''' (19.2, 3.2). The caller owns and disposes the returned path.
        ''' </summary>
        Private Shared Function ResolvePremiumCheckGlyphPath(boxRect As SKRect, dpi As Single) As SKPath
            If boxRect.Width <= 1.0F OrElse boxRect.Height <= 1.0F Then
                Return Nothing
            End If

            Dim inset As Single = CheckBoxTokens.GlyphInset * dpi
            Dim rect As New SKRect(boxRect.Left + inset, boxRect.Top + inset, boxRect.Right - inset, boxRect.Bottom - inset)
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then
                Return Nothing
            End If

            Dim start As New SKPoint(rect.Left + rect.Width * 0.06F, rect.Top + rect.Height * 0.56F)
            Dim bottom As New SKPoint(rect.Left + rect.Width * 0.38F, rect.Bottom - rect.Height * 0.12F)
            Dim [end] As New SKPoint(rect.Right - rect.Width * 0.04F, rect.Top + rect.Height * 0.16F)

            Dim p As New SKPath()
            p.MoveTo(start)
            p.CubicTo(
                rect.Left + rect.Width * 0.18F, rect.Top + rect.Height * 0.66F,
                rect.Left + rect.Width * 0.27F, rect.Bottom - rect.Height * 0.08F,
                bottom.X, bottom.Y)
            p.CubicTo(
                rect.Left + rect.Width * 0.56F, rect.Top + rect.Height * 0.62F,
                rect.Right - rect.Width * 0.22F, rect.Top + rect.Height * 0.28F,
                [end].X, [end].Y)
            Return p
        End Function

        ''' <summary>
        ''' Nothing is drawn for a null or empty label or a text rect of 1 px or less. Only the
        ''' colour varies with state; the remaining typography arguments are fixed values passed
        ''' straight through.
        ''' </summary>
        Private Sub DrawLabel(canvas As SKCanvas, ctx As JalriRexContext, textRect As SKRect, dpi As Single, text As String, cbTheme As IMASCheckBoxTheme, isEnabled As Boolean)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse textRect.Width <= 1.0F OrElse textRect.Height <= 1.0F _
            OrElse String.IsNullOrEmpty(text) OrElse cbTheme Is Nothing _
            OrElse cbTheme.Text Is Nothing Then
                Return
            End If

            Dim color As SKColor = If(isEnabled, cbTheme.Text.Normal, cbTheme.Text.Disabled)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, textRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, color, TypographyTextPrimitives.TextAlign.Left, False, New SKColor(), 0.6F, CByte(18), CByte(0), 0.75F, New SKColor(), New SKColor())
        End Sub

        ''' <summary>
        ''' The first matching flag wins: disabled, then pressed, focused, hovered, checked,
        ''' enabled. A checked, hovered and focused box resolves to Focused, so the Checked look
        ''' appears only with no pointer or focus state. Draw still paints the checked base and
        ''' glyph on its own.
        ''' </summary>
        Private Shared Function ResolveCheckBoxMelneZaState(isEnabled As Boolean, isHover As Boolean, isPressed As Boolean, hasFocus As Boolean, isChecked As Boolean) As MelneZaState
            If Not isEnabled Then Return MelneZaState.Disabled
            If isPressed Then Return MelneZaState.Pressed
            If hasFocus Then Return MelneZaState.Focused
            If isHover Then Return MelneZaState.Hovered
            If isChecked Then Return MelneZaState.Checked
            Return MelneZaState.Enabled
        End Function
    End Class

End Namespace
