' Paints the surface of one selector item and picks its text, icon and badge colors for a given
' interaction state. DrawSurface stacks five passes in a fixed order: the gradient chip base, the
' chip effects, an inner halo, a two-tone rim, and then the interaction overlay, so each later
' pass is painted over the earlier ones. Most helpers first turn the state into a ContractVisual
' through BuildOverlaySpec and MelneZaResolver. The overlay's fill and ring alphas then act as 0
' to 1 strengths that scale every color and alpha tweak. When no overlay applies (no AppTheme,
' Enabled or the zero state), the helpers fall back to fixed per-state adjustments of the env
' colors. The contract and render scope are created once per type and shared, while each instance
' holds only its two painters.
Option Strict On
Option Explicit On
Option Infer Off

Imports ZenleNor.Architecture
Imports ZenleNor.General
Imports ZenleNor.Rendering
Imports ZenleNor.Values
Imports ZenleNor.Controls
Imports SkiaSharp

Namespace ZenleNor.Components
''' <summary>
''' Instances keep no per-item state besides the two painters, and all item input arrives through
''' the layout, rectangle, state and env arguments of each call.
''' </summary>
Friend NotInheritable Class SelectorItemStateRenderer
    ''' <summary>
    ''' Holds the per-state overlay reduced to two color and strength pairs. Each strength is the
    ''' overlay alpha divided by 255, so it lies between 0 and 1, and a disabled channel gives
    ''' Transparent with strength 0.
    ''' </summary>
    Private Structure ContractVisual
        Friend FillColor As SKColor
        Friend FillStrength As Single
        Friend RingColor As SKColor
        Friend RingStrength As Single
    End Structure

    Private ReadOnly _primitives As DRAVOLIOVisualPrimitivesPainter
    Private ReadOnly _shadow As DRAVOLIOShadowPainter
    ''' <summary>
    ''' Resolved once for the whole type. Any exception raised here happens during shared
    ''' initialization and surfaces as a TypeInitializationException the first time the class is
    ''' used.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOSelectorItemControl))
    ''' <summary>
    ''' Declares the five layers this renderer paints. DrawSurface and BuildOverlaySpec call
    ''' RequireAnyLayer on this scope with layers taken from the same set.
    ''' </summary>
    Private Shared ReadOnly _scope As DRAVOLIOContractRenderScope = DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOSelectorItemControl)("SelectorItemStateRenderer",
                                                                                             _contract,
                                                                                             DRAVOLIORenderLayer.Surface,
                                                                                             DRAVOLIORenderLayer.Shadow,
                                                                                             DRAVOLIORenderLayer.Text,
                                                                                             DRAVOLIORenderLayer.Hover,
                                                                                             DRAVOLIORenderLayer.Pressed)


    ''' <summary>
    ''' Both painters are required, and checking them here means the draw methods never test them
    ''' for null.
    ''' </summary>
    Friend Sub New(ByVal primitives As DRAVOLIOVisualPrimitivesPainter,
                   ByVal shadow As DRAVOLIOShadowPainter)
        If primitives Is Nothing Then Throw New ArgumentNullException(NameOf(primitives))
        If shadow Is Nothing Then Throw New ArgumentNullException(NameOf(shadow))

        _primitives = primitives
        _shadow = shadow
    End Sub

    Friend Sub DrawSurface(ByVal canvas As SKCanvas,
                           ByVal lay As SelectorItemLayout.Metrics,
                           ByVal baseR As SKRect,
                           ByVal radiusPx As Single,
                           ByVal st As MelneZaState,
                           ByVal env As SelectorItemRenderEnv)

        ' A missing canvas, or a rect 1 px or less in either dimension such as 0.8 by 40, draws
        ' nothing. DrawStateHalo depends on this guard because it checks only the canvas.
        If canvas Is Nothing Then Return
        If baseR.Width <= 1.0F OrElse baseR.Height <= 1.0F Then Return

        ' Names the same five layers that _scope was created with.
        _scope.RequireAnyLayer(DRAVOLIORenderLayer.Surface,
                               DRAVOLIORenderLayer.Shadow,
                               DRAVOLIORenderLayer.Text,
                               DRAVOLIORenderLayer.Hover,
                               DRAVOLIORenderLayer.Pressed)

        ' The base gradient is drawn without a shadow. The same chip spec is passed to DrawChipFx
        ' below, so the effects pass works from the base colors just drawn.
        Dim chip As DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec = BuildChipBaseSpec(env, st)
        _primitives.DrawChipBaseNoShadow(canvas,
                                env.ThemeContext,
                                baseR,
                                radiusPx,
                                env.Dpi,
                                chip)

        Dim chipFx As DRAVOLIOVisualPrimitivesPainter.ChipFxSpec = BuildChipFxSpec(env, st)
        _primitives.DrawChipFx(canvas,
                          baseR,
                          radiusPx,
                          env.Dpi,
                          chip,
                          chipFx)

        ' The halo is drawn after the effects and before the rims, so the rims are painted over
        ' it.
        DrawStateHalo(canvas,
                      baseR,
                      st,
                      env)

        DrawChipBorderHierarchy(canvas,
                                lay,
                                baseR,
                                radiusPx,
                                st,
                                env)

        ' The overlay is painted last, above everything else, and is skipped when neither fill nor
        ' ring is enabled.
        Dim ov As DRAVOLIOVisualInteractionOverlaySpec = BuildOverlaySpec(st, env)
        If ov.FillEnabled OrElse ov.RingEnabled Then
            DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas,
                                                  baseR,
                                                  radiusPx,
                                                  ov,
                                                  env.Dpi)
        End If
    End Sub

    ''' <summary>
    ''' Disabled is handled before any overlay lookup and mixes toward the disabled semantic color
    ''' at 0.42. Other states tint toward the ring color with a weight scaled by ring strength. For
    ''' example, ring alpha 128 gives strength 0.502, so Selected uses 0.28 × 0.502 ≈ 0.141 and
    ''' Hovered uses 0.18 × 0.502 ≈ 0.090.
    ''' </summary>
    Friend Function ResolveItemTextColor(ByVal st As MelneZaState,
                                         ByVal env As SelectorItemRenderEnv) As SKColor

        Dim textColor As SKColor = env.Core.TextColor
        If st = MelneZaState.Disabled Then
            Return ColorMath.Mix(textColor,
                                 env.Foundation.Semantics.Disabled,
                                 0.42F)
        End If

        Dim visual As ContractVisual = ResolveContractVisual(st, env)
        ' RingStrength is derived from RingColor.Alpha, so both tests agree. Together they also
        ' catch Enabled, the zero state and a missing AppTheme, which all yield a spec built with
        ' New and no resolver call.
        If visual.RingColor.Alpha = 0 OrElse visual.RingStrength <= 0.0F Then
            Return textColor
        End If

        ' Hovered, Pressed and Focused share the 0.18 factor, and Selected gets the strongest
        ' tint. Any other state keeps the base text color.
        Select Case st
            Case MelneZaState.Hovered
                Return ColorMath.Mix(textColor, visual.RingColor, 0.18F * visual.RingStrength)

            Case MelneZaState.Selected
                Return ColorMath.Mix(textColor, visual.RingColor, 0.28F * visual.RingStrength)

            Case MelneZaState.Pressed
                Return ColorMath.Mix(textColor, visual.RingColor, 0.18F * visual.RingStrength)

            Case MelneZaState.Focused
                Return ColorMath.Mix(textColor, visual.RingColor, 0.18F * visual.RingStrength)

            Case Else
                Return textColor
        End Select
    End Function

    ''' <summary>
    ''' Unlike the text and badge colors, icon colors never look at the overlay. Each state mixes
    ''' the core icon color toward a fixed partner at a fixed weight, so the result does not vary
    ''' with overlay alpha. Selected uses the heaviest weight (0.74), and Pressed uses the same
    ''' partner at 0.46.
    ''' </summary>
    Friend Function ResolveItemIconColor(ByVal st As MelneZaState,
                                             ByVal env As SelectorItemRenderEnv) As SKColor

        Dim iconColor As SKColor = env.Core.IconColor
        Dim liftColor As SKColor = env.Core.IconLiftColor
        Dim glowColor As SKColor = env.Core.IconGlowColor
        Dim selectedColor As SKColor = env.Core.IconSelectedColor

        Select Case st
            Case MelneZaState.Disabled
                Return ColorMath.Mix(iconColor,
                                     env.Foundation.Semantics.Disabled,
                                     0.46F)

            Case MelneZaState.Hovered
                Return ColorMath.Mix(iconColor,
                                     liftColor,
                                     0.34F)

            Case MelneZaState.Selected
                Return ColorMath.Mix(iconColor,
                                     selectedColor,
                                     0.74F)

            Case MelneZaState.Pressed
                Return ColorMath.Mix(iconColor,
                                     selectedColor,
                                     0.46F)

            Case MelneZaState.Focused
                Return ColorMath.Mix(iconColor,
                                     glowColor,
                                     0.34F)

            Case Else
                Return iconColor
        End Select
    End Function

    ''' <summary>
    ''' Follows the same pattern as ResolveItemTextColor but with badge weights. Disabled mixes
    ''' toward the disabled color at 0.4 without consulting the overlay. With ring alpha 255
    ''' (strength 1), Selected tints by 0.34, Hovered by 0.2, Focused by 0.18 and Pressed by 0.14.
    ''' </summary>
    Friend Function ResolveBadgeTextColor(ByVal st As MelneZaState,
                                          ByVal env As SelectorItemRenderEnv) As SKColor

        Dim badgeTextColor As SKColor = env.Badge.TextColor
        If st = MelneZaState.Disabled Then
            Return ColorMath.Mix(badgeTextColor,
                                 env.Foundation.Semantics.Disabled,
                                 0.4F)
        End If

        Dim visual As ContractVisual = ResolveContractVisual(st, env)
        If visual.RingColor.Alpha = 0 OrElse visual.RingStrength <= 0.0F Then
            Return badgeTextColor
        End If

        Select Case st
            Case MelneZaState.Selected
                Return ColorMath.Mix(badgeTextColor, visual.RingColor, 0.34F * visual.RingStrength)

            Case MelneZaState.Hovered
                Return ColorMath.Mix(badgeTextColor, visual.RingColor, 0.2F * visual.RingStrength)

            Case MelneZaState.Pressed
                Return ColorMath.Mix(badgeTextColor, visual.RingColor, 0.14F * visual.RingStrength)

            Case MelneZaState.Focused
                Return ColorMath.Mix(badgeTextColor, visual.RingColor, 0.18F * visual.RingStrength)

            Case Else
                Return badgeTextColor
        End Select
    End Function

    ''' <summary>
    ''' Has two paths. When the overlay has a visible fill, each state rebuilds the gradient stops
    ''' from the fill color. Otherwise the env chip gradient is nudged by fixed per-state mixes.
    ''' boostT starts at 0.56, each listed state picks its own value, and the value is passed
    ''' straight to the painter.
    ''' </summary>
    Private Function BuildChipBaseSpec(ByVal env As SelectorItemRenderEnv,
                                       ByVal st As MelneZaState) As DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec

        Dim [sTop] As SKColor = env.Chip.BaseTop
        Dim sBot As SKColor = env.Chip.BaseBottom
        Dim boostT As Single = 0.56F

        Dim contractVis As ContractVisual = ResolveContractVisual(st, env)
        Dim contractStrength As Single = contractVis.FillStrength
        Dim contractFill As SKColor = contractVis.FillColor

        ' Fill path. FillStrength is FillColor's alpha divided by 255, so the two tests agree. The
        ' surface mix weights shrink as strength grows and are clamped to 0 to 1. For example,
        ' Hovered at strength 0.5 gives 0.26 − 0.07 = 0.19 for the surface-top mix and 0.14 + 0.04
        ' = 0.18 for the silver mix.
        If contractStrength > 0.0F AndAlso contractFill.Alpha > 0 Then
            Select Case st
                Case MelneZaState.Hovered
                    [sTop] = ColorMath.Mix(contractFill, env.Surface.SurfaceTop, Clamp01(0.26F - contractStrength * 0.14F))
                    [sTop] = ColorMath.Mix([sTop], env.Foundation.Brand.BrandSilverSoft, 0.14F + contractStrength * 0.08F)

                    sBot = ColorMath.Mix(contractFill, env.Surface.SurfaceMid, Clamp01(0.18F - contractStrength * 0.1F))
                    sBot = ColorMath.Mix(sBot, env.Foundation.Brand.BrandHighlight, 0.08F + contractStrength * 0.05F)

                    boostT = 0.545F

                Case MelneZaState.Selected
                    [sTop] = ColorMath.Mix(contractFill, env.Surface.SurfaceTop, Clamp01(0.2F - contractStrength * 0.1F))
                    [sTop] = ColorMath.Mix([sTop], env.Foundation.Brand.BrandSilverSoft, 0.18F + contractStrength * 0.1F)

                    sBot = ColorMath.Mix(contractFill, env.Surface.SurfaceMid, Clamp01(0.14F - contractStrength * 0.08F))
                    sBot = ColorMath.Mix(sBot, env.Foundation.Brand.BrandPrimarySoft, 0.16F + contractStrength * 0.08F)

                    boostT = 0.532F

                Case MelneZaState.Pressed
                    [sTop] = ColorMath.Mix(contractFill, env.Surface.SurfaceMid, Clamp01(0.26F - contractStrength * 0.08F))
                    sBot = ColorMath.Mix(contractFill, env.Surface.SurfaceBot, Clamp01(0.24F - contractStrength * 0.06F))

                    boostT = 0.585F

                Case MelneZaState.Focused
                    [sTop] = ColorMath.Mix(contractFill, env.Surface.SurfaceTop, Clamp01(0.3F - contractStrength * 0.12F))
                    [sTop] = ColorMath.Mix([sTop], env.Foundation.Brand.BrandSilverSoft, 0.08F)

                    sBot = ColorMath.Mix(contractFill, env.Surface.SurfaceMid, Clamp01(0.24F - contractStrength * 0.1F))
                    sBot = ColorMath.Mix(sBot, env.Foundation.Brand.BrandHighlight, 0.06F)

                    boostT = 0.548F

                Case MelneZaState.Disabled
                    [sTop] = ColorMath.Mix(contractFill, env.Surface.SurfaceTop, Clamp01(0.44F - contractStrength * 0.1F))
                    sBot = ColorMath.Mix(contractFill, env.Surface.SurfaceMid, Clamp01(0.4F - contractStrength * 0.08F))

                    boostT = 0.53F
            End Select

            ' Every stop is forced opaque first, so ResolveBaseAlpha returns 255 for each and
            ' ResolveMidAlpha gives (255 + 255) \ 2 = 255. All three alphas passed here are
            ' therefore 255.
            Return DRAVOLIOVisualPrimitivesPainter.BuildChipBaseSpec(
                env.AppTheme,
                env.Surface,
                boostT,
                ResolveBaseAlpha(ForceOpaque([sTop])),
                ResolveMidAlpha(ForceOpaque([sTop]), ForceOpaque(sBot)),
                ResolveBaseAlpha(ForceOpaque(sBot))
            )
        End If

        ' Fallback path, taken when the overlay has no fill: Enabled, the zero state, no AppTheme,
        ' or a fill alpha of 0. Enabled and unlisted states keep the env gradient unchanged with
        ' boostT 0.56, and the alphas again all come out as 255.
        Select Case st
            Case MelneZaState.Hovered
                [sTop] = ColorMath.Mix([sTop], env.Surface.SurfaceTop, 0.18F)
                [sTop] = ColorMath.Mix([sTop], env.Foundation.Brand.BrandSilverSoft, 0.18F)
                sBot = ColorMath.Mix(sBot, env.Surface.SurfaceMid, 0.1F)
                sBot = ColorMath.Mix(sBot, env.Foundation.Brand.BrandHighlight, 0.1F)
                boostT = 0.545F

            Case MelneZaState.Selected
                [sTop] = ColorMath.Mix([sTop], env.Foundation.Brand.BrandSilverSoft, 0.22F)
                sBot = ColorMath.Mix(sBot, env.Foundation.Brand.BrandPrimarySoft, 0.18F)
                boostT = 0.535F

            Case MelneZaState.Pressed
                [sTop] = ColorMath.Mix([sTop], env.Surface.SurfaceBot, 0.06F)
                sBot = ColorMath.Mix(sBot, env.Surface.SurfaceBot, 0.09F)
                boostT = 0.585F

            Case MelneZaState.Focused
                [sTop] = ColorMath.Mix([sTop], env.Foundation.Brand.BrandSilverSoft, 0.12F)
                sBot = ColorMath.Mix(sBot, env.Foundation.Brand.BrandHighlight, 0.08F)
                boostT = 0.548F

            Case Else
                boostT = 0.56F
        End Select

        Return DRAVOLIOVisualPrimitivesPainter.BuildChipBaseSpec(
            env.AppTheme,
            env.Surface,
            boostT,
            ResolveBaseAlpha(ForceOpaque([sTop])),
            ResolveMidAlpha(ForceOpaque([sTop]), ForceOpaque(sBot)),
            ResolveBaseAlpha(ForceOpaque(sBot))
        )
    End Function

    ''' <summary>
    ''' Starts from the env chip effect values and replaces them per state only when the overlay has
    ''' a visible fill. Without a fill, the second return passes the env values through unchanged.
    ''' </summary>
    Private Function BuildChipFxSpec(ByVal env As SelectorItemRenderEnv,
                                     ByVal st As MelneZaState) As DRAVOLIOVisualPrimitivesPainter.ChipFxSpec

        Dim washColor As SKColor = env.Chip.WashColor
        Dim innerColor As SKColor = env.Chip.InnerGlossColor
        Dim washAlpha As Byte = env.Chip.WashAlpha
        Dim innerAlpha As Byte = env.Chip.InnerGlossAlpha
        Dim fadeT As Single = env.Chip.InnerGlossFadeT
        Dim insetMul As Single = env.Chip.InnerInsetMul
        Dim radMul As Single = env.Chip.InnerRadMul

        Dim contractVis As ContractVisual = ResolveContractVisual(st, env)
        Dim contractStrength As Single = contractVis.FillStrength
        Dim contractFill As SKColor = contractVis.FillColor

        ' Alpha gains multiply the env alphas and are clamped to a byte. For example, Selected at
        ' strength 1 with WashAlpha 200 gives 200 × 2.1 = 420, clamped to 255, while WashAlpha 40
        ' gives 84.
        If contractStrength > 0.0F AndAlso contractFill.Alpha > 0 Then
            Select Case st
                Case MelneZaState.Hovered
                    washColor = ColorMath.Mix(contractFill, env.Surface.SurfaceTop, Clamp01(0.22F - contractStrength * 0.08F))
                    washColor = ColorMath.Mix(washColor, env.Foundation.Brand.BrandHighlight, 0.12F + contractStrength * 0.06F)

                    innerColor = ColorMath.Mix(contractFill, SKColors.White, 0.18F + contractStrength * 0.18F)
                    innerColor = ColorMath.Mix(innerColor, env.Foundation.Brand.BrandSilverSoft, 0.1F)

                    ' CInt rounds to the nearest integer with ties going to even. Hovered at
                    ' strength 0.5 with WashAlpha 40 gives 40 × 1.675 = 67.
                    washAlpha = ClampByte(CInt(env.Chip.WashAlpha * (1.45F + 0.45F * contractStrength)))
                    innerAlpha = ClampByte(CInt(env.Chip.InnerGlossAlpha * (1.4F + 0.35F * contractStrength)))
                    fadeT = Clamp01(0.3F - contractStrength * 0.06F)

                    ' Inset never drops below 0, and the radius multiplier grows with strength,
                    ' for example by 0.014 at strength 0.5.
                    insetMul = Math.Max(0.0F, env.Chip.InnerInsetMul - contractStrength * 0.012F)
                    radMul = env.Chip.InnerRadMul + contractStrength * 0.028F

                Case MelneZaState.Selected
                    washColor = ColorMath.Mix(contractFill, env.Surface.SurfaceTop, Clamp01(0.16F - contractStrength * 0.06F))
                    washColor = ColorMath.Mix(washColor, env.Foundation.Brand.BrandHighlight, 0.16F + contractStrength * 0.08F)

                    innerColor = ColorMath.Mix(contractFill, SKColors.White, 0.18F + contractStrength * 0.18F)
                    innerColor = ColorMath.Mix(innerColor, env.Foundation.Brand.BrandSilverSoft, 0.14F)

                    washAlpha = ClampByte(CInt(env.Chip.WashAlpha * (1.6F + 0.5F * contractStrength)))
                    innerAlpha = ClampByte(CInt(env.Chip.InnerGlossAlpha * (1.5F + 0.4F * contractStrength)))
                    fadeT = Clamp01(0.285F - contractStrength * 0.05F)

                    insetMul = Math.Max(0.0F, env.Chip.InnerInsetMul - contractStrength * 0.014F)
                    radMul = env.Chip.InnerRadMul + contractStrength * 0.032F

                ' Pressed dims rather than brightens. Wash alpha falls to 0.85 to 0.95 times the
                ' env value and gloss alpha to 0.55 to 0.65 times. The inset grows by 0.008 to
                ' 0.012 while the radius multiplier shrinks by 0.010 to 0.014.
                Case MelneZaState.Pressed
                    washColor = ColorMath.Mix(contractFill, env.Surface.SurfaceBot, Clamp01(0.28F - contractStrength * 0.08F))
                    innerColor = ColorMath.Mix(contractFill, SKColors.White, 0.08F + contractStrength * 0.1F)

                    washAlpha = ClampByte(CInt(env.Chip.WashAlpha * (0.85F + 0.1F * contractStrength)))
                    innerAlpha = ClampByte(CInt(env.Chip.InnerGlossAlpha * (0.55F + 0.1F * contractStrength)))
                    fadeT = Clamp01(0.36F - contractStrength * 0.02F)

                    insetMul = env.Chip.InnerInsetMul + 0.012F - contractStrength * 0.004F
                    radMul = env.Chip.InnerRadMul - 0.014F + contractStrength * 0.004F

                ' Focused and Disabled leave the inset and radius multipliers at their env values.
                ' Disabled also keeps the env fade and uses fixed weights that ignore strength.
                Case MelneZaState.Focused
                    washColor = ColorMath.Mix(contractFill, env.Surface.SurfaceTop, Clamp01(0.24F - contractStrength * 0.08F))
                    washColor = ColorMath.Mix(washColor, env.Foundation.Brand.BrandHighlight, 0.08F)

                    innerColor = ColorMath.Mix(contractFill, SKColors.White, 0.14F + contractStrength * 0.14F)

                    washAlpha = ClampByte(CInt(env.Chip.WashAlpha * (1.18F + 0.2F * contractStrength)))
                    innerAlpha = ClampByte(CInt(env.Chip.InnerGlossAlpha * (1.16F + 0.18F * contractStrength)))
                    fadeT = Clamp01(0.31F - contractStrength * 0.04F)

                Case MelneZaState.Disabled
                    washColor = ColorMath.Mix(contractFill, env.Surface.SurfaceTop, 0.24F)
                    innerColor = ColorMath.Mix(contractFill, SKColors.White, 0.12F)

                    washAlpha = ClampByte(CInt(env.Chip.WashAlpha * 0.65F))
                    innerAlpha = ClampByte(CInt(env.Chip.InnerGlossAlpha * 0.55F))
            End Select

            Return New DRAVOLIOVisualPrimitivesPainter.ChipFxSpec With {
                .WashColor = washColor,
                .WashAlpha = washAlpha,
                .InnerGlossColor = innerColor,
                .InnerGlossAlpha = innerAlpha,
                .InnerGlossFadeT = fadeT,
                .InnerInsetMul = insetMul,
                .InnerRadMul = radMul
            }
        End If

        Return New DRAVOLIOVisualPrimitivesPainter.ChipFxSpec With {
            .WashColor = washColor,
            .WashAlpha = washAlpha,
            .InnerGlossColor = innerColor,
            .InnerGlossAlpha = innerAlpha,
            .InnerGlossFadeT = fadeT,
            .InnerInsetMul = insetMul,
            .InnerRadMul = radMul
        }
    End Function

    ''' <summary>
    ''' Draws up to two rims, outer and inner, around the same rect. Their colors start from BaseRim
    ''' and are pulled toward the ring color when the overlay has a ring. Both alphas start at 0, so
    ''' a state that sets neither draws no rim.
    ''' </summary>
    Private Sub DrawChipBorderHierarchy(ByVal canvas As SKCanvas,
                                        ByVal lay As SelectorItemLayout.Metrics,
                                        ByVal baseR As SKRect,
                                        ByVal radiusPx As Single,
                                        ByVal st As MelneZaState,
                                        ByVal env As SelectorItemRenderEnv)

        If canvas Is Nothing Then Return
        If baseR.Width <= 1.0F OrElse baseR.Height <= 1.0F Then Return

        Dim outerRimColor As SKColor = env.Chip.BaseRim
        Dim innerRimColor As SKColor = ColorMath.Mix(env.Chip.BaseRim,
                                                     env.Surface.BorderInner,
                                                     0.42F)

        Dim outerAlpha As Byte = 0
        Dim innerAlpha As Byte = 0
        Dim outerWidthMul As Single = 1.0F
        Dim innerWidthMul As Single = 0.8F

        Dim contractVis As ContractVisual = ResolveContractVisual(st, env)
        Dim contractStrength As Single = contractVis.RingStrength
        Dim contractRingColor As SKColor = contractVis.RingColor

        ' At ring strength 1 the outer rim mixes toward the ring at 0.58 and the inner rim at
        ' 0.34. Selected at strength 0.502 (ring alpha 128) gives outer alpha CInt(43.2) = 43,
        ' inner alpha CInt(19.1) = 19, and an outer width factor of 1.070. Disabled and unlisted
        ' states get tinted colors but keep alpha 0, so they draw no rim.
        If contractStrength > 0.0F AndAlso contractRingColor.Alpha > 0 Then
            outerRimColor = ColorMath.Mix(outerRimColor,
                                      contractRingColor,
                                      Clamp01(0.58F * contractStrength))

            innerRimColor = ColorMath.Mix(innerRimColor,
                                      contractRingColor,
                                      Clamp01(0.34F * contractStrength))

            Select Case st
                Case MelneZaState.Hovered
                    outerAlpha = ClampByte(CInt(64.0F * contractStrength))
                    innerAlpha = ClampByte(CInt(28.0F * contractStrength))
                    outerWidthMul = 1.0F + (0.08F * contractStrength)
                    innerWidthMul = 0.84F + (0.06F * contractStrength)

                Case MelneZaState.Selected
                    outerAlpha = ClampByte(CInt(86.0F * contractStrength))
                    innerAlpha = ClampByte(CInt(38.0F * contractStrength))
                    outerWidthMul = 1.0F + (0.14F * contractStrength)
                    innerWidthMul = 0.86F + (0.1F * contractStrength)

                Case MelneZaState.Pressed
                    outerAlpha = ClampByte(CInt(42.0F * contractStrength))
                    innerAlpha = ClampByte(CInt(16.0F * contractStrength))
                    outerWidthMul = 1.0F + (0.03F * contractStrength)
                    innerWidthMul = 0.82F + (0.03F * contractStrength)

                Case MelneZaState.Focused
                    outerAlpha = ClampByte(CInt(58.0F * contractStrength))
                    innerAlpha = ClampByte(CInt(24.0F * contractStrength))
                    outerWidthMul = 1.0F + (0.08F * contractStrength)
                    innerWidthMul = 0.84F + (0.06F * contractStrength)
            End Select
        Else
            ' Without a ring, only Enabled and the zero state get the resting rim, at fixed alphas
            ' 78 and 32. Other ringless states draw nothing.
            If st = MelneZaState.Enabled OrElse st = CType(0, MelneZaState) Then
                outerRimColor = ColorMath.Mix(outerRimColor, env.Surface.BorderOuter, 0.28F)
                innerRimColor = ColorMath.Mix(innerRimColor, env.Surface.BorderInner, 0.22F)
                outerAlpha = 78
                innerAlpha = 32
                outerWidthMul = 1.14F
                innerWidthMul = 0.96F
            End If
        End If

        ' Each rim is at least 1 px wide. For example, HairW 0.8 with the inner multiplier 0.96
        ' gives 0.768, which is raised to 1.0.
        If outerAlpha <> 0 OrElse innerAlpha <> 0 Then
            If outerAlpha > 0 Then
                DRAVOLIOSurfaceInteractionRing.DrawIdleRim(
                    canvas,
                    baseR,
                    radiusPx,
                    outerRimColor,
                    outerAlpha,
                    Math.Max(1.0F, lay.HairW * outerWidthMul),
                    env.Dpi,
                    0.0F,
                    DRAVOLIOVisualInteractionOverlayShape.Closed
                )
            End If

            ' The inner rim differs from the outer rim in color, alpha and width, and in its
            ' eighth argument. That argument is 0 for the outer rim and Math.Max(1.15 × Dpi, 1)
            ' here, giving 1.15 at Dpi 1, 2.3 at Dpi 2 and 1.0 at Dpi 0.8.
            If innerAlpha > 0 Then
                DRAVOLIOSurfaceInteractionRing.DrawIdleRim(
                    canvas,
                    baseR,
                    radiusPx,
                    innerRimColor,
                    innerAlpha,
                    Math.Max(1.0F, lay.HairW * innerWidthMul),
                    env.Dpi,
                    Math.Max(1.15F * env.Dpi, 1.0F),
                    DRAVOLIOVisualInteractionOverlayShape.Closed
                )
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws an inner halo whose alpha scales with ring strength; for example, Selected at strength
    ''' 0.5 gives CInt(11.0) = 11. Only Hovered, Selected and Focused draw a halo, each passing its
    ''' own three trailing numbers straight to DrawInnerHalo. Pressed, Disabled and all other states
    ''' draw nothing.
    ''' </summary>
    Private Sub DrawStateHalo(ByVal canvas As SKCanvas,
                              ByVal baseR As SKRect,
                              ByVal st As MelneZaState,
                              ByVal env As SelectorItemRenderEnv)

        If canvas Is Nothing Then
            Return
        End If

        Dim contractVis As ContractVisual = ResolveContractVisual(st, env)
        Dim contractStrength As Single = contractVis.RingStrength
        ' A zero ring strength, as with Enabled, no ring or no AppTheme, ends here before the
        ' state is examined.
        If contractStrength <= 0.0F Then
            Return
        End If

        Select Case st
            Case MelneZaState.Hovered
                _shadow.DrawInnerHalo(canvas,
                                      baseR,
                                      _contract,
                                      env.Dpi,
                                      env.Surface,
                                      ClampByte(CInt(16.0F * contractStrength)),
                                      2.1F, 0.95F, 1.0F)

            Case MelneZaState.Selected
                _shadow.DrawInnerHalo(canvas,
                                      baseR,
                                      _contract,
                                      env.Dpi,
                                      env.Surface,
                                      ClampByte(CInt(22.0F * contractStrength)),
                                      2.35F, 1.0F, 0.95F)

            Case MelneZaState.Focused
                _shadow.DrawInnerHalo(canvas,
                                      baseR,
                                      _contract,
                                      env.Dpi,
                                      env.Surface,
                                      ClampByte(CInt(14.0F * contractStrength)),
                                      2.0F, 0.86F, 1.0F)
        End Select
    End Sub

    ''' <summary>
    ''' Returns an overlay spec built with New when there is no AppTheme or the state is Enabled or
    ''' zero. Otherwise it asks MelneZaResolver for the spec. Nothing is cached, so one DrawSurface
    ''' call reaches this method five times: once directly and four times through
    ''' ResolveContractVisual.
    ''' </summary>
    Private Shared Function BuildOverlaySpec(ByVal st As MelneZaState,
                                             ByVal env As SelectorItemRenderEnv) As DRAVOLIOVisualInteractionOverlaySpec

        If env.AppTheme Is Nothing Then
            Return New DRAVOLIOVisualInteractionOverlaySpec()
        End If

        If st = MelneZaState.Enabled OrElse st = CType(0, MelneZaState) Then
            Return New DRAVOLIOVisualInteractionOverlaySpec()
        End If

        _scope.RequireAnyLayer(DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed)

        Return MelneZaResolver.Build(_contract, st, env.AppTheme)
    End Function

    ''' <summary>
    ''' Converts overlay alphas into 0 to 1 strengths; for example, ring alpha 204 gives 0.8 and
    ''' alpha 0 gives 0. A disabled channel is Transparent with strength 0, whatever color the spec
    ''' stores.
    ''' </summary>
    Private Shared Function ResolveContractVisual(ByVal st As MelneZaState,
                                                  ByVal env As SelectorItemRenderEnv) As ContractVisual
        Dim ov As DRAVOLIOVisualInteractionOverlaySpec = BuildOverlaySpec(st, env)
        Return New ContractVisual With {
            .FillColor = If(ov.FillEnabled, ov.Fill, SKColors.Transparent),
            .FillStrength = If(ov.FillEnabled, Clamp01(ov.Fill.Alpha / 255.0F), 0.0F),
            .RingColor = If(ov.RingEnabled, ov.Ring, SKColors.Transparent),
            .RingStrength = If(ov.RingEnabled, Clamp01(ov.Ring.Alpha / 255.0F), 0.0F)
        }
    End Function

    ''' <summary>
    ''' Keeps RGB and sets alpha to 255, which discards any translucency picked up by the mixed
    ''' stops.
    ''' </summary>
    Private Shared Function ForceOpaque(ByVal c As SKColor) As SKColor
        Return New SKColor(c.Red, c.Green, c.Blue, 255)
    End Function

    ''' <summary>
    ''' Alpha 0 is read as fully opaque, so 0 and 255 both return 255, and every other value passes
    ''' through unchanged.
    ''' </summary>
    Private Shared Function ResolveBaseAlpha(ByVal c As SKColor) As Byte
        If c.Alpha = 0 Then Return 255
        Return c.Alpha
    End Function

    ''' <summary>
    ''' Takes the integer average of the two resolved alphas. For example, 200 and 100 give 150,
    ''' while 255 and 0 give (255 + 255) \ 2 = 255 because 0 first resolves to 255. The clamp keeps
    ''' the result in byte range.
    ''' </summary>
    Private Shared Function ResolveMidAlpha(ByVal top As SKColor,
                                            ByVal bot As SKColor) As Byte
        Dim a As Integer = (CInt(ResolveBaseAlpha(top)) + CInt(ResolveBaseAlpha(bot))) \ 2
        a = Math.Max(0, Math.Min(255, a))
        Return CByte(a)
    End Function

    ''' <summary>
    ''' NaN and infinities map to 0 rather than to either bound, so a bad weight yields a zero mix
    ''' instead of a full one.
    ''' </summary>
    Private Shared Function Clamp01(ByVal v As Single) As Single
        If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
        If v < 0.0F Then Return 0.0F
        If v > 1.0F Then Return 1.0F
        Return v
    End Function

    ''' <summary>
    ''' Every scaled alpha goes through this clamp; for example, 420 becomes 255 and a negative
    ''' product becomes 0.
    ''' </summary>
    Private Shared Function ClampByte(ByVal v As Integer) As Byte
        If v < 0 Then Return 0
        If v > 255 Then Return 255
        Return CByte(v)
    End Function
End Class
End Namespace
