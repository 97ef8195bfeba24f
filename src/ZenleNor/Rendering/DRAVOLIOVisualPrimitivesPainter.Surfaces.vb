Option Strict On
Option Explicit On
Imports SkiaSharp
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports ZenleNor.Architecture
Imports ZenleNor.Diagnostics
Imports ZenleNor.Values
Imports ZenleNor.Values.CommonEnums
Imports ZenleNor.Values.ColorMath
Namespace ZenleNor.Rendering

    Partial Friend NotInheritable Class DRAVOLIOVisualPrimitivesPainter
REM SURFACE AND CHROME DRAW ROUTERS
REM Preserves the production API while forwarding leaf emitters to owned visual resources.
REM ════════════════════════════════════════════════════════════════════════════════
REM Standard surface family routers
REM PUBLIC LOCAL API
REM ════════════════════════════════════════════════════════════════════════════════
    REM Calling convention:
    REM - Drawing is painter-only; named draw entry points start with Draw.
    REM - Callers pass already-resolved components (context, rect, DPI, contract,
    REM   style value, palette, or explicit paint builder) for real local renderer use.
    REM Helpers are allowed to operate on local canvas-local rectangles after transforms
    REM have already been applied by the owning control.

    REM Draws the panel shell material behind canvas transforms using the local material selector.
        Friend Sub DrawPanelShellAcrylic_NoShadow(canvas As SKCanvas,
                                               ctx As JalriRexContext,
                                               r As SKRect,
                                               dpi As Single,
                                               contract As DRAVOLIOResolvedComponentContract)

            ' Delegates entirely to DrawAcrylicSurface, so panel shells get the material-slot
            ' route and the palette border strokes as well.
            DrawAcrylicSurface(canvas, ctx, r, dpi, contract)

        End Sub

REM Panel shell body only: theme palette fill without frame strokes.
        Friend Sub DrawPanelShellAcrylicBody_NoShadow(canvas As SKCanvas,
                                                   ctx As JalriRexContext,
                                                   r As SKRect,
                                                   dpi As Single,
                                                   contract As DRAVOLIOResolvedComponentContract)
REM Bounds
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' A missing canvas or context skips drawing silently, but a missing contract is a
            ' caller error and throws.
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            ' Rects 1 px or smaller in either dimension draw nothing.
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
            ' The contract must pass its consumable check before any radius or palette is read
            ' from it.
            contract.AssertConsumable()
REM Radius and ring boundary resolve from the same rect.
            Dim fxBase As SKRect
            ' If no base rect can be resolved, nothing is drawn.
            If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, Nothing, fxBase) Then
                Return
            End If
            ' The radius comes from fxBase rather than r, so the corners match the rect that is
            ' actually painted.
            Dim radius = ResolveSurfaceRadiusPx(contract, fxBase, dpi)
REM Safe stroke help boundary
            radius = PixelSnap.SafeRadius(radius)

            Dim palette As DRAVOLIOAcrylicEffectPaletteResolver.AcrylicPalette
            ' If the theme yields no palette, nothing is drawn. There is no fallback fill.
            If DRAVOLIOAcrylicEffectPaletteResolver.TryResolveThemePalette(ctx, contract, palette) Then
                ' Both border colours are transparent, so only the body is painted and the frame
                ' strokes are left to the caller.
                _visualResources.CoolAcrylic.DrawCoolAcrylicBody(canvas, fxBase, radius, dpi,
                                                                 contract.SurfaceFamily,
                                                                 palette.Top, palette.Mid, palette.Bot,
                                                                 palette.Wash, SKColors.Transparent, SKColors.Transparent)
            End If
        End Sub

        Friend Sub DrawFensterSurfacePremium_NoShadow(canvas As SKCanvas,
                                                   ctx As JalriRexContext,
                                                   r As SKRect,
                                                   dpi As Single,
                                                   contract As DRAVOLIOResolvedComponentContract)

            ' Same path as DrawAcrylicSurface, including its guards and fallback.
            DrawAcrylicSurface(canvas, ctx, r, dpi, contract)

        End Sub

        Friend Sub DrawFensterSurfacePremiumBody_NoShadow(canvas As SKCanvas,
                                                       ctx As JalriRexContext,
                                                       r As SKRect,
                                                       dpi As Single,
                                                       contract As DRAVOLIOResolvedComponentContract)

            ' The Fenster body is the panel shell body, with no frame strokes.
            DrawPanelShellAcrylicBody_NoShadow(canvas, ctx, r, dpi, contract)

        End Sub

REM Acrylic surface: material slot route first, theme palette acrylic body otherwise.
        Friend Sub DrawAcrylicSurface(canvas As SKCanvas,
                                      ctx As JalriRexContext,
                                      r As SKRect,
                                      dpi As Single,
                                      contract As DRAVOLIOResolvedComponentContract)
REM Bounds
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
            contract.AssertConsumable()
REM Radius and ring boundary resolve from the same rect.
            Dim fxBase As SKRect
            If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, Nothing, fxBase) Then
                Return
            End If
            Dim radius = ResolveSurfaceRadiusPx(contract, fxBase, dpi)
REM Safe stroke help boundary
            radius = PixelSnap.SafeRadius(radius)

            ' Short-circuit order matters. With the runtime switch off, the material slot is never
            ' tried. With it on, a False result drops to the palette body below.
            If Not DRAVOLIOSurfaceMaterialRuntimeSwitch.IsActive OrElse
               Not DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.TryDrawMaterialSlotSurfaceVisual(
                    canvas, ctx, fxBase,
                    DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                    DRAVOLIOSurfaceSlot.Body,
                    "auto",
                    dpi, radius, 1.0F,
                    DRAVOLIOSurfaceRole.Control,
                    DRAVOLIOSurfaceRole.Unknown,
                    -1, -1,
                    DRAVOLIOSurfaceFrameStrength.Level3,
                    DRAVOLIOSurfaceFrameStrength.Level3,
                    True) Then
                ' This fallback passes the palette borders, unlike the body-only variant, so the
                ' frame strokes are drawn here.
                Dim palette As DRAVOLIOAcrylicEffectPaletteResolver.AcrylicPalette
                If DRAVOLIOAcrylicEffectPaletteResolver.TryResolveThemePalette(ctx, contract, palette) Then
                    _visualResources.CoolAcrylic.DrawCoolAcrylicBody(canvas, fxBase, radius, dpi,
                                                                     contract.SurfaceFamily,
                                                                     palette.Top, palette.Mid, palette.Bot,
                                                                     palette.Wash, palette.BorderOuter, palette.BorderInner)
                End If
            End If
        End Sub

REM Acrylic surface with explicitly supplied family, radius and colors.
        Friend Sub DrawAcrylicSurfaceExplicit(canvas As SKCanvas,
                                              r As SKRect,
                                              dpi As Single,
                                              fam As SurfaceFamily,
                                              radius As Single,
                                              topCol As SKColor,
                                              midCol As SKColor,
                                              botCol As SKColor,
                                              wash As SKColor,
                                              borderOuter As SKColor,
                                              borderInner As SKColor)

            ' No contract is involved. The caller's radius is only passed through SafeRadius and
            ' is never resolved from a family.
            If _disposed OrElse canvas Is Nothing Then Return
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
            Dim fxBase As SKRect
            ' The explicit radius is used as given against fxBase, even when fxBase differs from
            ' r.
            If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, Nothing, fxBase) Then
                Return
            End If
            radius = PixelSnap.SafeRadius(radius)
            _visualResources.CoolAcrylic.DrawCoolAcrylicBody(canvas, fxBase, radius, dpi,
                                                             fam, topCol, midCol, botCol,
                                                             wash, borderOuter, borderInner)

        End Sub

REM ════════════════════════════════════════════════════════════════════════════════
REM Shared surface runtime entry and shape carriers.
REM Registry boundary
REM ════════════════════════════════════════════════════════════════════════════════
REM Draw implementation members without family-specific wrappers are listed after this block.
REM DRAVOLIOSurfaceInteractionRing owns radius address, dpi100, and snap-step
REM DTOs. DPI icon size-key helpers are owned by their icon entry.
REM ════════════════════════════════════════════════════════════════════════════════
REM Runtime surface shape — lifetime-backed composite, not leaf primitive
        Friend Sub DrawCrystalIceSurfaceComposite(canvas As SKCanvas,
                                             baseRect As SKRect,
                                             radius As Single,
                                             dpi As Single,
                                             fam As SurfaceFamily,
                                             topCol As SKColor,
                                             midCol As SKColor,
                                             botCol As SKColor,
                                             wash As SKColor,
                                             borderOuter As SKColor,
                                             borderInner As SKColor)

            ' No base-rect resolution happens here. The body receives baseRect and radius exactly
            ' as passed, and only the frame applies SafeRadius.
            If _disposed OrElse canvas Is Nothing Then Return
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Return

            _visualResources.CrystalIce.DrawCrystalIceBody(canvas, baseRect, radius, dpi,
                                                           fam, topCol, midCol, botCol, wash)
            ' The frame is drawn after the body so its strokes sit on top of the fill.
            DrawCrystalIceCompositeFrame(canvas, baseRect, radius, dpi, midCol, borderOuter, borderInner)

        End Sub

        Friend Sub DrawCrystalIceBody(canvas As SKCanvas,
                               baseRect As SKRect,
                               radius As Single,
                               dpi As Single,
                               fam As SurfaceFamily,
                               topCol As SKColor,
                               midCol As SKColor,
                               botCol As SKColor,
                               wash As SKColor)

            If _disposed OrElse canvas Is Nothing Then Return
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Return

            _visualResources.CrystalIce.DrawCrystalIceBody(canvas, baseRect, radius, dpi,
                                                           fam, topCol, midCol, botCol, wash)

        End Sub

REM ── Crystal Ice composite frame ─────────────────────────────────────────────
REM outer crisp gradient edge + inner soft white highlight. Router-local support only.
        Private Shared Sub DrawCrystalIceCompositeFrame(canvas As SKCanvas,
                                             baseRect As SKRect,
                                             radius As Single,
                                             dpi As Single,
                                             midCol As SKColor,
                                             borderOuter As SKColor,
                                             borderInner As SKColor)

            If canvas Is Nothing Then Return
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Return
            ' Sanitised here because this helper can be reached without any of the router guards.
            dpi = PixelSnap.SafeDpi(dpi)

            radius = PixelSnap.SafeRadius(radius)
            ' The edge colour is borderOuter pulled 4% toward midCol with alpha 52. The inner
            ' colour is borderInner pulled 8% toward midCol with alpha 12, which keeps the inner
            ' highlight far fainter than the edge.
            Dim edgeCol = WithAlpha(MixLinear(borderOuter, midCol, 0.04F), 52)
            Dim innerCol = WithAlpha(MixLinear(borderInner, midCol, 0.08F), 12)

            ' The pixel widths and the 1 px inset are base values. ScaleBorderSpec applies dpi to
            ' the spec before it is drawn. Each Draw flag follows its colour's alpha, so a fully
            ' transparent colour skips its stroke, and the hairline and glow are always off.
            Dim spec = New DRAVOLIOSurfaceFrameBorderSpec() With {
                .OuterColor = edgeCol,
                .InnerColor = innerCol,
                .HairlineColor = SKColors.Transparent,
                .GlowColor = SKColors.Transparent,
                .OuterStrokePx = 0.9F,
                .InnerStrokePx = 0.72F,
                .HairlineStrokePx = 0.0F,
                .GlowStrokePx = 0.0F,
                .InnerInsetPx = 1.0F,
                .HairlineAlpha = 0,
                .GlowAlpha = 0,
                .GlowBlurSigmaPx = 0.0F,
                .DrawOuter = edgeCol.Alpha > 0,
                .DrawInner = innerCol.Alpha > 0,
                .DrawHairline = False,
                .DrawGlow = False
            }

            ' The border painter is created and disposed on every call and holds no state between
            ' frames.
            Using frame As New DRAVOLIOSurfaceFrameBorderPainter()
                frame.Draw(canvas, baseRect, radius, dpi, DRAVOLIOSurfaceFramePainter.ScaleBorderSpec(spec, dpi))
            End Using
        End Sub

REM ════════════════════════════════════════════════════════════════════════════════
REM Runtime operable chrome routers
REM PUBLIC LOCAL API
REM ════════════════════════════════════════════════════════════════════════════════
    REM Calling convention:
    REM - Drawing is painter-only; named draw entry points start with Draw.
    REM - Callers pass already-resolved components (context, rect, DPI, contract,
    REM   style value, palette, or explicit paint builder) for real local renderer use.
    REM Helpers are allowed to operate on local canvas-local rectangles after transforms
    REM have already been applied by the owning control.

REM These internal routers keep the public-local behavior centralized
REM while avoiding OptionalState*Style routing into the live library.
        Friend Shared Function BuildButtonChromeSpec(theme As DRAVOLIOButtonSurfaceTheme) As ButtonChromeSpec
            ' Plain one-to-one copy of the theme colours with no interaction state applied.
            Return New ButtonChromeSpec() With {
                .FillTop = theme.FillTop,
                .FillBottom = theme.FillBottom,
                .BorderOuter = theme.BorderOuter,
                .BorderInner = theme.BorderInner,
                .InnerHighlight = theme.InnerHighlight,
                .InnerShade = theme.InnerShade,
                .MaterialWash = theme.MaterialWash,
                .BodyGlow = theme.BodyGlow,
                .TopSheen = theme.TopSheen
            }
        End Function

        ''' <summary>Button chrome spec from theme + interaction state with smooth state morph.</summary>
        Friend Shared Function BuildButtonChromeSpec(theme As DRAVOLIOButtonSurfaceTheme,
                                                      state As DRAVOLIOVisualInteractionState) As ButtonChromeSpec
            ' Converts to the action chrome spec, morphs it by state, and converts back. All three
            ' field lists must stay in sync, or a colour silently keeps its default.
            Dim raw = BuildButtonChromeSpec(theme)
            Dim morphed = DRAVOLIOActionChromePainter.MorphActionChromeSpecByState(
                New DRAVOLIOActionChromePainter.DRAVOLIOActionChromeSpec() With {
                    .FillTop = raw.FillTop, .FillBottom = raw.FillBottom,
                    .BorderOuter = raw.BorderOuter, .BorderInner = raw.BorderInner,
                    .InnerHighlight = raw.InnerHighlight, .InnerShade = raw.InnerShade,
                    .MaterialWash = raw.MaterialWash, .BodyGlow = raw.BodyGlow,
                    .TopSheen = raw.TopSheen},
                state)
            Return New ButtonChromeSpec() With {
                .FillTop = morphed.FillTop, .FillBottom = morphed.FillBottom,
                .BorderOuter = morphed.BorderOuter, .BorderInner = morphed.BorderInner,
                .InnerHighlight = morphed.InnerHighlight, .InnerShade = morphed.InnerShade,
                .MaterialWash = morphed.MaterialWash, .BodyGlow = morphed.BodyGlow,
                .TopSheen = morphed.TopSheen}
        End Function

        Friend Sub DrawButtonChrome(canvas As SKCanvas,
                                    ctx As JalriRexContext,
                                    r As SKRect,
                                    dpi As Single,
                                    contract As DRAVOLIOResolvedComponentContract,
                                    spec As ButtonChromeSpec)
REM Bounds
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' The guards match the surface routers: silent return for a missing canvas or context,
            ' and a throw for a missing contract.
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
            contract.AssertConsumable()
REM Radius and ring boundary resolve from the same rect.
            Dim fxBase As SKRect
            If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, Nothing, fxBase) Then
                Return
            End If
            ' Uses the surface radius resolver, not ResolveInteractionRadiusPx, so the button
            ' shell matches the other surfaces of the same family.
            Dim radius = ResolveSurfaceRadiusPx(contract, fxBase, dpi)
REM Safe stroke help boundary
            radius = PixelSnap.SafeRadius(radius)
REM Shell boundary
            _visualResources.ActionChrome.DrawActionChrome(canvas, ctx, fxBase, radius, dpi,
                New DRAVOLIOActionChromePainter.DRAVOLIOActionChromeSpec() With {
                    .FillTop = spec.FillTop,
                    .FillBottom = spec.FillBottom,
                    .BorderOuter = spec.BorderOuter,
                    .BorderInner = spec.BorderInner,
                    .InnerHighlight = spec.InnerHighlight,
                    .InnerShade = spec.InnerShade,
                    .MaterialWash = spec.MaterialWash,
                    .BodyGlow = spec.BodyGlow,
                    .TopSheen = spec.TopSheen
                })
        End Sub

REM ════════════════════════════════════════════════════════════════════════════════
REM Runtime surface, input, and operable surface routers
REM PUBLIC LOCAL API
REM ════════════════════════════════════════════════════════════════════════════════
    REM Calling convention:
    REM - Drawing is painter-only; named draw entry points start with Draw.
    REM - Callers pass already-resolved components (context, rect, DPI, contract,
    REM   style value, palette, or explicit paint builder) for real local renderer use.
    REM Helpers are allowed to operate on local canvas-local rectangles after transforms
    REM have already been applied by the owning control.

        Friend Sub DrawCardSurface(canvas As SKCanvas,
                           ctx As JalriRexContext,
                           r As SKRect,
                           dpi As Single,
                           contract As DRAVOLIOResolvedComponentContract,
                           v As DRAVOLIOCardVisualStyle)

REM Bounds
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
            contract.AssertConsumable()
REM Radius and ring boundary resolve from the same rect.
            Dim fxBase As SKRect
            If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, Nothing, fxBase) Then
                Return
            End If
            Dim radius = ResolveSurfaceRadiusPx(contract, fxBase, dpi)
REM Safe stroke help boundary
            radius = PixelSnap.SafeRadius(radius)

REM ── Route through Material Surface Runtime (App routing level) ─────────
REM Material surfaces use BodyVisual + BorderVisual (2 slots, not 8+ tokens).
REM Falls back to legacy per-family rendering when Material route not selected.
            Dim cardBorderStrength As DRAVOLIOSurfaceFrameStrength =
                If(v = DRAVOLIOCardVisualStyle.Secondary,
                   DRAVOLIOSurfaceFrameStrength.Level3,
                   DRAVOLIOSurfaceFrameStrength.Level4)

            ' Secondary cards use level 3 for both numeric levels and for the border strength.
            ' Every other card style uses level 4. When the runtime reports that it drew, nothing
            ' else is painted.
            If DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.TryDrawRuntimeSurfaceVisual(
                canvas, ctx, fxBase,
                DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                "auto",
                dpi, radius, 1.0F,
                DRAVOLIOSurfaceRole.Card,
                If(v = DRAVOLIOCardVisualStyle.Secondary, 3, 4),
                If(v = DRAVOLIOCardVisualStyle.Secondary, 3, 4),
                cardBorderStrength,
                False, True) Then
REM Material surface rendered via the runtime consumer path.
            Else
REM Default card surface remains Elevated; Crystal Ice is only a selectable coexisting surface treatment.
REM ── Legacy fallback: Elevated fill + card frame ────────────────────
                _visualResources.ElevatedFill.DrawElevatedSurfaceFill(canvas, ctx, fxBase, radius, dpi, v)
                ' The legacy frame is drawn after the elevated fill so the strokes are not covered
                ' by the fill.
                _visualResources.CardFrame.Draw(canvas, ctx, fxBase, radius, dpi, v)
            End If
        End Sub

REM Input field chrome, flat variant.
        Friend Sub DrawInputBaseFlat(canvas As SKCanvas,
                                     ctx As JalriRexContext,
                                     r As SKRect,
                                     dpi As Single,
                                     isDisabled As Boolean,
                                     contract As DRAVOLIOResolvedComponentContract)

            ' Unlike the surface routers, no canvas, context or size guard runs here. The
            ' arguments reach the input-field painter unchanged, without base-rect or radius
            ' resolution.
            If _disposed Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()
            _visualResources.InputField.DrawInputFieldChromeFlat(canvas, ctx, r, dpi, isDisabled, contract)

        End Sub

REM Input field chrome with hover / pressed / focus / disabled / read-only states.
        Friend Sub DrawInputSurface(canvas As SKCanvas,
                                         ctx As JalriRexContext,
                                         r As SKRect,
                                         dpi As Single,
                                         isHover As Boolean,
                                         isPressed As Boolean,
                                         hasFocus As Boolean,
                                         isDisabled As Boolean,
                                         contract As DRAVOLIOResolvedComponentContract,
                                         Optional isReadOnly As Boolean = False)

            ' Same guard pattern as DrawInputBaseFlat. isReadOnly defaults to False, so callers
            ' that omit it get the editable look.
            If _disposed Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()
            _visualResources.InputField.DrawInputFieldChrome(canvas, ctx, r, dpi, isHover, isPressed, hasFocus, isDisabled, contract, isReadOnly)

        End Sub

REM Chevron glyph rect: fixed-width zone at the right edge, glyph centered in it.
        Friend Shared Function ComputeChevronDownGlyphRect(rBase As SKRect, dpi As Single) As SKRect
            ' Worked example: at dpi 1.5 the zone is 42 px wide and the glyph is 27 px square. For
            ' rBase right 200, top 0, bottom 40, the zone spans 158 to 200 and the glyph spans
            ' 165.5 to 192.5 horizontally and 6.5 to 33.5 vertically. The zone is not clamped to
            ' rBase, so in a rect narrower than the zone it extends past the left edge.
            dpi = PixelSnap.SafeDpi(dpi)
            Dim zoneW = 28.0F * dpi
            Dim zone As New SKRect(rBase.Right - zoneW, rBase.Top, rBase.Right, rBase.Bottom)
            Dim glyph = 18.0F * dpi
            Return New SKRect(zone.MidX - glyph / 2.0F, zone.MidY - glyph / 2.0F, zone.MidX + glyph / 2.0F, zone.MidY + glyph / 2.0F)
        End Function

REM DRAW: public local (canvas, ctx, glyphRect, dpi) with no surface-local semantic coupling.
REM glyphRect is already decided by the owner/caller. It is the final local rect
    REM for this glyph. This painter only renders the glyph on that rect.
        Friend Sub DrawChevronDown(canvas As SKCanvas,
                                        ctx As JalriRexContext,
                                        glyphRect As SKRect,
                                        dpi As Single,
                                        isDisabled As Boolean)

            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            If glyphRect.Width <= 1.0F OrElse glyphRect.Height <= 1.0F Then Return
            ' Sanitised before any of the padding and stroke math below.
            dpi = PixelSnap.SafeDpi(dpi)

            Dim inputTheme As IMASInputTheme = ctx.InputTheme
            ' A theme without input colours draws no chevron.
            If inputTheme Is Nothing Then Return

            Dim col As SKColor = If(isDisabled, inputTheme.Text.Disabled, inputTheme.Text.Normal)
            ' Enabled text alpha is capped at 220 so the glyph sits slightly softer than the text.
            ' The disabled colour keeps its own alpha unchanged.
            If Not isDisabled AndAlso col.Alpha > 220 Then
                col = col.WithAlpha(CByte(220))
            End If

            ' The pads come to 6 px and 7 px per unit of dpi. For an 18 px glyph at dpi 1, the
            ' arms run from x 6 and x 12 at y 7 down to a tip at about y 12.05, because the bottom
            ' pad is shrunk by 0.85.
            Dim padX = 10.0F * dpi * 0.6F
            Dim padY = 10.0F * dpi * 0.7F
            Dim xLeft = glyphRect.Left + padX
            Dim xRight = glyphRect.Right - padX
            Dim xMid = glyphRect.MidX
            Dim yTop = glyphRect.Top + padY
            Dim yTip = glyphRect.Bottom - padY * 0.85F
            ' The stroke never drops below 1 px, so the glyph stays visible at very small dpi.
            Dim strokeW = Math.Max(1.6F * dpi, 1.0F)

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeJoin = SKStrokeJoin.Round,
                .StrokeWidth = strokeW,
                .Color = col}
                ' One open path with round joins gives a single continuous stroke through the tip
                ' instead of two overlapping segments.
                Using chevron As New SKPath()
                    chevron.MoveTo(xLeft, yTop)
                    chevron.LineTo(xMid, yTip)
                    chevron.LineTo(xRight, yTop)
                    canvas.DrawPath(chevron, paint)
                End Using
            End Using
        End Sub

        Friend Sub DrawButtonBaseSurface_NoAcrylic(canvas As SKCanvas,
                                           ctx As JalriRexContext,
                                           r As SKRect,
                                           dpi As Single,
                                           contract As DRAVOLIOResolvedComponentContract)

REM Base DRAVOLIOAppTheme / non-Acrylic route only.
REM Current flat color + semantic gradients, plus a single-pass dedicated Blur on the
REM UsesBlur base-layer root. The surface token remains a non-blurred gray fence for
REM SurfaceBrush, while legacy surface gradients may come from Surface.Bg; surface border
REM semantics use Surface.Border. Keep UsesAcrylic true so the same pixel does not
REM enter the Acrylic + Blur stack twice. No radial lens alphas, border spotlights,
                REM or fallback strokes that must protect Acrylic base composition.
REM Bounds
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Same guard order as the other routers: silent return for a missing canvas or
            ' context, and a throw for a missing contract.
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
            contract.AssertConsumable()

            Dim app = ctx.Theme
            Dim st As IMASFoundationSurfaceTheme = If(app Is Nothing, Nothing, DRAVOLIOAppThemeContracts.Foundation(app).Surface)
            ' A context without an app theme, or a theme without a foundation surface, draws
            ' nothing.
            If st Is Nothing Then Return
REM Radius and ring boundary resolve from the same rect.
            Dim fxBase As SKRect
            If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, Nothing, fxBase) Then
                Return
            End If
            Dim radius = ResolveSurfaceRadiusPx(contract, fxBase, dpi)
REM Safe stroke help boundary
            radius = PixelSnap.SafeRadius(radius)
REM Family token resolve consumer
            Dim fillTop As SKColor = st.SurfaceTop
            Dim fillMid As SKColor = st.SurfaceMid
            Dim fillBot As SKColor = st.SurfaceBot
            Dim materialWash As SKColor = st.MaterialWash
            ' The family's acrylic profile only adjusts the theme colours below. A zero strength
            ' leaves each colour as the theme gave it.
            Dim acrylicProfile = DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(contract.SurfaceFamily)
            If acrylicProfile.BottomAnchorStrength > 0.0F Then
                ' The bottom colour moves toward a darker copy of itself by strength times 0.24.
                ' At strength 1 that is 24% of the way.
                fillBot = MixLinear(fillBot, TowardBlack(fillBot, 0.24F), acrylicProfile.BottomAnchorStrength * 0.24F)
            End If
            If acrylicProfile.TopBandEmphasis > 0.0F Then
                ' The top colour is lifted toward white by emphasis times 10%, and the mid colour
                ' by emphasis times 2.8%. At emphasis 0.5 that gives 5% and 1.4%, so the top band
                ' brightens much more than the middle.
                fillTop = MixLinear(fillTop, SKColors.White, acrylicProfile.TopBandEmphasis * 0.10F)
                fillMid = MixLinear(fillMid, SKColors.White, acrylicProfile.TopBandEmphasis * 0.028F)
            End If
REM Persistent thin-edge boundary return
            Dim borderOuter = st.BorderOuter
            Dim borderInner = st.BorderInner
            ' Only a fully transparent border is replaced: ink at alpha 52 outside and white at
            ' alpha 34 inside. A partly transparent theme border is kept as given, so this surface
            ' always has a visible edge.
            If borderOuter.Alpha = 0 Then borderOuter = WithAlpha(Color.Core.Ink, 52)
            If borderInner.Alpha = 0 Then borderInner = WithAlpha(SKColors.White, 34)

            _visualResources.CoolAcrylic.DrawCoolAcrylicBody(canvas, fxBase, radius, dpi,
                                                             contract.SurfaceFamily,
                                                             fillTop, fillMid, fillBot,
                                                             materialWash, borderOuter, borderInner)

        End Sub

REM ════════════════════════════════════════════════════════════════════════════════
REM Chip and composite child resource routers
REM PUBLIC LOCAL API
REM ════════════════════════════════════════════════════════════════════════════════
    REM Calling convention:
    REM - Drawing is painter-only; named draw entry points start with Draw.
    REM - Callers pass already-resolved components (context, rect, DPI, contract,
    REM   style value, palette, or explicit paint builder) for real local renderer use.
    REM Helpers are allowed to operate on local canvas-local rectangles after transforms
    REM have already been applied by the owning control.
REM Routes runtime soft-chip chrome through the owned atomic resource painter directly.

REM Byte alpha base boundary
        Friend Shared Function BuildChipBaseSpec(appTheme As IMASAppTheme,
                                          surfaceTheme As IMASFoundationSurfaceTheme,
                                          Optional midT As Single = 0.55F,
                                          Optional topA As Byte = 165,
                                          Optional midA As Byte = 145,
                                          Optional botA As Byte = 165) As ChipBaseSpec

            ' The defaults are a middle position of 0.55 with alphas 165, 145 and 165, which
            ' leaves the middle slightly more transparent than the ends. Both overloads build
            ' through DRAVOLIOSoftChipChromePainter, so any normalisation there applies to them as
            ' well.
            Dim core = DRAVOLIOSoftChipChromePainter.BuildSoftChipChromeSpec(appTheme, surfaceTheme, midT, topA, midA, botA)
            Return New ChipBaseSpec() With {
                .Top = core.Top,
                .Bot = core.Bot,
                .MidT = core.MidT,
                .TopAlpha = core.TopAlpha,
                .MidAlpha = core.MidAlpha,
                .BotAlpha = core.BotAlpha
            }
        End Function

        Friend Shared Function BuildChipBaseSpec(top As SKColor,
                                          bot As SKColor,
                                          midT As Single,
                                          topA As Byte,
                                          midA As Byte,
                                          botA As Byte) As ChipBaseSpec

            Dim core = DRAVOLIOSoftChipChromePainter.BuildSoftChipChromeSpec(top, bot, midT, topA, midA, botA)
            Return New ChipBaseSpec() With {
                .Top = core.Top,
                .Bot = core.Bot,
                .MidT = core.MidT,
                .TopAlpha = core.TopAlpha,
                .MidAlpha = core.MidAlpha,
                .BotAlpha = core.BotAlpha
            }

        End Function

REM Segmented-control chip body; radius resolves from the contract.
        Friend Sub DrawSegmentedControlChipBaseNoShadow(canvas As SKCanvas,
                                                        r As SKRect,
                                                        dpi As Single,
                                                        contract As DRAVOLIOResolvedComponentContract,
                                                        spec As ChipBaseSpec)

            ' No canvas or size guard runs here, unlike the surface routers.
            If _disposed Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()
            ' The radius is resolved from r directly, with no base-rect resolution and no
            ' SafeRadius step.
            Dim radius = ResolveSurfaceRadiusPx(contract, r, dpi)
            _visualResources.Chip.DrawSoftChipChromeBody(canvas, Nothing, r, radius, dpi,
                New DRAVOLIOSoftChipChromePainter.DRAVOLIOSoftChipChromeSpec() With {
                    .Top = spec.Top,
                    .Bot = spec.Bot,
                    .MidT = spec.MidT,
                    .TopAlpha = spec.TopAlpha,
                    .MidAlpha = spec.MidAlpha,
                    .BotAlpha = spec.BotAlpha})
        End Sub

        ''' <summary>
        ''' The caller supplies the radius, and no contract is involved.
        ''' </summary>
        Friend Sub DrawChipBaseNoShadow(canvas As SKCanvas,
                                 r As SKRect,
                                 radius As Single,
                                 dpi As Single,
                                 spec As ChipBaseSpec)

REM DRAW: generic semantic API (element-level visual style spec), not control specific.
REM PUBLIC LOCAL API
REM ════════════════════════════════════════════════════════════════════════════════
    REM Calling convention:
    REM - Drawing is painter-only; named draw entry points start with Draw.
    REM - Callers pass already-resolved components (context, rect, DPI, contract,
    REM   style value, palette, or explicit paint builder) for real local renderer use.
    REM Helpers are allowed to operate on local canvas-local rectangles after transforms
    REM have already been applied by the owning control.
            If _disposed Then Return
            ' Passes no theme context to the chip painter. The overload below passes ctx through.
            _visualResources.Chip.DrawSoftChipChromeBody(canvas, Nothing, r, radius, dpi,
                New DRAVOLIOSoftChipChromePainter.DRAVOLIOSoftChipChromeSpec() With {
                    .Top = spec.Top,
                    .Bot = spec.Bot,
                    .MidT = spec.MidT,
                    .TopAlpha = spec.TopAlpha,
                    .MidAlpha = spec.MidAlpha,
                    .BotAlpha = spec.BotAlpha})
        End Sub

        Friend Sub DrawChipBaseNoShadow(canvas As SKCanvas,
                                 ctx As JalriRexContext,
                                 r As SKRect,
                                 radius As Single,
                                 dpi As Single,
                                 spec As ChipBaseSpec)

            If _disposed Then Return
            _visualResources.Chip.DrawSoftChipChromeBody(canvas, ctx, r, radius, dpi,
                New DRAVOLIOSoftChipChromePainter.DRAVOLIOSoftChipChromeSpec() With {
                    .Top = spec.Top,
                    .Bot = spec.Bot,
                    .MidT = spec.MidT,
                    .TopAlpha = spec.TopAlpha,
                    .MidAlpha = spec.MidAlpha,
                    .BotAlpha = spec.BotAlpha})
        End Sub

REM ── SSOT Rendering Core（依 Geometry Core 的 radius / ring boundary）──

        Friend Sub DrawChipFx(canvas As SKCanvas,
                          r As SKRect,
                          radius As Single,
                          dpi As Single,
                          spec As ChipBaseSpec)

            ' Only the disposal check runs. The canvas, rect and radius go to the chip painter as
            ' received.
            If _disposed Then Return
            ' This overload passes no ChipFxSpec to DrawSoftChipChromeFx.
            _visualResources.Chip.DrawSoftChipChromeFx(canvas, r, radius, dpi,
                New DRAVOLIOSoftChipChromePainter.DRAVOLIOSoftChipChromeSpec() With {
                    .Top = spec.Top,
                    .Bot = spec.Bot,
                    .MidT = spec.MidT,
                    .TopAlpha = spec.TopAlpha,
                    .MidAlpha = spec.MidAlpha,
                    .BotAlpha = spec.BotAlpha})
        End Sub

        Friend Sub DrawChipFx(canvas As SKCanvas,
                          r As SKRect,
                          radius As Single,
                          dpi As Single,
                          spec As ChipBaseSpec,
                          fxSpec As ChipFxSpec)

            If _disposed Then Return
            ' Each fx field is copied across. A field added to ChipFxSpec must also be added here.
            _visualResources.Chip.DrawSoftChipChromeFx(canvas, r, radius, dpi,
                New DRAVOLIOSoftChipChromePainter.DRAVOLIOSoftChipChromeSpec() With {
                    .Top = spec.Top,
                    .Bot = spec.Bot,
                    .MidT = spec.MidT,
                    .TopAlpha = spec.TopAlpha,
                    .MidAlpha = spec.MidAlpha,
                    .BotAlpha = spec.BotAlpha},
                New DRAVOLIOSoftChipChromePainter.DRAVOLIOSoftChipChromeFxSpec() With {
                    .WashColor = fxSpec.WashColor,
                    .WashAlpha = fxSpec.WashAlpha,
                    .InnerGlossColor = fxSpec.InnerGlossColor,
                    .InnerGlossAlpha = fxSpec.InnerGlossAlpha,
                    .InnerGlossFadeT = fxSpec.InnerGlossFadeT,
                    .InnerInsetMul = fxSpec.InnerInsetMul,
                    .InnerRadMul = fxSpec.InnerRadMul})
        End Sub

REM ── BarChrome Fx SSOT (Scroll bar thumb/grip painter) ──────────────────

        Friend Sub DrawBarChromeFx(canvas As SKCanvas,
                           r As SKRect,
                           dpi As Single,
                           contract As DRAVOLIOResolvedComponentContract,
                           spec As BarChromeFxSpec,
                           Optional radiusOverridePx As Single = -1.0F)

REM DRAW: generic semantic API (Grip/Host 30% vertical squeeze), not control specific.
REM PUBLIC LOCAL API
REM ════════════════════════════════════════════════════════════════════════════════
    REM Calling convention:
    REM - Drawing is painter-only; named draw entry points start with Draw.
    REM - Callers pass already-resolved components (context, rect, DPI, contract,
    REM   style value, palette, or explicit paint builder) for real local renderer use.
    REM Helpers are allowed to operate on local canvas-local rectangles after transforms
    REM have already been applied by the owning control.
            If _disposed OrElse canvas Is Nothing Then Return
            ' The guards match the surface routers: silent return for a missing canvas, and a
            ' throw for a missing contract.
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
            contract.AssertConsumable()
REM Radius and ring boundary resolve from the same rect.
            Dim raw As SKRect
            ' The thumb is drawn on the resolved rect, and the radius below is resolved from that
            ' same rect.
            If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, Nothing, raw) Then
                Return
            End If
            Dim radius As Single
            ' Any value of 0 or more counts as an override, so 0 gives square corners. The default
            ' of -1 selects the contract radius. Only the override path runs through SafeRadius.
            If radiusOverridePx >= 0.0F Then
REM Direct pixel radius boundary
                radius = PixelSnap.SafeRadius(radiusOverridePx)
            Else
REM Contract (Family) derived radius boundary
                radius = ResolveSurfaceRadiusPx(contract, raw, dpi)
            End If
REM Physical remodel cluster boundary
            _visualResources.ActionChrome.DrawBarChromeFx(canvas, raw, radius, dpi,
                New DRAVOLIOActionChromePainter.DRAVOLIOBarChromeFxSpec() With {
                    .TopLift = spec.TopLift,
                    .Sheen = spec.Sheen,
                    .Base = spec.Base,
                    .BottomShade = spec.BottomShade,
                    .InnerHighlightBase = spec.InnerHighlightBase,
                    .InnerShadowBase = spec.InnerShadowBase,
                    .ShadowBase = spec.ShadowBase,
                    .BulgeAlpha = spec.BulgeAlpha,
                    .SpecularAlpha = spec.SpecularAlpha,
                    .ShadowAlpha = spec.ShadowAlpha,
                    .SpecularBandHDip = spec.SpecularBandHDip,
                    .SpecularTopPadDip = spec.SpecularTopPadDip,
                    .ShadowDyDip = spec.ShadowDyDip,
                    .ShadowSigmaDip = spec.ShadowSigmaDip,
                    .ShadowCasterHDip = spec.ShadowCasterHDip})
        End Sub

    End Class
End Namespace
