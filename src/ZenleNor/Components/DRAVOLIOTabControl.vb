' Paints the tab strip background and each tab chip with SkiaSharp, and supplies the dpi-scaled
' sizes, alphas and rectangles that drive that painting. DRAVOLIOTabItemStateRenderer draws the
' strip through DrawStrip and each tab through DrawItem. Each step takes its colors from the
' DRAVOLIOTabRenderEnv it is given and its numbers from DRAVOLIOTabPremiumVisualPolicy. An item is
' drawn in a fixed order: optional shadow, base gradient, gloss and wash effects, state overlay,
' two rims, then an optional focus cue, so each later layer paints over the earlier ones. The
' policy class holds no state; its shared functions also give padding, gap, nav-button and
' viewport values to callers outside this file.
Imports SkiaSharp
Imports ZenleNor.Rendering
Imports ZenleNor.Values

Namespace ZenleNor.Components

    ''' <summary>
    ''' Holds the two painters passed in at construction and reuses them for every strip and item it
    ''' draws; the only other state is the two shared contracts.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTabItemStateRenderer

        ' ─────────────────────────────────────────────────────────────────
        ' FIELDS
        ' ─────────────────────────────────────────────────────────────────

        Private ReadOnly _primitives As DRAVOLIOVisualPrimitivesPainter
        ''' <summary>
        ''' Draws the layered shadow under the strip, and under an item only when it is Selected.
        ''' </summary>
        Private ReadOnly _shadow As DRAVOLIOShadowPainter
        ''' <summary>
        ''' Resolved once when the type first initializes; if ResolveContractOrThrow throws, .NET
        ''' wraps it in a TypeInitializationException on first use of this class. Used for the strip
        ''' radius and the strip shadow.
        ''' </summary>
        Private Shared ReadOnly _tabContract As Architecture.DRAVOLIOResolvedComponentContract = Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(Controls.DRAVOLIOTabControl))
        ''' <summary>
        ''' Used for every item radius, item shadow, state overlay and focus overlay.
        ''' </summary>
        Private Shared ReadOnly _tabItemContract As Architecture.DRAVOLIOResolvedComponentContract = Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(Controls.DRAVOLIOTabControl))

        ' ─────────────────────────────────────────────────────────────────
        ' CONSTRUCTOR
        ' ─────────────────────────────────────────────────────────────────

        Friend Sub New(primitives As DRAVOLIOVisualPrimitivesPainter,
                       shadow As DRAVOLIOShadowPainter)
            ' Both painters are required because DrawStrip and DrawItem call them without further
            ' checks.
            If primitives Is Nothing Then Throw New ArgumentNullException(NameOf(primitives))
            If shadow Is Nothing Then Throw New ArgumentNullException(NameOf(shadow))
            _primitives = primitives
            _shadow = shadow
        End Sub

        ''' <summary>
        ''' Paints the whole strip as a single opaque chip: a shadow, a two-stop gradient base,
        ''' gloss and wash effects, then a closed hairline rim.
        ''' </summary>
        Friend Sub DrawStrip(canvas As SKCanvas,
                             lay As DRAVOLIOTabLayout.Metrics,
                             stripR As SKRect,
                             env As DRAVOLIOTabRenderEnv)
            ' A missing canvas, a rectangle of one pixel or less, or missing strip colors all skip
            ' drawing without an error.
            If canvas Is Nothing Then Return
            If stripR.Width <= 1.0F OrElse stripR.Height <= 1.0F Then Return
            If env.Tabs Is Nothing OrElse env.Tabs.Strip Is Nothing Then Return

            ' The radius comes from the tab contract for this rectangle and dpi, then passes
            ' through SafeRadius before any painter uses it.
            Dim radiusPx As Single = Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(_tabContract, stripR, env.Dpi)
            radiusPx = General.PixelSnap.SafeRadius(radiusPx)

            ' The shadow is drawn first so the base and effects cover its inner part.
            _shadow.DrawLayeredShadow(canvas, stripR, _tabContract, env.Dpi, env.Surface)

            ' Unlike items, the strip gradient uses a fixed mid stop of 0.56 and full alpha on all
            ' three stops, whatever the interaction state.
            Dim baseSpec As DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec =
                New DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec() With {
                    .Top = env.Tabs.Strip.FillTop,
                    .Bot = env.Tabs.Strip.FillBottom,
                    .MidT = 0.56F,
                    .TopAlpha = 255,
                    .MidAlpha = 255,
                    .BotAlpha = 255
                }

            ' Every effect value is copied straight from the strip palette with no state
            ' adjustment.
            Dim fxSpec As DRAVOLIOVisualPrimitivesPainter.ChipFxSpec =
                New DRAVOLIOVisualPrimitivesPainter.ChipFxSpec() With {
                    .WashColor = env.Tabs.Strip.WashColor,
                    .WashAlpha = env.Tabs.Strip.WashAlpha,
                    .InnerGlossColor = env.Tabs.Strip.InnerGlossColor,
                    .InnerGlossAlpha = env.Tabs.Strip.InnerGlossAlpha,
                    .InnerGlossFadeT = env.Tabs.Strip.InnerGlossFadeT,
                    .InnerInsetMul = env.Tabs.Strip.InnerInsetMul,
                    .InnerRadMul = env.Tabs.Strip.InnerRadMul
                }

            _primitives.DrawChipBaseNoShadow(canvas, env.ThemeContext, stripR, radiusPx, env.Dpi, baseSpec)
            _primitives.DrawChipFx(canvas, stripR, radiusPx, env.Dpi, baseSpec, fxSpec)
            ' The rim alpha is the fixed 42 from the policy, and the stroke width never drops
            ' below 1 even when lay.HairW is smaller.
            General.DRAVOLIOSurfaceInteractionRing.DrawIdleRim(
                canvas,
                stripR,
                radiusPx,
                env.Tabs.Strip.RimColor,
                DRAVOLIOTabPremiumVisualPolicy.ResolveStripRimAlpha(),
                Math.Max(1.0F, lay.HairW),
                env.Dpi,
                0.0F,
                General.DRAVOLIOVisualInteractionOverlayShape.Closed)
        End Sub

        ''' <summary>
        ''' Paints one tab: it shrinks the rectangle by state, builds state-tuned base and effect
        ''' specs, then layers shadow, base, effects, overlay, rims and focus cue.
        ''' </summary>
        Friend Sub DrawItem(canvas As SKCanvas,
                            lay As DRAVOLIOTabLayout.Metrics,
                            itemR As SKRect,
                            st As General.DRAVOLIOVisualInteractionState,
                            isEnabled As Boolean,
                            showFocusCue As Boolean,
                            env As DRAVOLIOTabRenderEnv)
            ' Same guards as DrawStrip, but checked against the item palette rather than the strip
            ' palette.
            If canvas Is Nothing Then Return
            If itemR.Width <= 1.0F OrElse itemR.Height <= 1.0F Then Return
            If env.Tabs Is Nothing OrElse env.Tabs.Item Is Nothing Then Return

            ' A disabled tab is always drawn in the Disabled state with no focus cue, whatever
            ' state the caller passed.
            If Not isEnabled Then
                st = General.DRAVOLIOVisualInteractionState.Disabled
                showFocusCue = False
            End If

            ' For inputs of one pixel or less this returns SKRect.Empty, which the next check
            ' rejects, so nothing is drawn.
            Dim itemVisualR As SKRect = DRAVOLIOTabPremiumVisualPolicy.ResolveItemVisualRect(itemR, st, env.Dpi)
            If itemVisualR.Width <= 1.0F OrElse itemVisualR.Height <= 1.0F Then Return

            ' The radius is resolved from the shrunken visual rectangle rather than from itemR, so
            ' it follows the per-state inset.
            Dim radiusPx As Single = Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(_tabItemContract, itemVisualR, env.Dpi)
            radiusPx = General.PixelSnap.SafeRadius(radiusPx)

            ' Both specs are built from the final state, so the Disabled override above already
            ' applies to them.
            Dim baseSpec As DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec =
                BuildChipBaseSpec(env, st)
            Dim fxSpec As DRAVOLIOVisualPrimitivesPainter.ChipFxSpec =
                BuildChipFxSpec(env, st)

            ' Only the selected tab gets a shadow; it is drawn before the base so the chip covers
            ' it.
            If st = General.DRAVOLIOVisualInteractionState.Selected Then
                _shadow.DrawLayeredShadow(canvas, itemVisualR, _tabItemContract, env.Dpi, env.Surface)
            End If

            _primitives.DrawChipBaseNoShadow(canvas, env.ThemeContext, itemVisualR, radiusPx, env.Dpi, baseSpec)
            _primitives.DrawChipFx(canvas, itemVisualR, radiusPx, env.Dpi, baseSpec, fxSpec)

            ' The overlay is painted after the base and effects and before the rims, so the rims
            ' stay visible over any overlay fill.
            DrawStateOverlay(canvas, itemVisualR, st, env)
            DrawBorderHierarchy(canvas, lay, itemVisualR, radiusPx, st, env)

            ' The focus cue is drawn last so that it sits above every other layer of the item.
            If showFocusCue Then
                DrawFocusCue(canvas, itemVisualR, env)
            End If
        End Sub

        ''' <summary>
        ''' Adds the contract-driven overlay for hovered, pressed, selected or focused tabs; idle
        ''' and disabled tabs get none.
        ''' </summary>
        Private Shared Sub DrawStateOverlay(canvas As SKCanvas,
                                            itemR As SKRect,
                                            st As General.DRAVOLIOVisualInteractionState,
                                            env As DRAVOLIOTabRenderEnv)
            ' Any state that ToDRAVOLIOState does not list maps to Enabled, so such states also
            ' return here without drawing.
            Dim dravolioState As Architecture.MelneZaState = ToDRAVOLIOState(st)
            If dravolioState = Architecture.MelneZaState.Enabled OrElse
               dravolioState = Architecture.MelneZaState.Disabled Then Return

            Dim ov As General.DRAVOLIOVisualInteractionOverlaySpec = Architecture.MelneZaResolver.Build(
                _tabItemContract,
                dravolioState,
                env.AppTheme,
                General.DRAVOLIOVisualInteractionIntent.Normal)
            ' The overlay spec may turn off both fill and ring for a state; in that case nothing
            ' is drawn.
            If Not (ov.FillEnabled OrElse ov.RingEnabled) Then Return

            ' The four trailing arguments are each passed as -1.0F.
            General.DRAVOLIOSurfaceInteractionRing.DrawOverlay(
                canvas,
                itemR,
                _tabItemContract,
                ov,
                env.Dpi,
                -1.0F,
                -1.0F,
                -1.0F,
                -1.0F)
        End Sub

        ''' <summary>
        ''' Builds the Focused overlay from the item contract and draws it only when the spec
        ''' enables a fill or a ring.
        ''' </summary>
        Private Sub DrawFocusCue(canvas As SKCanvas,
                                 itemR As SKRect,
                                 env As DRAVOLIOTabRenderEnv)
            Dim ov As General.DRAVOLIOVisualInteractionOverlaySpec = Architecture.MelneZaResolver.Build(
                _tabItemContract,
                Architecture.MelneZaState.Focused,
                env.AppTheme,
                General.DRAVOLIOVisualInteractionIntent.Normal)
            If ov.FillEnabled OrElse ov.RingEnabled Then
                General.DRAVOLIOSurfaceInteractionRing.DrawOverlay(
                    canvas,
                    itemR,
                    _tabItemContract,
                    ov,
                    env.Dpi,
                    -1.0F,
                    -1.0F,
                    -1.0F,
                    -1.0F)
            End If
        End Sub

        ''' <summary>
        ''' Chooses the label color: the disabled text color when the tab is disabled, otherwise the
        ''' normal text color blended toward a brand color by a small weight that depends on the
        ''' state.
        ''' </summary>
        Friend Function ResolveTextColor(st As General.DRAVOLIOVisualInteractionState,
                                         isEnabled As Boolean,
                                         env As DRAVOLIOTabRenderEnv) As SKColor
            ' env.Tabs is read without a null check, so callers must pass a populated palette.
            Dim neutralText As SKColor = env.Tabs.Text.Normal
            ' Either signal is enough, so a tab flagged not enabled gets the disabled color even
            ' if its state says otherwise.
            If Not isEnabled OrElse st = General.DRAVOLIOVisualInteractionState.Disabled Then
                Return env.Tabs.Text.Disabled
            End If

            ' The blend weights are 0.22 for Selected, 0.12 for Hover and 0.16 for Pressed; any
            ' other state keeps the plain text color.
            Select Case st
                Case General.DRAVOLIOVisualInteractionState.Selected
                    Return ColorMath.Mix(neutralText, env.Foundation.Brand.BrandPrimaryStrong, 0.22F)
                Case General.DRAVOLIOVisualInteractionState.Hover
                    Return ColorMath.Mix(neutralText, env.Foundation.Brand.BrandHighlight, 0.12F)
                Case General.DRAVOLIOVisualInteractionState.Pressed
                    Return ColorMath.Mix(neutralText, env.Foundation.Brand.BrandPrimarySoft, 0.16F)
                Case Else
                    Return neutralText
            End Select
        End Function

        ''' <summary>
        ''' Starts from the item's top and bottom base colors and, per state, blends each toward a
        ''' brand, surface or disabled color and moves the gradient mid stop.
        ''' </summary>
        Private Function BuildChipBaseSpec(env As DRAVOLIOTabRenderEnv,
                                           st As General.DRAVOLIOVisualInteractionState) As DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec
            Dim b As SKColor = env.Tabs.Item.BaseTop
            Dim b2 As SKColor = env.Tabs.Item.BaseBottom
            ' The default mid stop; Selected, Hover and Pressed replace it with 0.535, 0.545 and
            ' 0.585, and Disabled keeps it.
            Dim midT As Single = 0.56F

            ' Hover blends the top color twice in a row, first toward SurfaceTop and then toward
            ' BrandSilverSoft, so the second blend works on the result of the first.
            Select Case st
                Case General.DRAVOLIOVisualInteractionState.Selected
                    b = ColorMath.Mix(b, env.Foundation.Brand.BrandSilverSoft, 0.18F)
                    b2 = ColorMath.Mix(b2, env.Foundation.Brand.BrandPrimarySoft, 0.16F)
                    midT = 0.535F
                Case General.DRAVOLIOVisualInteractionState.Hover
                    b = ColorMath.Mix(b, env.Surface.SurfaceTop, 0.14F)
                    b = ColorMath.Mix(b, env.Foundation.Brand.BrandSilverSoft, 0.12F)
                    b2 = ColorMath.Mix(b2, env.Foundation.Brand.BrandHighlight, 0.08F)
                    midT = 0.545F
                Case General.DRAVOLIOVisualInteractionState.Pressed
                    b = ColorMath.Mix(b, env.Surface.SurfaceMid, 0.12F)
                    b2 = ColorMath.Mix(b2, env.Surface.SurfaceBot, 0.1F)
                    midT = 0.585F
                ' States not listed here, such as Focused, keep the palette colors unchanged.
                Case General.DRAVOLIOVisualInteractionState.Disabled
                    b = ColorMath.Mix(b, env.Foundation.Semantics.Disabled, 0.18F)
                    b2 = ColorMath.Mix(b2, env.Foundation.Semantics.Disabled, 0.18F)
            End Select

            ' All three stops share one alpha from the policy, for example 255 when Selected and
            ' 76 when idle.
            Return New DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec() With {
                .Top = b,
                .Bot = b2,
                .MidT = midT,
                .TopAlpha = DRAVOLIOTabPremiumVisualPolicy.ResolveChipBaseAlpha(st),
                .MidAlpha = DRAVOLIOTabPremiumVisualPolicy.ResolveChipBaseAlpha(st),
                .BotAlpha = DRAVOLIOTabPremiumVisualPolicy.ResolveChipBaseAlpha(st)
            }
        End Function

        ''' <summary>
        ''' Starts from the item's wash and gloss values and adjusts colors, alphas, fade and the
        ''' inset and radius multipliers per state, then applies the policy's second alpha pass.
        ''' </summary>
        Private Function BuildChipFxSpec(env As DRAVOLIOTabRenderEnv,
                                         st As General.DRAVOLIOVisualInteractionState) As DRAVOLIOVisualPrimitivesPainter.ChipFxSpec
            Dim washColor As SKColor = env.Tabs.Item.WashColor
            Dim innerGlossColor As SKColor = env.Tabs.Item.InnerGlossColor
            Dim washAlpha As Byte = env.Tabs.Item.WashAlpha
            Dim innerGlossAlpha As Byte = env.Tabs.Item.InnerGlossAlpha
            Dim innerGlossFadeT As Single = env.Tabs.Item.InnerGlossFadeT
            Dim innerInsetMul As Single = env.Tabs.Item.InnerInsetMul
            Dim innerRadMul As Single = env.Tabs.Item.InnerRadMul

            ' Example with a palette wash alpha of 40: Selected gives 40 + 14 = 54 here and 54 + 8
            ' = 62 after ResolveWashAlpha; Pressed gives 40 - 6 = 34, then 34 * 0.68 = 23.12,
            ' which CInt turns into 23.
            Select Case st
                Case General.DRAVOLIOVisualInteractionState.Selected
                    washColor = ColorMath.Mix(washColor, env.Foundation.Brand.BrandHighlight, 0.18F)
                    innerGlossColor = ColorMath.Mix(innerGlossColor, SKColors.White, 0.14F)
                    ' Selected and Hover add to the palette alpha and Pressed subtracts from it;
                    ' ClampByte keeps the sums within 0 to 255, since CByte would throw on a value
                    ' outside that range.
                    washAlpha = ClampByte(CInt(env.Tabs.Item.WashAlpha) + 14)
                    innerGlossAlpha = ClampByte(CInt(env.Tabs.Item.InnerGlossAlpha) + 12)
                    innerGlossFadeT = 0.285F
                    innerInsetMul = Math.Max(0.0F, innerInsetMul - 0.004F)
                    innerRadMul += 0.018F
                Case General.DRAVOLIOVisualInteractionState.Hover
                    washColor = ColorMath.Mix(washColor, env.Foundation.Brand.BrandHighlight, 0.1F)
                    innerGlossColor = ColorMath.Mix(innerGlossColor, SKColors.White, 0.08F)
                    washAlpha = ClampByte(CInt(env.Tabs.Item.WashAlpha) + 8)
                    innerGlossAlpha = ClampByte(CInt(env.Tabs.Item.InnerGlossAlpha) + 7)
                    innerGlossFadeT = Math.Max(0.22F, innerGlossFadeT - 0.02F)
                Case General.DRAVOLIOVisualInteractionState.Pressed
                    washColor = ColorMath.Mix(washColor, env.Surface.SurfaceBot, 0.12F)
                    ' With a palette alpha below 6 the difference is negative, and ClampByte turns
                    ' it into 0.
                    washAlpha = ClampByte(CInt(env.Tabs.Item.WashAlpha) - 6)
                    innerGlossAlpha = ClampByte(CInt(env.Tabs.Item.InnerGlossAlpha) - 10)
                    innerGlossFadeT = 0.36F
                    innerInsetMul += 0.01F
                    innerRadMul -= 0.016F
                Case General.DRAVOLIOVisualInteractionState.Disabled
                    ' Disabled scales the alpha instead of shifting it; example: 40 * 0.65 = 26,
                    ' and ResolveWashAlpha later gives 26 * 0.36 = 9.36, so 9.
                    washAlpha = ClampByte(CInt(washAlpha * 0.65F))
                    innerGlossAlpha = ClampByte(CInt(innerGlossAlpha * 0.55F))
            End Select

            ' This second pass runs for every state, so an idle tab ends with only the policy
            ' factor; example: 40 * 0.42 = 16.8, which CInt rounds to 17.
            washAlpha = DRAVOLIOTabPremiumVisualPolicy.ResolveWashAlpha(washAlpha, st)
            innerGlossAlpha = DRAVOLIOTabPremiumVisualPolicy.ResolveGlossAlpha(innerGlossAlpha, st)

            Return New DRAVOLIOVisualPrimitivesPainter.ChipFxSpec() With {
                .WashColor = washColor,
                .WashAlpha = washAlpha,
                .InnerGlossColor = innerGlossColor,
                .InnerGlossAlpha = innerGlossAlpha,
                .InnerGlossFadeT = innerGlossFadeT,
                .InnerInsetMul = innerInsetMul,
                .InnerRadMul = innerRadMul
            }
        End Function

        ''' <summary>
        ''' Draws two closed rims on the same rectangle and radius: an outer one in the base rim
        ''' color and an inner one blended toward the surface's inner border color.
        ''' </summary>
        Private Sub DrawBorderHierarchy(canvas As SKCanvas,
                                        lay As DRAVOLIOTabLayout.Metrics,
                                        baseR As SKRect,
                                        radiusPx As Single,
                                        st As General.DRAVOLIOVisualInteractionState,
                                        env As DRAVOLIOTabRenderEnv)
            If canvas Is Nothing Then Return

            ' The inner rim always starts as a 0.42-weight blend of the base rim with BorderInner,
            ' before any state change.
            Dim outerRim As SKColor = env.Tabs.Item.BaseRim
            Dim innerRim As SKColor = ColorMath.Mix(env.Tabs.Item.BaseRim, env.Surface.BorderInner, 0.42F)
            ' Both alphas come from the policy and peak when Selected, at 62 for the outer rim and
            ' 24 for the inner.
            Dim outerAlpha As Byte = DRAVOLIOTabPremiumVisualPolicy.ResolveOuterRimAlpha(st)
            Dim innerAlpha As Byte = DRAVOLIOTabPremiumVisualPolicy.ResolveInnerRimAlpha(st)

            ' Hover tints only the outer rim; Selected tints both rims; all other states keep the
            ' unmodified colors.
            Select Case st
                Case General.DRAVOLIOVisualInteractionState.Hover
                    outerRim = ColorMath.Mix(outerRim, env.Foundation.Brand.BrandHighlight, 0.14F)
                Case General.DRAVOLIOVisualInteractionState.Selected
                    outerRim = ColorMath.Mix(outerRim, env.Foundation.Brand.BrandHighlight, 0.26F)
                    innerRim = ColorMath.Mix(innerRim, env.Foundation.Brand.BrandSilverSoft, 0.18F)
            End Select

            ' The outer rim gets 0 as its eighth argument, and its stroke width never falls below
            ' 1.
            General.DRAVOLIOSurfaceInteractionRing.DrawIdleRim(
                canvas,
                baseR,
                radiusPx,
                outerRim,
                outerAlpha,
                Math.Max(1.0F, lay.HairW),
                env.Dpi,
                0.0F,
                General.DRAVOLIOVisualInteractionOverlayShape.Closed)
            ' The inner stroke is 90 percent of the hairline but never under 1; with HairW 1.5 it
            ' is 1.35, with HairW 1 it stays 1. Its eighth argument is max(1, 1.15 * dpi), which
            ' is 2.3 at dpi 2.
            General.DRAVOLIOSurfaceInteractionRing.DrawIdleRim(
                canvas,
                baseR,
                radiusPx,
                innerRim,
                innerAlpha,
                Math.Max(1.0F, lay.HairW * 0.9F),
                env.Dpi,
                Math.Max(1.0F, 1.15F * env.Dpi),
                General.DRAVOLIOVisualInteractionOverlayShape.Closed)
        End Sub

        ''' <summary>
        ''' Maps the visual interaction state to the state that MelneZaResolver takes; any state not
        ''' listed falls through to Enabled.
        ''' </summary>
        Private Shared Function ToDRAVOLIOState(st As General.DRAVOLIOVisualInteractionState) As Architecture.MelneZaState
            Select Case st
                Case General.DRAVOLIOVisualInteractionState.Hover
                    Return Architecture.MelneZaState.Hovered
                Case General.DRAVOLIOVisualInteractionState.Pressed
                    Return Architecture.MelneZaState.Pressed
                Case General.DRAVOLIOVisualInteractionState.Selected
                    Return Architecture.MelneZaState.Selected
                Case General.DRAVOLIOVisualInteractionState.Focused
                    Return Architecture.MelneZaState.Focused
                Case General.DRAVOLIOVisualInteractionState.Disabled
                    Return Architecture.MelneZaState.Disabled
                Case Else
                    Return Architecture.MelneZaState.Enabled
            End Select
        End Function

        ''' <summary>
        ''' Clamps an integer into the byte range, so out-of-range sums give 0 or 255 rather than
        ''' the overflow error CByte raises.
        ''' </summary>
        Private Shared Function ClampByte(v As Integer) As Byte
            If v < 0 Then Return 0
            If v > 255 Then Return 255
            Return CByte(v)
        End Function

    End Class

    ''' <summary>
    ''' A static holder of sizing and alpha values for tabs; most sizes scale a base value by
    ''' SafeDpi, keep a minimum in pixels, and end with SnapHalf.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTabPremiumVisualPolicy
        ''' <summary>
        ''' The private constructor stops callers from creating instances; every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A fixed alpha that DrawStrip uses for the strip rim.
        ''' </summary>
        Friend Shared Function ResolveStripRimAlpha() As Byte
            Return CByte(42)
        End Function

        ''' <summary>
        ''' The Math.Max floor keeps the padding at 4 even when the dpi scale is below 1, for
        ''' example 4 * 0.75 = 3 becomes 4.
        ''' </summary>
        Friend Shared Function ResolveRailPaddingX(dpi As Single) As Single
            Return General.PixelSnap.SnapHalf(Math.Max(4.0F, 4.0F * General.PixelSnap.SafeDpi(dpi)))
        End Function

        Friend Shared Function ResolveRailPaddingY(dpi As Single) As Single
            Return General.PixelSnap.SnapHalf(Math.Max(3.0F, 3.0F * General.PixelSnap.SafeDpi(dpi)))
        End Function

        ''' <summary>
        ''' The floor of 2 is below the scaled base of 3, so it only applies once the dpi scale
        ''' drops under about 0.67; at 0.5 the scaled 1.5 becomes 2.
        ''' </summary>
        Friend Shared Function ResolveItemGap(dpi As Single) As Single
            Return General.PixelSnap.SnapHalf(Math.Max(2.0F, 3.0F * General.PixelSnap.SafeDpi(dpi)))
        End Function

        Friend Shared Function ResolveItemInsetX(dpi As Single) As Single
            Return General.PixelSnap.SnapHalf(Math.Max(0.5F, 1.0F * General.PixelSnap.SafeDpi(dpi)))
        End Function

        Friend Shared Function ResolveItemInsetY(dpi As Single) As Single
            Return General.PixelSnap.SnapHalf(Math.Max(0.5F, 1.0F * General.PixelSnap.SafeDpi(dpi)))
        End Function

        ''' <summary>
        ''' Example: a dpi scale of 1.5 gives 68 * 1.5 = 102 before snapping, and a scale of 0.9
        ''' gives 61.2, which the floor raises to 64.
        ''' </summary>
        Friend Shared Function ResolveItemMinWidth(dpi As Single) As Single
            Return General.PixelSnap.SnapHalf(Math.Max(64.0F, 68.0F * General.PixelSnap.SafeDpi(dpi)))
        End Function

        Friend Shared Function ResolveItemTextPadX(dpi As Single) As Single
            Return General.PixelSnap.SnapHalf(Math.Max(9.0F, 10.0F * General.PixelSnap.SafeDpi(dpi)))
        End Function

        ''' <summary>
        ''' Clamps strip height minus 3 * dpi into the range 28 * dpi to 34 * dpi; at dpi 1 a
        ''' 40-pixel strip gives 37, capped to 34, and a 30-pixel strip gives 27, raised to 28.
        ''' </summary>
        Friend Shared Function ResolveNavSlotWidth(stripHeightPx As Single, dpi As Single) As Single
            Dim sdpi As Single = General.PixelSnap.SafeDpi(dpi)
            Dim minV As Single = 28.0F * sdpi
            Dim maxV As Single = 34.0F * sdpi
            ' The lower bound is applied first and the upper bound second; both bounds scale with
            ' the same dpi, so the minimum never exceeds the maximum.
            Dim bounded As Single = Math.Max(minV, stripHeightPx - (3.0F * sdpi))
            Return General.PixelSnap.SnapHalf(Math.Min(maxV, bounded))
        End Function

        Friend Shared Function ResolveNavGap(dpi As Single) As Single
            Return General.PixelSnap.SnapHalf(Math.Max(1.0F, 2.0F * General.PixelSnap.SafeDpi(dpi)))
        End Function

        Friend Shared Function ResolveRevealMarginPx(dpi As Single) As Single
            Return General.PixelSnap.SnapHalf(Math.Max(6.0F, 7.0F * General.PixelSnap.SafeDpi(dpi)))
        End Function

        ''' <summary>
        ''' Shrinks a tab rectangle by a state-dependent inset so that selected tabs look largest
        ''' and pressed or disabled tabs smaller; at dpi 1 a selected tab loses 0.25 by 0.45 on each
        ''' side before snapping, while an idle one loses 0.85 by 1.25.
        ''' </summary>
        Friend Shared Function ResolveItemVisualRect(itemR As SKRect,
                                                     st As General.DRAVOLIOVisualInteractionState,
                                                     dpi As Single) As SKRect
            ' Callers treat the Empty result as a signal not to draw.
            If itemR.Width <= 1.0F OrElse itemR.Height <= 1.0F Then Return SKRect.Empty

            ' Any state not matched below, including Focused, keeps these default insets.
            Dim sdpi As Single = General.PixelSnap.SafeDpi(dpi)
            Dim insetX As Single = 0.85F * sdpi
            Dim insetY As Single = 1.25F * sdpi

            Select Case st
                Case General.DRAVOLIOVisualInteractionState.Selected
                    insetX = 0.25F * sdpi
                    insetY = 0.45F * sdpi
                Case General.DRAVOLIOVisualInteractionState.Hover
                    insetX = 0.65F * sdpi
                    insetY = 0.95F * sdpi
                Case General.DRAVOLIOVisualInteractionState.Pressed
                    insetX = 0.9F * sdpi
                    insetY = 1.55F * sdpi
                Case General.DRAVOLIOVisualInteractionState.Disabled
                    insetX = 1.2F * sdpi
                    insetY = 1.45F * sdpi
            End Select

            ' SKRect is a structure, so Inflate changes only this local copy and leaves itemR as
            ' it was.
            Dim r As SKRect = itemR
            r.Inflate(-General.PixelSnap.SnapHalf(insetX), -General.PixelSnap.SnapHalf(insetY))
            ' If the inset would leave one pixel or less, the unshrunk and unsnapped rectangle is
            ' returned, so very small tabs still draw.
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return itemR
            Return General.PixelSnap.SnapRectHalf(r)
        End Function

        ''' <summary>
        ''' One alpha for all three base gradient stops, ordered Selected 255, Pressed 168, Hover
        ''' 142, idle 76 and Disabled 38.
        ''' </summary>
        Friend Shared Function ResolveChipBaseAlpha(st As General.DRAVOLIOVisualInteractionState) As Byte
            Select Case st
                Case General.DRAVOLIOVisualInteractionState.Selected
                    Return CByte(255)
                Case General.DRAVOLIOVisualInteractionState.Pressed
                    Return CByte(168)
                Case General.DRAVOLIOVisualInteractionState.Hover
                    Return CByte(142)
                Case General.DRAVOLIOVisualInteractionState.Disabled
                    Return CByte(38)
                Case Else
                    Return CByte(76)
            End Select
        End Function

        ''' <summary>
        ''' Second-stage wash alpha: Selected and Hover add a small amount, other states scale down,
        ''' and every result is clamped into the byte range.
        ''' </summary>
        Friend Shared Function ResolveWashAlpha(baseAlpha As Byte, st As General.DRAVOLIOVisualInteractionState) As Byte
            Select Case st
                Case General.DRAVOLIOVisualInteractionState.Selected
                    Return ClampByte(CInt(baseAlpha) + 8)
                Case General.DRAVOLIOVisualInteractionState.Hover
                    Return ClampByte(CInt(baseAlpha) + 3)
                Case General.DRAVOLIOVisualInteractionState.Pressed
                    Return ClampByte(CInt(baseAlpha * 0.68F))
                Case General.DRAVOLIOVisualInteractionState.Disabled
                    Return ClampByte(CInt(baseAlpha * 0.36F))
                Case Else
                    ' Idle and any other state not listed scale by 0.42, which BuildChipFxSpec
                    ' relies on for states it does not adjust.
                    Return ClampByte(CInt(baseAlpha * 0.42F))
            End Select
        End Function

        ''' <summary>
        ''' Same pattern as ResolveWashAlpha with smaller additions and smaller factors; example: a
        ''' gloss alpha of 50 that is Pressed gives 50 - 10 = 40 in BuildChipFxSpec, then 40 * 0.58
        ''' = 23.2, which becomes 23.
        ''' </summary>
        Friend Shared Function ResolveGlossAlpha(baseAlpha As Byte, st As General.DRAVOLIOVisualInteractionState) As Byte
            Select Case st
                Case General.DRAVOLIOVisualInteractionState.Selected
                    Return ClampByte(CInt(baseAlpha) + 7)
                Case General.DRAVOLIOVisualInteractionState.Hover
                    Return ClampByte(CInt(baseAlpha) + 2)
                Case General.DRAVOLIOVisualInteractionState.Pressed
                    Return ClampByte(CInt(baseAlpha * 0.58F))
                Case General.DRAVOLIOVisualInteractionState.Disabled
                    Return ClampByte(CInt(baseAlpha * 0.32F))
                Case Else
                    Return ClampByte(CInt(baseAlpha * 0.38F))
            End Select
        End Function

        ''' <summary>
        ''' The idle value of 16 is slightly above the disabled 14, so even idle tabs keep a faint
        ''' outline.
        ''' </summary>
        Friend Shared Function ResolveOuterRimAlpha(st As General.DRAVOLIOVisualInteractionState) As Byte
            Select Case st
                Case General.DRAVOLIOVisualInteractionState.Selected
                    Return CByte(62)
                Case General.DRAVOLIOVisualInteractionState.Hover
                    Return CByte(34)
                Case General.DRAVOLIOVisualInteractionState.Pressed
                    Return CByte(26)
                Case General.DRAVOLIOVisualInteractionState.Disabled
                    Return CByte(14)
                Case Else
                    Return CByte(16)
            End Select
        End Function

        ''' <summary>
        ''' Inner rim alphas stay well below the outer ones, from 4 when disabled up to 24 when
        ''' selected.
        ''' </summary>
        Friend Shared Function ResolveInnerRimAlpha(st As General.DRAVOLIOVisualInteractionState) As Byte
            Select Case st
                Case General.DRAVOLIOVisualInteractionState.Selected
                    Return CByte(24)
                Case General.DRAVOLIOVisualInteractionState.Hover
                    Return CByte(12)
                Case General.DRAVOLIOVisualInteractionState.Pressed
                    Return CByte(8)
                Case General.DRAVOLIOVisualInteractionState.Disabled
                    Return CByte(4)
                Case Else
                    Return CByte(6)
            End Select
        End Function

        ''' <summary>
        ''' Example: at dpi 2 the inset is 1.7 before snapping; at dpi 0.5 the scaled 0.425 is
        ''' raised to 0.75.
        ''' </summary>
        Friend Shared Function ResolveViewportPlateInset(dpi As Single) As Single
            Return General.PixelSnap.SnapHalf(Math.Max(0.75F, 0.85F * General.PixelSnap.SafeDpi(dpi)))
        End Function

        ''' <summary>
        ''' A constant factor returned the same way for every call.
        ''' </summary>
        Friend Shared Function ResolveViewportRadiusMultiplier() As Single
            Return 0.9F
        End Function

        ''' <summary>
        ''' A fade of 11.5 percent of the viewport width, clamped to 8 * dpi through 22 * dpi; at
        ''' dpi 1 a 100-pixel viewport gives 11.5 and a 300-pixel viewport gives 34.5, which is
        ''' capped to 22.
        ''' </summary>
        Friend Shared Function ResolveViewportFadeWidth(viewportWidthPx As Single, dpi As Single) As Single
            Dim sdpi As Single = General.PixelSnap.SafeDpi(dpi)
            Dim minV As Single = 8.0F * sdpi
            Dim maxV As Single = 22.0F * sdpi
            Dim proportional As Single = viewportWidthPx * 0.115F
            Return General.PixelSnap.SnapHalf(Math.Min(maxV, Math.Max(minV, proportional)))
        End Function

        ''' <summary>
        ''' Shrinks a nav button by dpi-scaled insets, then returns a square centered in what is
        ''' left, using the shorter side; the kind argument does not change the result.
        ''' </summary>
        Friend Shared Function ResolveNavPocketRect(buttonR As SKRect,
                                                    kind As DRAVOLIOTabNavButtonKind,
                                                    dpi As Single) As SKRect
            If buttonR.Width <= 1.0F OrElse buttonR.Height <= 1.0F Then Return SKRect.Empty

            Dim sdpi As Single = General.PixelSnap.SafeDpi(dpi)
            Dim insetX As Single = Math.Max(2.0F, 2.5F * sdpi)
            Dim insetY As Single = Math.Max(3.0F, 3.5F * sdpi)

            Dim r As SKRect = buttonR
            r.Inflate(-General.PixelSnap.SnapHalf(insetX), -General.PixelSnap.SnapHalf(insetY))

            ' Example at dpi 1: a 40 by 30 button shrinks by 2.5 and 3.5 on each side to 35 by 23
            ' before snapping, so the pocket becomes a 23-pixel square on the same center.
            Dim side As Single = Math.Min(r.Width, r.Height)
            ' If the insets leave one pixel or less, the shrunken rectangle is snapped and
            ' returned as it is, not made square.
            If side <= 1.0F Then Return General.PixelSnap.SnapRectHalf(r)

            ' The side is snapped before use so the square's edges come from a snapped length.
            side = General.PixelSnap.SnapHalf(side)
            Dim cx As Single = (r.Left + r.Right) * 0.5F
            Dim cy As Single = (r.Top + r.Bottom) * 0.5F
            Return General.PixelSnap.SnapRectHalf(New SKRect(
                cx - side * 0.5F,
                cy - side * 0.5F,
                cx + side * 0.5F,
                cy + side * 0.5F))
        End Function

        ''' <summary>
        ''' Half the shorter side, capped at 13 * dpi, then passed through SafeRadius; example at
        ''' dpi 1: a 23-pixel square gives 11.5, and a 30-pixel one gives 15, capped to 13.
        ''' </summary>
        Friend Shared Function ResolveNavPocketRadiusPx(r As SKRect, dpi As Single) As Single
            If r.Width <= 0.0F OrElse r.Height <= 0.0F Then Return 0.0F
            Dim maxRadius As Single = 13.0F * General.PixelSnap.SafeDpi(dpi)
            Return General.PixelSnap.SafeRadius(Math.Min(Math.Min(r.Width, r.Height) * 0.5F, maxRadius))
        End Function

        ''' <summary>
        ''' The X inset's floor of 6 and scaled base of 6.75 sit slightly above the Y inset's 5 and
        ''' 5.75.
        ''' </summary>
        Friend Shared Function ResolveNavGlyphInsetX(dpi As Single) As Single
            Return General.PixelSnap.SnapHalf(Math.Max(6.0F, 6.75F * General.PixelSnap.SafeDpi(dpi)))
        End Function

        Friend Shared Function ResolveNavGlyphInsetY(dpi As Single) As Single
            Return General.PixelSnap.SnapHalf(Math.Max(5.0F, 5.75F * General.PixelSnap.SafeDpi(dpi)))
        End Function

        ''' <summary>
        ''' Scrolls by 58 percent of the viewport but never less than 44 * dpi; at dpi 1 a 400-pixel
        ''' viewport steps 232, and a 50-pixel one steps 44 instead of 29.
        ''' </summary>
        Friend Shared Function ResolveNavigationScrollStep(viewportWidthPx As Single, dpi As Single) As Single
            Dim sdpi As Single = General.PixelSnap.SafeDpi(dpi)
            Dim minV As Single = 44.0F * sdpi
            Dim proportional As Single = viewportWidthPx * 0.58F
            Return General.PixelSnap.SnapHalf(Math.Max(minV, proportional))
        End Function

        ''' <summary>
        ''' Returns True in every case, with no input.
        ''' </summary>
        Friend Shared Function HasNoSelectedUnderlineRoute() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Returns True in every case, with no input.
        ''' </summary>
        Friend Shared Function HasNoParallelTabRendererRoute() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' A copy of the renderer's clamp, kept here because that one is Private to its class.
        ''' </summary>
        Private Shared Function ClampByte(v As Integer) As Byte
            If v < 0 Then Return 0
            If v > 255 Then Return 255
            Return CByte(v)
        End Function
    End Class

End Namespace
