' Produces the visual style for a media view. A media theme on the context is used as is.
' Otherwise brand, surface, border, shadow and text colours start from the ZenleNor.Values
' defaults, and each group is replaced whole by the context's brand, surface or text theme when
' that theme is present. Four region themes, a control theme and a text theme are then derived by
' blending those colours with ColorMath and clamping through
' ThemeColorStyling.ConstrainPerceptual, and are packed into a DRAVOLIOMediaVisualStyle.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.Theming

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOMediaVisualStyleResolver

        Private Sub New()
        End Sub

        Friend Shared Function Resolve(ByVal ctx As JalriRexContext, ByVal dpi As Single) As DRAVOLIOMediaVisualStyle

            ' A supplied media theme short-circuits everything below, so the brand, surface and
            ' text themes on the same context are not consulted.
            If ctx IsNot Nothing AndAlso ctx.MediaTheme IsNot Nothing Then
                Dim theme As IMASMediaTheme = ctx.MediaTheme
                Return New DRAVOLIOMediaVisualStyle(theme.Shell, theme.Toolbar, theme.Stage, theme.Footer, theme.Control, theme.Text)
            End If

            ' Defaults used when the context is Nothing or lacks the matching theme.
            Dim brandPrimary As SKColor = ZenleNor.Values.Color.Accent.Accent2
            Dim brandPrimarySoft As SKColor = ZenleNor.Values.Color.Interaction.HoverSoftFill
            Dim brandHighlight As SKColor = ZenleNor.Values.Color.Background.Type.Default.ColdLight1
            Dim brandSilver As SKColor = ZenleNor.Values.Color.Background.Type.Default.ColdAccent
            Dim surfaceTop As SKColor = ZenleNor.Values.Color.Surfaces.Type.Default.SurfaceTop
            Dim surfaceMid As SKColor = ZenleNor.Values.Color.Surfaces.Type.Default.SurfaceMid
            Dim surfaceBot As SKColor = ZenleNor.Values.Color.Surfaces.Type.Default.SurfaceBot
            Dim materialWash As SKColor = ZenleNor.Values.Color.Background.Type.Default.WashBase
            Dim coldTint As SKColor = ZenleNor.Values.Color.Background.Type.Default.ColdTint
            Dim borderOuter As SKColor = ZenleNor.Values.Color.Borders.BorderOuter
            Dim borderInner As SKColor = ZenleNor.Values.Color.Borders.BorderInner_Secondary
            Dim shadowBase As SKColor = ZenleNor.Values.Color.Core.ShadowBase
            Dim primaryText As SKColor = ZenleNor.Values.Color.Text.Primary
            Dim mutedText As SKColor = ZenleNor.Values.Color.Text.Muted
            ' The default disabled colour is the muted text passed through WithAlpha with 150; a
            ' text theme replaces it with its own disabled colour rather than deriving it.
            Dim disabledText As SKColor = ZenleNor.Values.ColorMath.WithAlpha(mutedText, 150.0F)

            ' Overrides are applied per group, not per colour: a surface theme replaces all eight
            ' surface, border and shadow values together.
            If ctx IsNot Nothing Then
                If ctx.BrandTheme IsNot Nothing Then
                    brandPrimary = ctx.BrandTheme.BrandPrimary
                    brandPrimarySoft = ctx.BrandTheme.BrandPrimarySoft
                    brandHighlight = ctx.BrandTheme.BrandHighlight
                    brandSilver = ctx.BrandTheme.BrandSilver
                End If

                If ctx.SurfaceTheme IsNot Nothing Then
                    surfaceTop = ctx.SurfaceTheme.SurfaceTop
                    surfaceMid = ctx.SurfaceTheme.SurfaceMid
                    surfaceBot = ctx.SurfaceTheme.SurfaceBot
                    materialWash = ctx.SurfaceTheme.MaterialWash
                    coldTint = ctx.SurfaceTheme.BackgroundColdTint
                    borderOuter = ctx.SurfaceTheme.BorderOuter
                    borderInner = ctx.SurfaceTheme.BorderInner
                    shadowBase = ctx.SurfaceTheme.ShadowBase
                End If

                If ctx.TextColorTheme IsNot Nothing Then
                    primaryText = ctx.TextColorTheme.PrimaryText
                    mutedText = ctx.TextColorTheme.MutedText
                    disabledText = ctx.TextColorTheme.DisabledText
                End If
            End If

            ' Each region theme follows the same eight-argument recipe. First come three surface
            ' tones, blended from the top, mid and bottom surfaces and held in descending
            ' lightness bands (for the shell 0.91 to 0.98, 0.86 to 0.95 and 0.82 to 0.92). Then a
            ' borderOuter blend passed through LimitLine, two tones from borderInner and
            ' materialWash passed through LimitLift, the shadow colour, and brandPrimary.
            Dim shell As New ZenleNor.Theming.DRAVOLIOMediaRegionTheme(
            LimitSurface(ZenleNor.Values.ColorMath.TowardPerceptualLch(ZenleNor.Values.ColorMath.Mix(surfaceTop, brandSilver, 0.16F), coldTint, 0.08F), 0.91F, 0.98F),
            LimitSurface(ZenleNor.Values.ColorMath.TowardPerceptualLch(ZenleNor.Values.ColorMath.Mix(surfaceMid, brandSilver, 0.12F), materialWash, 0.08F), 0.86F, 0.95F),
            LimitSurface(ZenleNor.Values.ColorMath.TowardPerceptualLch(ZenleNor.Values.ColorMath.Mix(surfaceBot, brandPrimarySoft, 0.055F), brandSilver, 0.06F), 0.82F, 0.92F),
            ZenleNor.Values.ColorMath.WithAlpha(LimitLine(ZenleNor.Values.ColorMath.Mix(borderOuter, brandSilver, 0.16F)), 112.0F),
            ZenleNor.Values.ColorMath.WithAlpha(LimitLift(ZenleNor.Values.ColorMath.Mix(borderInner, brandHighlight, 0.1F)), 64.0F),
            ZenleNor.Values.ColorMath.WithAlpha(LimitLift(ZenleNor.Values.ColorMath.Mix(materialWash, brandHighlight, 0.1F)), 44.0F),
            ZenleNor.Values.ColorMath.WithAlpha(shadowBase, 46.0F),
            brandPrimary)

            ' The toolbar uses lighter surface bands (0.93 to 0.985 at the top), and its outer
            ' border is tinted toward brandPrimary instead of brandSilver.
            Dim toolbar As New ZenleNor.Theming.DRAVOLIOMediaRegionTheme(
                LimitSurface(ZenleNor.Values.ColorMath.TowardPerceptualLch(ZenleNor.Values.ColorMath.Mix(surfaceTop, brandHighlight, 0.12F), brandSilver, 0.08F), 0.93F, 0.985F),
                LimitSurface(ZenleNor.Values.ColorMath.TowardPerceptualLch(ZenleNor.Values.ColorMath.Mix(surfaceMid, brandSilver, 0.22F), materialWash, 0.06F), 0.89F, 0.955F),
                LimitSurface(ZenleNor.Values.ColorMath.TowardPerceptualLch(ZenleNor.Values.ColorMath.Mix(surfaceBot, brandPrimarySoft, 0.055F), brandSilver, 0.06F), 0.85F, 0.93F),
                ZenleNor.Values.ColorMath.WithAlpha(LimitLine(ZenleNor.Values.ColorMath.Mix(borderOuter, brandPrimary, 0.08F)), 72.0F),
                ZenleNor.Values.ColorMath.WithAlpha(LimitLift(ZenleNor.Values.ColorMath.Mix(borderInner, brandHighlight, 0.08F)), 64.0F),
                ZenleNor.Values.ColorMath.WithAlpha(LimitLift(ZenleNor.Values.ColorMath.Mix(materialWash, brandHighlight, 0.14F)), 58.0F),
                ZenleNor.Values.ColorMath.WithAlpha(shadowBase, 34.0F),
                brandPrimary)

            ' The stage pulls its top surface a larger 0.32 toward coldTint and gives its lines
            ' and shadow lower alphas (58, 38, 34, 32) than the shell.
            Dim stage As New ZenleNor.Theming.DRAVOLIOMediaRegionTheme(
                LimitSurface(ZenleNor.Values.ColorMath.TowardPerceptualLch(ZenleNor.Values.ColorMath.Mix(surfaceTop, coldTint, 0.32F), brandSilver, 0.06F), 0.88F, 0.955F),
                LimitSurface(ZenleNor.Values.ColorMath.TowardPerceptualLch(ZenleNor.Values.ColorMath.Mix(surfaceMid, brandSilver, 0.14F), coldTint, 0.12F), 0.83F, 0.925F),
                LimitSurface(ZenleNor.Values.ColorMath.TowardPerceptualLch(ZenleNor.Values.ColorMath.Mix(surfaceBot, brandSilver, 0.18F), brandPrimarySoft, 0.04F), 0.78F, 0.89F),
                ZenleNor.Values.ColorMath.WithAlpha(LimitLine(ZenleNor.Values.ColorMath.Mix(borderOuter, brandSilver, 0.14F)), 58.0F),
                ZenleNor.Values.ColorMath.WithAlpha(LimitLift(ZenleNor.Values.ColorMath.Mix(borderInner, surfaceTop, 0.08F)), 38.0F),
                ZenleNor.Values.ColorMath.WithAlpha(LimitLift(ZenleNor.Values.ColorMath.Mix(materialWash, surfaceTop, 0.16F)), 34.0F),
                ZenleNor.Values.ColorMath.WithAlpha(shadowBase, 32.0F),
                brandPrimary)

            ' The footer builds its tones from mid and bottom surfaces only, and its bands, from
            ' 0.86 to 0.94 down to 0.76 to 0.86, sit lowest of the four regions.
            Dim footer As New ZenleNor.Theming.DRAVOLIOMediaRegionTheme(
                LimitSurface(ZenleNor.Values.ColorMath.TowardPerceptualLch(ZenleNor.Values.ColorMath.Mix(surfaceMid, brandSilver, 0.18F), coldTint, 0.08F), 0.86F, 0.94F),
                LimitSurface(ZenleNor.Values.ColorMath.TowardPerceptualLch(ZenleNor.Values.ColorMath.Mix(surfaceBot, brandSilver, 0.16F), materialWash, 0.06F), 0.82F, 0.91F),
                LimitSurface(ZenleNor.Values.ColorMath.TowardPerceptualLch(ZenleNor.Values.ColorMath.Mix(surfaceBot, brandSilver, 0.1F), brandPrimarySoft, 0.035F), 0.76F, 0.86F),
                ZenleNor.Values.ColorMath.WithAlpha(LimitLine(ZenleNor.Values.ColorMath.Mix(borderOuter, brandSilver, 0.22F)), 88.0F),
                ZenleNor.Values.ColorMath.WithAlpha(LimitLift(ZenleNor.Values.ColorMath.Mix(borderInner, surfaceTop, 0.08F)), 48.0F),
                ZenleNor.Values.ColorMath.WithAlpha(LimitLift(ZenleNor.Values.ColorMath.Mix(materialWash, brandSilver, 0.12F)), 38.0F),
                ZenleNor.Values.ColorMath.WithAlpha(shadowBase, 42.0F),
                brandPrimary)

            ' Only this first control colour is clamped to a lightness band. The second mixes
            ' brandPrimary into surfaceTop unclamped, and the last two are text colours tinted
            ' toward brandPrimary and brandSilver.
            Dim controlSurface As SKColor = LimitSurface(ZenleNor.Values.ColorMath.Mix(surfaceMid, brandPrimarySoft, 0.055F), 0.86F, 0.955F)
            Dim control As New ZenleNor.Theming.DRAVOLIOMediaControlTheme(
                ZenleNor.Values.ColorMath.WithAlpha(controlSurface, 72.0F),
                ZenleNor.Values.ColorMath.WithAlpha(ZenleNor.Values.ColorMath.Mix(surfaceTop, brandPrimary, 0.16F), 132.0F),
                ZenleNor.Values.ColorMath.WithAlpha(LimitLine(ZenleNor.Values.ColorMath.Mix(borderOuter, brandPrimary, 0.12F)), 82.0F),
                ZenleNor.Values.ColorMath.Mix(primaryText, brandPrimary, 0.14F),
                ZenleNor.Values.ColorMath.Mix(mutedText, brandSilver, 0.12F))
            ' Text colours: primary, then primary mixed 0.18 toward brandSilver, then muted and
            ' disabled as resolved above.
            Dim text As New ZenleNor.Theming.DRAVOLIOMediaTextTheme(
                primaryText,
                ZenleNor.Values.ColorMath.Mix(primaryText, brandSilver, 0.18F),
                mutedText,
                disabledText)

            Return New DRAVOLIOMediaVisualStyle(shell, toolbar, stage, footer, control, text)

        End Function

        ''' <summary>
        ''' Passes the caller's lightness band plus the fixed values 0.01 and 0.034 in the last two
        ''' positions, so every surface tone shares those.
        ''' </summary>
        Private Shared Function LimitSurface(ByVal c As SKColor, ByVal minLightness As Single, ByVal maxLightness As Single) As SKColor

            Return ZenleNor.Theming.ThemeColorStyling.ConstrainPerceptual(c, minLightness, maxLightness, 0.01F, 0.034F)

        End Function

        ''' <summary>
        ''' Same call shape as LimitSurface, with a fixed band of 0.62 to 0.82 in the lightness
        ''' positions, below every surface band; used for the outer border blends.
        ''' </summary>
        Private Shared Function LimitLine(ByVal c As SKColor) As SKColor

            Return ZenleNor.Theming.ThemeColorStyling.ConstrainPerceptual(c, 0.62F, 0.82F, 0.012F, 0.036F)

        End Function

        ''' <summary>
        ''' Same call shape, with a band of 0.9 to 0.985; used for the inner border and wash tones
        ''' before WithAlpha sets their alpha.
        ''' </summary>
        Private Shared Function LimitLift(ByVal c As SKColor) As SKColor

            Return ZenleNor.Theming.ThemeColorStyling.ConstrainPerceptual(c, 0.9F, 0.985F, 0.006F, 0.026F)

        End Function

    End Class

End Namespace
