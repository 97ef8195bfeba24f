' Turns the active theme into the color and size specs that the renderers paint with.
' CardPremiumOverlayResolver builds the CardPremiumOverlaySpec that CardPremiumOverlayPainter
' draws, and it falls back to fixed white tones when there is no theme surface.
' PanelShellMaterialThemeResolver maps a material id string to a PanelShellMaterialPalette by
' mixing the shell theme's surface, accent and divider colors, with amounts that grow with the
' surface strength factor. The palette constructor fills any border or shadow color left at its
' default from the line and glow colors, so every palette field ends up set.
Imports JalriRex.Values
Imports SkiaSharp

Namespace JalriRex.Rendering

#Region "Shadow & Overlay Primitives"

    ''' <summary>
    ''' Resolves default overlay metrics based on the active theme context.
    ''' Overlays use brighter ring/border tones to separate glass cards from
    ''' the background while keeping glow/gradient fill only at very low alpha.
    ''' </summary>
    Friend NotInheritable Class CardPremiumOverlayResolver
        ''' <summary>
        ''' The private constructor means the class is used only through its Shared Resolve.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Without a theme surface, the four colors stay at fixed white tones and the glow alpha of
        ''' 0 turns the glow layer off in the returned flags. With a surface, all four colors are
        ''' derived again and glow gets alpha 28, which turns the glow on.
        ''' </summary>
        Friend Shared Function Resolve(ctx As Theming.ThemeContext) As CardPremiumOverlaySpec
            Dim outer = New SKColor(255, 255, 255, 56)
            Dim inner = New SKColor(255, 255, 255, 14)
            Dim hairline = New SKColor(255, 255, 255, 38)
            Dim glow = New SKColor(255, 255, 255, 0)

            If ctx IsNot Nothing AndAlso ctx.Theme IsNot Nothing AndAlso ctx.Theme.Surface IsNot Nothing Then
                Dim surface = ctx.Theme.Surface
                Dim mid = surface.SurfaceMid

                ' The outer border leans 12% from BorderOuter toward SurfaceMid, and the inner rim
                ' leans 22% from SurfaceTop toward BorderInner. Both use linear mixing, while the
                ' hairline and glow below use perceptual mixes.
                outer = ColorMath.WithAlpha(
                    ColorMath.MixLinear(surface.BorderOuter, surface.SurfaceMid, 0.12F),
                    72.0F)
                inner = ColorMath.WithAlpha(
                    ColorMath.MixLinear(surface.SurfaceTop, surface.BorderInner, 0.22F),
                    42.0F)

                ' The hairline mixes the cold background tint 22% toward a fixed opaque color. Its
                ' own alpha of 48 decides DrawHairline, and the painter combines HairlineColor
                ' with the separate HairlineAlpha when it draws.
                hairline = ColorMath.MixPerceptualLch(surface.BackgroundColdTint, New SKColor(212, 175, 55, 255), 0.22F)
                hairline = hairline.WithAlpha(48)
                glow = ColorMath.MixPerceptual(surface.SurfaceTop, surface.BackgroundColdTint, 0.35F)
                glow = glow.WithAlpha(28)
            End If

            Dim hairlineAlpha As Integer = hairline.Alpha
            hairlineAlpha = CInt(hairlineAlpha * 1.16F)
            hairlineAlpha = Math.Max(0, Math.Min(255, hairlineAlpha))

            ' The sizes here are unscaled; the painter multiplies the strokes, the inset and the
            ' blur sigma by dpi. Each Draw flag is true exactly when its color has a nonzero
            ' alpha, so a layer whose color resolved to transparent is skipped.
            Return New CardPremiumOverlaySpec With {
                .OuterColor = outer,
                .InnerColor = inner,
                .HairlineColor = hairline,
                .GlowColor = glow,
                .OuterStrokePx = 1.2F,
                .InnerStrokePx = 1.0F,
                .HairlineStrokePx = 0.85F,
                .GlowStrokePx = 1.2F,
                .InnerInsetPx = 1.6F,
                .HairlineAlpha = 52,
                .GlowAlpha = 18,
                .GlowBlurSigmaPx = 1.2F,
                .DrawOuter = outer.Alpha > 0,
                .DrawInner = inner.Alpha > 0,
                .DrawHairline = hairline.Alpha > 0,
                .DrawGlow = glow.Alpha > 0
            }
        End Function
    End Class

#End Region

#Region "Panel Shell Surface Contract"

    ''' <summary>
    ''' An immutable set of colors for one panel shell: three vertical surface stops, an accent, a
    ''' line, a glow, four border roles and a shadow. Every field is set once, in the constructor.
    ''' </summary>
    Friend NotInheritable Class PanelShellMaterialPalette
        Public ReadOnly Top As SKColor
        Public ReadOnly Mid As SKColor
        Public ReadOnly Bottom As SKColor
        Public ReadOnly Accent As SKColor
        Public ReadOnly Line As SKColor
        Public ReadOnly Glow As SKColor
        Public ReadOnly BorderOuter As SKColor
        Public ReadOnly BorderInner As SKColor
        Public ReadOnly BorderHairline As SKColor
        Public ReadOnly BorderGlow As SKColor
        Public ReadOnly Shadow As SKColor

        Public Sub New(top As SKColor,
                       mid As SKColor,
                       bottom As SKColor,
                       accent As SKColor,
                       line As SKColor,
                       glow As SKColor,
                       Optional borderOuter As SKColor = Nothing,
                       Optional borderInner As SKColor = Nothing,
                       Optional borderHairline As SKColor = Nothing,
                       Optional borderGlow As SKColor = Nothing,
                       Optional shadow As SKColor = Nothing)
            Me.Top = top
            Me.Mid = mid
            Me.Bottom = bottom
            Me.Accent = accent
            Me.Line = line
            Me.Glow = glow
            ' An argument equal to Nothing, the SKColor default, counts as omitted. The outer
            ' border and hairline then fall back to line, the inner border and border glow to
            ' glow, and the shadow to black at alpha 28.
            Me.BorderOuter = If(borderOuter = Nothing, line, borderOuter)
            Me.BorderInner = If(borderInner = Nothing, glow, borderInner)
            Me.BorderHairline = If(borderHairline = Nothing, line, borderHairline)
            Me.BorderGlow = If(borderGlow = Nothing, glow, borderGlow)
            Me.Shadow = If(shadow = Nothing, New SKColor(0, 0, 0, 28), shadow)
        End Sub
    End Class

    Friend NotInheritable Class PanelShellMaterialThemeResolver
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A null context or a null ShellTheme gives the fixed fallback palette; otherwise the id
        ''' picks one of five named recipes or the theme passthrough.
        ''' </summary>
        Friend Shared Function Resolve(materialId As String, context As PanelShellMaterialContext) As PanelShellMaterialPalette
            If context Is Nothing OrElse
               context.ShellTheme Is Nothing Then
                Return CreateFallback()
            End If

            Dim theme = context.ShellTheme
            Dim top = theme.Surface.Top
            Dim mid = theme.Surface.Mid
            Dim bottom = theme.Surface.Bottom
            Dim accent = theme.Text.Accent
            ' Each recipe adds factor times a per-material step to a base amount. For example,
            ' with factor 0.5 in soft-mist the top mixes 0.22 + 0.06 = 0.28 toward white and the
            ' line alpha is 42 + 14 = 56. For factor up to 1, the largest alpha sum is 136, the
            ' graphite outer border.
            Dim factor = PanelShellMaterialPaintUtils.LevelFactor(context.SurfaceStrengthLevel, 0.0F, 1.0F)

            ' A null id becomes empty, then the id is trimmed and lowercased, so "
            ' Material.Frosted-Glass " matches its case. Ids without a case here, including
            ' "auto", "theme.frame" and both unthemed ids, reach Case Else.
            Select Case (If(materialId, String.Empty)).Trim().ToLowerInvariant()
                Case "material.soft-mist"
                    Return New PanelShellMaterialPalette(
                        PanelShellMaterialPaintUtils.Mix(top, SKColors.White, 0.22F + factor * 0.12F, CByte(242)),
                        PanelShellMaterialPaintUtils.Mix(mid, SKColors.White, 0.1F + factor * 0.08F, CByte(236)),
                        PanelShellMaterialPaintUtils.Mix(bottom, SKColors.Black, 0.03F + factor * 0.025F, CByte(232)),
                        accent,
                        PanelShellMaterialPaintUtils.WithAlpha(theme.Divider.Light, CByte(42 + CInt(factor * 28))),
                        PanelShellMaterialPaintUtils.WithAlpha(theme.Overlay.Glow, CByte(60 + CInt(factor * 36))),
                        borderOuter:=PanelShellMaterialPaintUtils.WithAlpha(accent, CByte(74 + CInt(factor * 34))),
                        borderInner:=PanelShellMaterialPaintUtils.WithAlpha(SKColors.White, CByte(58 + CInt(factor * 28))),
                        borderHairline:=Nothing,
                        borderGlow:=Nothing,
                        shadow:=New SKColor(0, 0, 0, CByte(18 + CInt(factor * 14))))

                Case "material.frosted-glass"
                    Return New PanelShellMaterialPalette(
                        PanelShellMaterialPaintUtils.Mix(top, SKColors.White, 0.34F + factor * 0.08F, CByte(212)),
                        PanelShellMaterialPaintUtils.Mix(mid, accent, 0.08F + factor * 0.05F, CByte(196)),
                        PanelShellMaterialPaintUtils.Mix(bottom, SKColors.White, 0.18F, CByte(188)),
                        accent,
                        PanelShellMaterialPaintUtils.WithAlpha(theme.Divider.Light, CByte(75 + CInt(factor * 30))),
                        PanelShellMaterialPaintUtils.WithAlpha(theme.Overlay.Glow, CByte(95 + CInt(factor * 34))),
                        borderOuter:=PanelShellMaterialPaintUtils.WithAlpha(accent, CByte(82 + CInt(factor * 38))),
                        borderInner:=PanelShellMaterialPaintUtils.WithAlpha(SKColors.White, CByte(78 + CInt(factor * 38))),
                        borderHairline:=Nothing,
                        borderGlow:=Nothing,
                        shadow:=New SKColor(0, 0, 0, CByte(20 + CInt(factor * 16))))

                Case "material.crystal-ice"
                    ' Crystal-ice builds its middle stop from the theme top whitened 52%, not from
                    ' the theme mid, which keeps the top and middle close in tone.
                    Dim crystalMid = PanelShellMaterialPaintUtils.Mix(top, SKColors.White, 0.52F, CByte(220))
                    Return New PanelShellMaterialPalette(
                        PanelShellMaterialPaintUtils.Mix(top, SKColors.White, 0.46F + factor * 0.08F, CByte(226)),
                        PanelShellMaterialPaintUtils.Mix(crystalMid, accent, 0.05F + factor * 0.035F, CByte(206)),
                        PanelShellMaterialPaintUtils.Mix(bottom, accent, 0.16F + factor * 0.08F, CByte(214)),
                        accent,
                        PanelShellMaterialPaintUtils.WithAlpha(theme.Divider.Light, CByte(30 + CInt(factor * 24))),
                        PanelShellMaterialPaintUtils.WithAlpha(theme.Overlay.Glow, CByte(72 + CInt(factor * 30))),
                        borderOuter:=PanelShellMaterialPaintUtils.WithAlpha(accent, CByte(86 + CInt(factor * 36))),
                        borderInner:=PanelShellMaterialPaintUtils.WithAlpha(SKColors.White, CByte(86 + CInt(factor * 34))),
                        borderHairline:=Nothing,
                        borderGlow:=Nothing,
                        shadow:=New SKColor(0, 0, 0, CByte(18 + CInt(factor * 16))))

                Case "material.warm-paper"
                    ' Warm-paper pulls all three stops toward this fixed opaque color, with less
                    ' of it toward the bottom (base amounts 0.5, 0.42 and 0.32). Its shadow is
                    ' colored rather than black.
                    Dim paper = New SKColor(255, 244, 220, 255)
                    Return New PanelShellMaterialPalette(
                        PanelShellMaterialPaintUtils.Mix(top, paper, 0.5F + factor * 0.18F, CByte(244)),
                        PanelShellMaterialPaintUtils.Mix(mid, paper, 0.42F + factor * 0.18F, CByte(240)),
                        PanelShellMaterialPaintUtils.Mix(bottom, paper, 0.32F + factor * 0.16F, CByte(238)),
                        accent,
                        PanelShellMaterialPaintUtils.Mix(accent, New SKColor(140, 108, 64), 0.5F, CByte(16)),
                        PanelShellMaterialPaintUtils.WithAlpha(paper, CByte(38 + CInt(factor * 24))),
                        borderOuter:=PanelShellMaterialPaintUtils.Mix(accent, New SKColor(140, 108, 64), 0.55F, CByte(76 + CInt(factor * 28))),
                        borderInner:=New SKColor(255, 250, 235, CByte(58 + CInt(factor * 30))),
                        borderHairline:=Nothing,
                        borderGlow:=Nothing,
                        shadow:=New SKColor(70, 48, 24, CByte(16 + CInt(factor * 14))))

                Case "material.graphite-metal"
                    ' Graphite ignores the theme top and mid: all three stops come from the theme
                    ' bottom darkened 52%, 66% and 78% toward black, so the shell darkens
                    ' downward, and each stop is then tinted slightly with the accent.
                    Dim graphiteTop = PanelShellMaterialPaintUtils.Mix(bottom, SKColors.Black, 0.52F, CByte(246))
                    Dim graphiteMid = PanelShellMaterialPaintUtils.Mix(bottom, SKColors.Black, 0.66F, CByte(246))
                    Dim graphiteBottom = PanelShellMaterialPaintUtils.Mix(bottom, SKColors.Black, 0.78F, CByte(248))
                    Return New PanelShellMaterialPalette(
                        PanelShellMaterialPaintUtils.Mix(graphiteTop, accent, 0.05F + factor * 0.05F, CByte(242)),
                        PanelShellMaterialPaintUtils.Mix(graphiteMid, accent, 0.035F + factor * 0.04F, CByte(242)),
                        PanelShellMaterialPaintUtils.Mix(graphiteBottom, accent, 0.025F + factor * 0.035F, CByte(244)),
                        accent,
                        PanelShellMaterialPaintUtils.WithAlpha(theme.Divider.Light, CByte(14 + CInt(factor * 12))),
                        PanelShellMaterialPaintUtils.WithAlpha(accent, CByte(24 + CInt(factor * 24))),
                        borderOuter:=PanelShellMaterialPaintUtils.WithAlpha(accent, CByte(100 + CInt(factor * 36))),
                        borderInner:=PanelShellMaterialPaintUtils.WithAlpha(SKColors.White, CByte(20 + CInt(factor * 18))),
                        borderHairline:=Nothing,
                        borderGlow:=Nothing,
                        shadow:=New SKColor(0, 0, 0, CByte(42 + CInt(factor * 24))))

                Case Else
                    ' Unmatched ids keep the theme's top, mid and bottom unchanged and take the
                    ' line and outer border from the header inner rim.
                    Return New PanelShellMaterialPalette(
                        top,
                        mid,
                        bottom,
                        accent,
                        PanelShellMaterialPaintUtils.WithAlpha(theme.Header.InnerRim, 42),
                        PanelShellMaterialPaintUtils.WithAlpha(theme.Overlay.Glow, 64),
                        borderOuter:=PanelShellMaterialPaintUtils.WithAlpha(theme.Header.InnerRim, CByte(74 + CInt(factor * 32))),
                        borderInner:=PanelShellMaterialPaintUtils.WithAlpha(SKColors.White, CByte(52 + CInt(factor * 26))),
                        borderHairline:=Nothing,
                        borderGlow:=Nothing,
                        shadow:=New SKColor(0, 0, 0, CByte(20 + CInt(factor * 16))))
            End Select
        End Function

        ''' <summary>
        ''' A fixed palette used when there is no shell theme. The hairline and border glow are
        ''' passed as Nothing, so the constructor copies them from line and glow.
        ''' </summary>
        Private Shared Function CreateFallback() As PanelShellMaterialPalette
            Return New PanelShellMaterialPalette(
                New SKColor(238, 244, 249, 245),
                New SKColor(225, 234, 242, 244),
                New SKColor(211, 223, 234, 242),
                New SKColor(86, 155, 226, 255),
                New SKColor(255, 255, 255, 32),
                New SKColor(255, 255, 255, 70),
                New SKColor(86, 155, 226, 96),
                New SKColor(255, 255, 255, 72),
                Nothing,
                Nothing,
                New SKColor(0, 0, 0, 28))
        End Function
    End Class

    '''<summary>
    ''' Internal architectural component marking the panel shell contract.
    '''</summary>
    Friend NotInheritable Class DRAVOLIOPanelShellContract
        Implements JalriRex.Architecture.IMASArchitecturalComponent

        ''' <summary>
        ''' With no Shared members and a private constructor, the type is never instantiated; it
        ''' matters only through the interface it implements.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class

#End Region

End Namespace
