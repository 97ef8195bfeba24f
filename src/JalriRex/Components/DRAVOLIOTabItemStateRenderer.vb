' Paints a tab strip background and single tab chips with SkiaSharp, using layout Metrics from
' DRAVOLIOTabLayout and colours taken from a DRAVOLIOTabRenderEnv. DrawStrip paints the strip
' once. DrawItem then paints each tab in a fixed layer order: an optional shadow, the base
' gradient, the effects, a state overlay, two border rims and finally a focus overlay. Private
' builders start from the theme's item values and adjust colours, alphas and gradient geometry for
' Selected, Hover, Pressed or Disabled. ResolveTextColor gives the label colour for the same
' states, and the two painters passed to the constructor are kept for the renderer's lifetime.
Imports System
Imports SkiaSharp
Imports JalriRex
Imports JalriRex.Architecture
Imports JalriRex.General
Imports JalriRex.Rendering
Imports JalriRex.Values

Namespace JalriRex.Components
Friend NotInheritable Class DRAVOLIOTabItemStateRenderer
    Private ReadOnly _p As SurfacePrimitivesPainter
    Private ReadOnly _shadow As SurfaceShadowPainter
    ''' <summary>
    ''' Contracts are resolved once, when the class is first used, and shared by every instance; the
    ''' radius resolver, the shadow painter and the overlay resolver all read them.
    ''' </summary>
    Private Shared ReadOnly _tabContract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(Controls.DRAVOLIOTabControl))
    Private Shared ReadOnly _tabItemContract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(Controls.DRAVOLIOTabControl))

    ''' <summary>
    ''' Nothing is rejected here with ArgumentNullException, so the draw methods can use both
    ''' painters without checking them again.
    ''' </summary>
    Public Sub New(primitives As SurfacePrimitivesPainter, shadow As SurfaceShadowPainter)
        If primitives Is Nothing Then Throw New ArgumentNullException(NameOf(primitives))
        If shadow Is Nothing Then Throw New ArgumentNullException(NameOf(shadow))

        _p = primitives
        _shadow = shadow
    End Sub

    ''' <summary>
    ''' Draws the shadow first so the base and effects cover its inner part, then the rim on top.
    ''' Nothing is drawn when the canvas is missing, when the rect is 1 px or less in either
    ''' dimension, or when env has no strip colours.
    ''' </summary>
    Friend Sub DrawStrip(canvas As SKCanvas,
                         lay As DRAVOLIOTabLayout.Metrics,
                         stripR As SKRect,
                         env As DRAVOLIOTabRenderEnv)

        If canvas Is Nothing OrElse stripR.Width <= 1 OrElse stripR.Height <= 1 Then Return
        If env.Tabs Is Nothing OrElse env.Tabs.Strip Is Nothing Then Return

        ' The base, the effects and the rim all use this one radius, so their rounded corners line
        ' up.
        Dim rr As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(_tabContract, stripR, env.Dpi)
        rr = PixelSnap.SafeRadius(rr)

        _shadow.DrawLayeredShadow(canvas, stripR, _tabContract, env.Dpi, env.Surface)

        ' All three alphas are 255, so the strip gradient is opaque; 0.56 is also the default
        ' midpoint that BuildChipBaseSpec gives item chips.
        Dim baseSpec As New SurfacePrimitivesPainter.ChipBaseSpec() With {
            .Top = env.Tabs.Strip.FillTop,
            .Bot = env.Tabs.Strip.FillBottom,
            .MidT = 0.56F,
            .TopAlpha = 255,
            .MidAlpha = 255,
            .BotAlpha = 255
        }

        Dim fx As New SurfacePrimitivesPainter.ChipFxSpec() With {
            .WashColor = env.Tabs.Strip.WashColor,
            .WashAlpha = env.Tabs.Strip.WashAlpha,
            .InnerGlossColor = env.Tabs.Strip.InnerGlossColor,
            .InnerGlossAlpha = env.Tabs.Strip.InnerGlossAlpha,
            .InnerGlossFadeT = env.Tabs.Strip.InnerGlossFadeT,
            .InnerInsetMul = env.Tabs.Strip.InnerInsetMul,
            .InnerRadMul = env.Tabs.Strip.InnerRadMul
        }

        _p.DrawChipBaseNoShadow(canvas, stripR, rr, env.Dpi, baseSpec)
        _p.DrawChipFx(canvas, stripR, rr, env.Dpi, baseSpec, fx)

        ' The rim is at least 1 px wide even when HairW is 0, as it is in Metrics returned early
        ' by DRAVOLIOTabLayout.Compute.
        SurfaceRing.DrawIdleRim(
            canvas,
            stripR,
            rr,
            env.Tabs.Strip.RimColor,
            CByte(72),
            Math.Max(1.0F, lay.HairW),
            env.Dpi,
            0F,
            InteractionOverlayShape.Closed
        )
    End Sub

    ''' <summary>
    ''' Paints one tab in itemR; each later layer lands on top of the earlier ones. When isEnabled
    ''' is False, every state, Selected included, becomes Disabled and the focus cue is dropped, so
    ''' a disabled selected tab casts no shadow.
    ''' </summary>
    Friend Sub DrawItem(canvas As SKCanvas,
                        lay As DRAVOLIOTabLayout.Metrics,
                        itemR As SKRect,
                        st As InteractionState,
                        isEnabled As Boolean,
                        showFocusCue As Boolean,
                        env As DRAVOLIOTabRenderEnv)

        If canvas Is Nothing OrElse itemR.Width <= 1 OrElse itemR.Height <= 1 Then Return
        If env.Tabs Is Nothing OrElse env.Tabs.Item Is Nothing Then Return

        If Not isEnabled Then
            st = InteractionState.Disabled
            showFocusCue = False
        End If

        Dim rr As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(_tabItemContract, itemR, env.Dpi)
        rr = PixelSnap.SafeRadius(rr)

        Dim baseSpec As SurfacePrimitivesPainter.ChipBaseSpec = BuildChipBaseSpec(env, st)
        Dim fxSpec As SurfacePrimitivesPainter.ChipFxSpec = BuildChipFxSpec(env, st)

        ' Only the selected tab casts a shadow. It is drawn before the base so that the chip
        ' covers its inner part.
        If st = InteractionState.Selected Then
            _shadow.DrawLayeredShadow(canvas, itemR, _tabItemContract, env.Dpi, env.Surface)
        End If

        _p.DrawChipBaseNoShadow(canvas, itemR, rr, env.Dpi, baseSpec)
        _p.DrawChipFx(canvas, itemR, rr, env.Dpi, baseSpec, fxSpec)

        ' The overlay goes under the rims so the borders stay visible over a state fill, and the
        ' focus cue comes last so it sits over everything.
        DrawStateOverlay(canvas, itemR, st, env)
        DrawBorderHierarchy(canvas, lay, itemR, rr, st, env)

        If showFocusCue Then
            DrawFocusCue(canvas, itemR, env)
        End If
    End Sub

    ''' <summary>
    ''' Maps the state, asks MelneZaResolver for an overlay spec and draws only when that spec turns
    ''' on a fill or a ring; the four -1F arguments are passed the same way in DrawFocusCue.
    ''' </summary>
    Private Shared Sub DrawStateOverlay(canvas As SKCanvas,
                                        itemR As SKRect,
                                        st As InteractionState,
                                        env As DRAVOLIOTabRenderEnv)

        Dim dravolioSt As MelneZaState = ToDRAVOLIOState(st)

        ' Normal and every unmapped state become Enabled in ToDRAVOLIOState, so plain tabs get no
        ' overlay.
        If dravolioSt <> MelneZaState.Enabled AndAlso dravolioSt <> MelneZaState.Normal Then
            Dim ov As InteractionOverlaySpec = MelneZaResolver.Build(
                _tabItemContract,
                dravolioSt,
                env.AppTheme,
                InteractionIntent.Normal
            )

            If ov.FillEnabled OrElse ov.RingEnabled Then
                SurfaceRing.DrawOverlay(
                    canvas,
                    itemR,
                    _tabItemContract,
                    ov,
                    env.Dpi,
                    -1F, -1F, -1F, -1F
                )
            End If
        End If
    End Sub

    ''' <summary>
    ''' Always builds the Focused spec, whatever the tab's own state, so a focused selected tab gets
    ''' both the selected overlay and this one.
    ''' </summary>
    Private Sub DrawFocusCue(canvas As SKCanvas,
                             itemR As SKRect,
                             env As DRAVOLIOTabRenderEnv)

        Dim ov As InteractionOverlaySpec = MelneZaResolver.Build(
            _tabItemContract,
            MelneZaState.Focused,
            env.AppTheme,
            InteractionIntent.Normal
        )

        If ov.FillEnabled OrElse ov.RingEnabled Then
            SurfaceRing.DrawOverlay(
                canvas,
                itemR,
                _tabItemContract,
                ov,
                env.Dpi,
                -1F, -1F, -1F, -1F
            )
        End If
    End Sub

    ''' <summary>
    ''' Returns the disabled colour when isEnabled is False or the state is Disabled. Otherwise it
    ''' mixes the normal text colour toward a brand colour with weight 0.22 for Selected, 0.12 for
    ''' Hover and 0.16 for Pressed. Focused and every other state keep the normal colour.
    ''' </summary>
    Friend Function ResolveTextColor(st As InteractionState,
                                     isEnabled As Boolean,
                                     env As DRAVOLIOTabRenderEnv) As SKColor

        Dim baseText As SKColor = env.Tabs.Text.Normal

        If Not isEnabled OrElse st = InteractionState.Disabled Then
            Return env.Tabs.Text.Disabled
        End If

        Select Case st
            Case InteractionState.Selected
                Return ColorMath.Mix(baseText, env.AppTheme.Brand.BrandPrimaryStrong, 0.22F)
            Case InteractionState.Hover
                Return ColorMath.Mix(baseText, env.AppTheme.Brand.BrandHighlight, 0.12F)
            Case InteractionState.Pressed
                Return ColorMath.Mix(baseText, env.AppTheme.Brand.BrandPrimarySoft, 0.16F)
            Case Else
                Return baseText
        End Select
    End Function

    ''' <summary>
    ''' Starts from the item's top and bottom colours with a 0.56 midpoint. Hover mixes the top
    ''' twice, toward the surface top at 0.14 and then toward silver at 0.12. The midpoint moves to
    ''' 0.535 for Selected, 0.545 for Hover and 0.585 for Pressed. Disabled keeps 0.56 and only
    ''' tints both ends; any other state returns the theme colours unchanged.
    ''' </summary>
    Private Function BuildChipBaseSpec(env As DRAVOLIOTabRenderEnv,
                                       st As InteractionState) As SurfacePrimitivesPainter.ChipBaseSpec
        Dim baseTop As SKColor = env.Tabs.Item.BaseTop
        Dim baseBottom As SKColor = env.Tabs.Item.BaseBottom
        Dim midT As Single = 0.56F

        Select Case st
            Case InteractionState.Selected
                baseTop = ColorMath.Mix(baseTop, env.AppTheme.Brand.BrandSilverSoft, 0.18F)
                baseBottom = ColorMath.Mix(baseBottom, env.AppTheme.Brand.BrandPrimarySoft, 0.16F)
                midT = 0.535F

            Case InteractionState.Hover
                baseTop = ColorMath.Mix(baseTop, env.Surface.SurfaceTop, 0.14F)
                baseTop = ColorMath.Mix(baseTop, env.AppTheme.Brand.BrandSilverSoft, 0.12F)
                baseBottom = ColorMath.Mix(baseBottom, env.AppTheme.Brand.BrandHighlight, 0.08F)
                midT = 0.545F

            Case InteractionState.Pressed
                baseTop = ColorMath.Mix(baseTop, env.Surface.SurfaceMid, 0.12F)
                baseBottom = ColorMath.Mix(baseBottom, env.Surface.SurfaceBot, 0.1F)
                midT = 0.585F

            Case InteractionState.Disabled
                baseTop = ColorMath.Mix(baseTop, env.AppTheme.Semantics.Disabled, 0.18F)
                baseBottom = ColorMath.Mix(baseBottom, env.AppTheme.Semantics.Disabled, 0.18F)
        End Select

        Return New SurfacePrimitivesPainter.ChipBaseSpec() With {
            .Top = baseTop,
            .Bot = baseBottom,
            .MidT = midT,
            .TopAlpha = 255,
            .MidAlpha = 255,
            .BotAlpha = 255
        }
    End Function

    ''' <summary>
    ''' Alpha shifts are added in Integer to the theme's original alpha and then pass through
    ''' ClampByte, so they saturate. For example, a wash alpha of 250 when Selected gives 264,
    ''' stored as 255, and a wash alpha of 4 when Pressed gives -2, stored as 0.
    ''' </summary>
    Private Function BuildChipFxSpec(env As DRAVOLIOTabRenderEnv,
                                     st As InteractionState) As SurfacePrimitivesPainter.ChipFxSpec
        Dim washColor As SKColor = env.Tabs.Item.WashColor
        Dim innerGlossColor As SKColor = env.Tabs.Item.InnerGlossColor
        Dim washAlpha As Byte = env.Tabs.Item.WashAlpha
        Dim innerGlossAlpha As Byte = env.Tabs.Item.InnerGlossAlpha
        Dim fade As Single = env.Tabs.Item.InnerGlossFadeT
        Dim insetMul As Single = env.Tabs.Item.InnerInsetMul
        Dim radMul As Single = env.Tabs.Item.InnerRadMul

        Select Case st
            Case InteractionState.Selected
                washColor = ColorMath.Mix(washColor, env.AppTheme.Brand.BrandHighlight, 0.18F)
                innerGlossColor = ColorMath.Mix(innerGlossColor, SKColors.White, 0.14F)
                washAlpha = ClampByte(env.Tabs.Item.WashAlpha + 14)
                innerGlossAlpha = ClampByte(env.Tabs.Item.InnerGlossAlpha + 12)
                fade = 0.285F
                ' The floor keeps the multiplier from going negative: a theme value of 0.002
                ' becomes 0, not -0.002.
                insetMul = Math.Max(0.0F, insetMul - 0.004F)
                radMul += 0.018F

            Case InteractionState.Hover
                washColor = ColorMath.Mix(washColor, env.AppTheme.Brand.BrandHighlight, 0.1F)
                innerGlossColor = ColorMath.Mix(innerGlossColor, SKColors.White, 0.08F)
                washAlpha = ClampByte(env.Tabs.Item.WashAlpha + 8)
                innerGlossAlpha = ClampByte(env.Tabs.Item.InnerGlossAlpha + 7)
                ' The fade is lowered by 0.02 but not below 0.22: a theme value of 0.23 gives
                ' 0.22, and 0.20 is raised to 0.22.
                fade = Math.Max(0.22F, fade - 0.02F)

            Case InteractionState.Pressed
                washColor = ColorMath.Mix(washColor, env.Surface.SurfaceBot, 0.12F)
                washAlpha = ClampByte(env.Tabs.Item.WashAlpha - 6)
                innerGlossAlpha = ClampByte(env.Tabs.Item.InnerGlossAlpha - 10)
                fade = 0.36F
                insetMul += 0.01F
                radMul -= 0.016F

            Case InteractionState.Disabled
                ' Disabled scales instead of shifting; CInt rounds, so a wash alpha of 200 gives
                ' 130 and 3 gives 2 (1.95 rounded).
                washAlpha = ClampByte(CInt(washAlpha * 0.65F))
                innerGlossAlpha = ClampByte(CInt(innerGlossAlpha * 0.55F))
        End Select

        Return New SurfacePrimitivesPainter.ChipFxSpec() With {
            .WashColor = washColor,
            .WashAlpha = washAlpha,
            .InnerGlossColor = innerGlossColor,
            .InnerGlossAlpha = innerGlossAlpha,
            .InnerGlossFadeT = fade,
            .InnerInsetMul = insetMul,
            .InnerRadMul = radMul
        }
    End Function

    ''' <summary>
    ''' Draws two rims over the same rect and radius: an outer one in BaseRim and an inner one in
    ''' BaseRim blended 42% toward the surface's BorderInner. The (outer, inner) alpha pairs are
    ''' 54/22 by default, 78/30 for Selected, 58/24 for Hover, 38/12 for Pressed and 24/8 for
    ''' Disabled, so the selected tab has the strongest border and a disabled one the faintest.
    ''' </summary>
    Private Sub DrawBorderHierarchy(canvas As SKCanvas,
                                    lay As DRAVOLIOTabLayout.Metrics,
                                    baseR As SKRect,
                                    radiusPx As Single,
                                    st As InteractionState,
                                    env As DRAVOLIOTabRenderEnv)

        If canvas Is Nothing Then Return

        Dim baseRim As SKColor = env.Tabs.Item.BaseRim
        Dim innerRim As SKColor = ColorMath.Mix(env.Tabs.Item.BaseRim, env.Surface.BorderInner, 0.42F)
        Dim baseAlpha As Byte = 54
        Dim innerAlpha As Byte = 22

        Select Case st
            Case InteractionState.Selected
                baseRim = ColorMath.Mix(baseRim, env.AppTheme.Brand.BrandHighlight, 0.26F)
                innerRim = ColorMath.Mix(innerRim, env.AppTheme.Brand.BrandSilverSoft, 0.18F)
                baseAlpha = 78
                innerAlpha = 30

            Case InteractionState.Hover
                baseRim = ColorMath.Mix(baseRim, env.AppTheme.Brand.BrandHighlight, 0.14F)
                baseAlpha = 58
                innerAlpha = 24

            Case InteractionState.Pressed
                baseAlpha = 38
                innerAlpha = 12

            Case InteractionState.Disabled
                baseAlpha = 24
                innerAlpha = 8
        End Select

        SurfaceRing.DrawIdleRim(
            canvas,
            baseR,
            radiusPx,
            baseRim,
            baseAlpha,
            Math.Max(1.0F, lay.HairW),
            env.Dpi,
            0F,
            InteractionOverlayShape.Closed
        )

        ' The inner rim is 0.9 × HairW wide, never under 1. Its eighth argument, which the outer
        ' rim leaves at 0, scales with DPI: 1.15 at Dpi 1 and 2.3 at Dpi 2, never under 1.
        SurfaceRing.DrawIdleRim(
            canvas,
            baseR,
            radiusPx,
            innerRim,
            innerAlpha,
            Math.Max(1.0F, lay.HairW * 0.9F),
            env.Dpi,
            Math.Max(1.0F, 1.15F * env.Dpi),
            InteractionOverlayShape.Closed
        )
    End Sub

    ''' <summary>
    ''' Maps each state one-to-one; Normal and any state not listed become Enabled.
    ''' </summary>
    Private Shared Function ToDRAVOLIOState(st As InteractionState) As MelneZaState
        Select Case st
            Case InteractionState.Hover : Return MelneZaState.Hovered
            Case InteractionState.Pressed : Return MelneZaState.Pressed
            Case InteractionState.Selected : Return MelneZaState.Selected
            Case InteractionState.Focused : Return MelneZaState.Focused
            Case InteractionState.Disabled : Return MelneZaState.Disabled
            Case Else : Return MelneZaState.Enabled
        End Select
    End Function

    ''' <summary>
    ''' Saturates instead of overflowing, because CByte throws OverflowException for values outside
    ''' 0..255.
    ''' </summary>
    Private Shared Function ClampByte(v As Integer) As Byte
        If v < 0 Then Return 0
        If v > 255 Then Return 255
        Return CByte(v)
    End Function
End Class
End Namespace
