' Turns a material id and a surface context into a palette of six colors: three band colors passed
' as top, mid and bottom, then three further colors. With a theme present, Resolve derives the
' colors from the theme's material profile; with no context or no theme, CreateFallback uses fixed
' colors. Both dispatch on the trimmed, lower-cased id and share the six media helpers. Both scale
' weights and alphas by a factor that DRAVOLIOSurfaceMaterialPaintUtils.LevelFactor computes from
' the surface strength level with bounds 0 and 1. Ids matching no case get a plain palette.
Imports System
Imports SkiaSharp

Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialThemeResolver
        ''' <summary>
        ''' Private constructor; the class exposes only shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The native registry stores this as its "*" palette resolver, so it serves every id that
        ''' has no resolver of its own.
        ''' </summary>
        Friend Shared Function Resolve(materialId As String, context As DRAVOLIOSurfaceMaterialContext) As DRAVOLIOSurfaceMaterialPalette
            ' When context is Nothing the fallback uses strength level 3; when only the theme is
            ' missing, the context's own level is used.
            If context Is Nothing OrElse context.SurfaceTheme Is Nothing Then
                Return CreateFallback(materialId, If(context Is Nothing, 3, context.SurfaceStrengthLevel))
            End If

            ' Theme path: every derived color below starts from the theme's material profile and
            ' is then reshaped per material.
            Dim themeProfile As DRAVOLIOSurfaceMaterialThemeProfile = context.SurfaceTheme.Material
            Dim topBase As SKColor = themeProfile.Top
            Dim midBase As SKColor = themeProfile.Mid
            Dim bottomBase As SKColor = themeProfile.Bottom
            Dim accent As SKColor = themeProfile.Accent
            Dim line As SKColor = themeProfile.Line
            Dim glow As SKColor = themeProfile.Glow
            Dim innerRim As SKColor = themeProfile.HeaderInnerRim
            ' This factor drives every strength-dependent weight and alpha below; the ranges
            ' quoted give the results at factor 0 and factor 1. Math.Round on a Double rounds
            ' halves to even, so a .5 product rounds to the even neighbour.
            Dim strengthFactor As Single = DRAVOLIOSurfaceMaterialPaintUtils.LevelFactor(context.SurfaceStrengthLevel, 0.0F, 1.0F)

            ' A Nothing id becomes empty and falls to Case Else; " Surface.Material.Soft-Mist "
            ' matches the first case after trimming and lower-casing.
            Select Case (If(materialId, String.Empty).Trim().ToLowerInvariant())
                ' Each band is a Mix of the theme band with white or black; for example, the top
                ' uses weight 0.22 at factor 0 and 0.34 at factor 1 with alpha 242. Line alpha
                ' runs 42 to 70 and glow alpha 60 to 96.
                Case "surface.material.soft-mist"
                    Dim topSoft = DRAVOLIOSurfaceMaterialPaintUtils.Mix(topBase, SKColors.White, 0.22F + (strengthFactor * 0.12F), CType(242, Byte))
                    Dim midSoft = DRAVOLIOSurfaceMaterialPaintUtils.Mix(midBase, SKColors.White, 0.1F + (strengthFactor * 0.08F), CType(239, Byte))
                    Dim bottomSoft = DRAVOLIOSurfaceMaterialPaintUtils.Mix(bottomBase, SKColors.Black, 0.03F + (strengthFactor * 0.025F), CType(232, Byte))
                    Return New DRAVOLIOSurfaceMaterialPalette(
                        topSoft,
                        midSoft,
                        bottomSoft,
                        accent,
                        DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(line, CType(42 + CInt(Math.Round(CDbl(strengthFactor * 28.0F))), Byte)),
                        DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(glow, CType(60 + CInt(Math.Round(CDbl(strengthFactor * 36.0F))), Byte)))

                ' Band alphas are 212, 196 and 188; the mid band mixes toward accent, and the
                ' bottom uses a constant weight of 0.18. Line alpha runs 75 to 105 and glow alpha
                ' 95 to 129.
                Case "surface.material.frosted-glass"
                    Dim topFrost = DRAVOLIOSurfaceMaterialPaintUtils.Mix(topBase, SKColors.White, 0.34F + (strengthFactor * 0.08F), CType(212, Byte))
                    Dim midFrost = DRAVOLIOSurfaceMaterialPaintUtils.Mix(midBase, accent, 0.08F + (strengthFactor * 0.05F), CType(196, Byte))
                    Dim bottomFrost = DRAVOLIOSurfaceMaterialPaintUtils.Mix(bottomBase, SKColors.White, 0.18F, CType(188, Byte))
                    Return New DRAVOLIOSurfaceMaterialPalette(
                        topFrost,
                        midFrost,
                        bottomFrost,
                        accent,
                        DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(line, CType(75 + CInt(Math.Round(CDbl(strengthFactor * 30.0F))), Byte)),
                        DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(glow, CType(95 + CInt(Math.Round(CDbl(strengthFactor * 34.0F))), Byte)))

                ' Ignores the theme mid color: the mid band starts from iceBase, a fixed 0.52 mix
                ' of the theme top with white, then mixes toward accent at 0.05 to 0.085. The
                ' bottom mixes toward accent at 0.16 to 0.24.
                Case "surface.material.crystal-ice"
                    Dim iceBase = DRAVOLIOSurfaceMaterialPaintUtils.Mix(topBase, SKColors.White, 0.52F, CType(220, Byte))
                    Dim iceTop = DRAVOLIOSurfaceMaterialPaintUtils.Mix(topBase, SKColors.White, 0.46F + (strengthFactor * 0.08F), CType(226, Byte))
                    Dim iceMid = DRAVOLIOSurfaceMaterialPaintUtils.Mix(iceBase, accent, 0.05F + (strengthFactor * 0.035F), CType(206, Byte))
                    Dim iceBottom = DRAVOLIOSurfaceMaterialPaintUtils.Mix(bottomBase, accent, 0.16F + (strengthFactor * 0.08F), CType(214, Byte))
                    Return New DRAVOLIOSurfaceMaterialPalette(
                        iceTop,
                        iceMid,
                        iceBottom,
                        accent,
                        DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(line, CType(30 + CInt(Math.Round(CDbl(strengthFactor * 24.0F))), Byte)),
                        DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(glow, CType(72 + CInt(Math.Round(CDbl(strengthFactor * 30.0F))), Byte)))

                ' Uses fixed RGB and no theme colors; only the alphas scale, for example top alpha
                ' 222 at factor 0 and 234 at factor 1. The line and glow alphas match the themed
                ' crystal-ice branch.
                Case "surface.material.crystal-ice.native"
                    Dim iceTop = New SKColor(236, 250, 255, CType(222 + CInt(Math.Round(CDbl(strengthFactor * 12.0F))), Byte))
                    Dim iceMid = New SKColor(205, 234, 255, CType(204 + CInt(Math.Round(CDbl(strengthFactor * 8.0F))), Byte))
                    Dim iceBottom = New SKColor(170, 205, 236, CType(210 + CInt(Math.Round(CDbl(strengthFactor * 10.0F))), Byte))
                    Return New DRAVOLIOSurfaceMaterialPalette(iceTop, iceMid, iceBottom, New SKColor(80, 175, 255, 255), New SKColor(255, 255, 255, CType(30 + CInt(Math.Round(CDbl(strengthFactor * 24.0F))), Byte)), New SKColor(180, 230, 255, CType(72 + CInt(Math.Round(CDbl(strengthFactor * 30.0F))), Byte)))

                ' Every band mixes toward a fixed cream sheenBase, with weights 0.5, 0.42 and 0.32
                ' at factor 0 that rise by 0.18, 0.18 and 0.16 at factor 1. The fifth color mixes
                ' accent with a brown at a fixed alpha of 16, and the sixth reuses sheenBase, so
                ' the theme line and glow colors are unused.
                Case "surface.material.warm-paper"
                    Dim sheenBase As New SKColor(255, 244, 220, 255)
                    Dim paperTop = DRAVOLIOSurfaceMaterialPaintUtils.Mix(topBase, sheenBase, 0.5F + (strengthFactor * 0.18F), CType(244, Byte))
                    Dim paperMid = DRAVOLIOSurfaceMaterialPaintUtils.Mix(midBase, sheenBase, 0.42F + (strengthFactor * 0.18F), CType(240, Byte))
                    Dim paperBottom = DRAVOLIOSurfaceMaterialPaintUtils.Mix(bottomBase, sheenBase, 0.32F + (strengthFactor * 0.16F), CType(238, Byte))
                    Return New DRAVOLIOSurfaceMaterialPalette(
                        paperTop,
                        paperMid,
                        paperBottom,
                        accent,
                        DRAVOLIOSurfaceMaterialPaintUtils.Mix(accent, New SKColor(140, 108, 64), 0.5F, CType(16, Byte)),
                        DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(sheenBase, CType(38 + CInt(Math.Round(CDbl(strengthFactor * 24.0F))), Byte)))

                ' All fixed colors; the fifth color's alpha scales from 14 to 22, whereas the
                ' themed and fallback warm-paper branches keep it at 16.
                Case "surface.material.warm-paper.native"
                    Return New DRAVOLIOSurfaceMaterialPalette(New SKColor(255, 251, 240, CType(242 + CInt(Math.Round(CDbl(strengthFactor * 8.0F))), Byte)), New SKColor(249, 241, 223, CType(238 + CInt(Math.Round(CDbl(strengthFactor * 8.0F))), Byte)), New SKColor(239, 225, 202, CType(236 + CInt(Math.Round(CDbl(strengthFactor * 8.0F))), Byte)), New SKColor(166, 116, 48, 255), New SKColor(140, 108, 64, CType(14 + CInt(Math.Round(CDbl(strengthFactor * 8.0F))), Byte)), New SKColor(255, 244, 220, CType(38 + CInt(Math.Round(CDbl(strengthFactor * 24.0F))), Byte)))

                ' All three bands come from the theme bottom color mixed with black at 0.52, 0.66
                ' and 0.78, followed by a small accent mix. The sixth color is the accent itself
                ' at alpha 24 to 48 instead of the theme glow.
                Case "surface.material.graphite-metal"
                    Dim graphiteTop = DRAVOLIOSurfaceMaterialPaintUtils.Mix(bottomBase, SKColors.Black, 0.52F, CType(246, Byte))
                    Dim graphiteMid = DRAVOLIOSurfaceMaterialPaintUtils.Mix(bottomBase, SKColors.Black, 0.66F, CType(246, Byte))
                    Dim graphiteBottom = DRAVOLIOSurfaceMaterialPaintUtils.Mix(bottomBase, SKColors.Black, 0.78F, CType(248, Byte))
                    Return New DRAVOLIOSurfaceMaterialPalette(
                        DRAVOLIOSurfaceMaterialPaintUtils.Mix(graphiteTop, accent, 0.05F + (strengthFactor * 0.05F), CType(242, Byte)),
                        DRAVOLIOSurfaceMaterialPaintUtils.Mix(graphiteMid, accent, 0.035F + (strengthFactor * 0.04F), CType(242, Byte)),
                        DRAVOLIOSurfaceMaterialPaintUtils.Mix(graphiteBottom, accent, 0.025F + (strengthFactor * 0.035F), CType(244, Byte)),
                        accent,
                        DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(line, CType(14 + CInt(Math.Round(CDbl(strengthFactor * 12.0F))), Byte)),
                        DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(accent, CType(24 + CInt(Math.Round(CDbl(strengthFactor * 24.0F))), Byte)))

                ' The media ids pass the raw theme colors and the integer level, not
                ' strengthFactor, to shared helpers that compute the factor again; CreateFallback
                ' calls the same helpers with fixed colors.
                Case "surface.material.media-shell"
                    Return CreateMediaGalleryShellPalette(topBase, midBase, bottomBase, accent, line, context.SurfaceStrengthLevel)

                Case "surface.material.media-toolbar-glass"
                    Return CreateMediaToolbarGlassPalette(topBase, midBase, bottomBase, accent, line, context.SurfaceStrengthLevel)

                Case "surface.material.media-command-rail"
                    Return CreateMediaCommandRailPalette(topBase, midBase, bottomBase, accent, line, glow, context.SurfaceStrengthLevel)

                Case "surface.material.media-chrome"
                    Return CreateMediaGalleryChromePalette(topBase, midBase, bottomBase, accent, line, context.SurfaceStrengthLevel)

                Case "surface.material.media-footer-chrome"
                    Return CreateMediaGalleryFooterChromePalette(topBase, midBase, bottomBase, accent, line, glow, context.SurfaceStrengthLevel)

                Case "surface.material.media-stage"
                    Return CreateMediaGalleryStagePalette(topBase, midBase, bottomBase, accent, line, context.SurfaceStrengthLevel)

                ' Unknown ids keep the theme bands and accent unchanged, with the header inner rim
                ' at alpha 42 and glow at alpha 64; neither depends on strength.
                Case Else
                    Return New DRAVOLIOSurfaceMaterialPalette(topBase, midBase, bottomBase, accent, DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(innerRim, 42), DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(glow, 64))
            End Select
        End Function

        ''' <summary>
        ''' Fixed-color counterpart of Resolve for when no theme is available. In the non-media
        ''' branches, the fifth and sixth alphas follow the same formulas as the themed branches of
        ''' the same id.
        ''' </summary>
        Private Shared Function CreateFallback(materialId As String, surfaceStrengthLevel As Integer) As DRAVOLIOSurfaceMaterialPalette
            Dim strengthFactor As Single = DRAVOLIOSurfaceMaterialPaintUtils.LevelFactor(surfaceStrengthLevel, 0.0F, 1.0F)

            Select Case (If(materialId, String.Empty).Trim().ToLowerInvariant())
                Case "surface.material.soft-mist"
                    Return New DRAVOLIOSurfaceMaterialPalette(New SKColor(246, 251, 255, 242), New SKColor(232, 241, 249, 239), New SKColor(218, 230, 241, 232), New SKColor(86, 155, 226, 255), New SKColor(255, 255, 255, CType(42 + CInt(Math.Round(CDbl(strengthFactor * 28.0F))), Byte)), New SKColor(255, 255, 255, CType(60 + CInt(Math.Round(CDbl(strengthFactor * 36.0F))), Byte)))

                Case "surface.material.frosted-glass"
                    Return New DRAVOLIOSurfaceMaterialPalette(New SKColor(252, 255, 255, 214), New SKColor(220, 238, 248, 198), New SKColor(205, 224, 238, 188), New SKColor(76, 170, 235, 255), New SKColor(255, 255, 255, CType(75 + CInt(Math.Round(CDbl(strengthFactor * 30.0F))), Byte)), New SKColor(255, 255, 255, CType(95 + CInt(Math.Round(CDbl(strengthFactor * 34.0F))), Byte)))

                ' Both crystal-ice ids share one palette here, whereas Resolve gives the native id
                ' its own branch; the two warm-paper ids below are handled the same way.
                Case "surface.material.crystal-ice", "surface.material.crystal-ice.native"
                    Return New DRAVOLIOSurfaceMaterialPalette(
                        New SKColor(232, 248, 255, 226),
                        New SKColor(198, 230, 255, 206),
                        New SKColor(166, 205, 239, 214),
                        New SKColor(80, 175, 255, 255),
                        New SKColor(255, 255, 255, CType(30 + CInt(Math.Round(CDbl(strengthFactor * 24.0F))), Byte)),
                        New SKColor(180, 230, 255, CType(72 + CInt(Math.Round(CDbl(strengthFactor * 30.0F))), Byte)))

                Case "surface.material.warm-paper", "surface.material.warm-paper.native"
                    Return New DRAVOLIOSurfaceMaterialPalette(
                        New SKColor(255, 250, 238, 244),
                        New SKColor(248, 241, 224, 240),
                        New SKColor(239, 226, 204, 238),
                        New SKColor(166, 116, 48, 255),
                        New SKColor(140, 108, 64, 16),
                        New SKColor(255, 244, 220, CType(38 + CInt(Math.Round(CDbl(strengthFactor * 24.0F))), Byte)))

                ' The sixth color reuses this fallback's accent RGB, just as the themed graphite
                ' branch uses the theme accent.
                Case "surface.material.graphite-metal"
                    Return New DRAVOLIOSurfaceMaterialPalette(
                        New SKColor(64, 72, 84, 246),
                        New SKColor(42, 48, 58, 246),
                        New SKColor(24, 28, 36, 248),
                        New SKColor(118, 170, 230, 255),
                        New SKColor(255, 255, 255, CType(14 + CInt(Math.Round(CDbl(strengthFactor * 12.0F))), Byte)),
                        New SKColor(118, 170, 230, CType(24 + CInt(Math.Round(CDbl(strengthFactor * 24.0F))), Byte)))

                ' Fixed base colors go through the same helpers as on the theme path, so the
                ' fallback media palettes keep the helpers' strength scaling.
                Case "surface.material.media-shell"
                    Return CreateMediaGalleryShellPalette(
                        New SKColor(239, 246, 255, 255),
                        New SKColor(226, 236, 250, 255),
                        New SKColor(210, 223, 240, 255),
                        New SKColor(94, 132, 226, 255),
                        New SKColor(92, 106, 132, 255),
                        surfaceStrengthLevel)

                Case "surface.material.media-toolbar-glass"
                    Return CreateMediaToolbarGlassPalette(
                        New SKColor(248, 252, 255, 255),
                        New SKColor(235, 244, 252, 255),
                        New SKColor(224, 236, 248, 255),
                        New SKColor(94, 132, 226, 255),
                        New SKColor(86, 102, 130, 255),
                        surfaceStrengthLevel)

                Case "surface.material.media-command-rail"
                    Return CreateMediaCommandRailPalette(
                        New SKColor(235, 243, 252, 255),
                        New SKColor(220, 232, 245, 255),
                        New SKColor(203, 218, 235, 255),
                        New SKColor(94, 132, 226, 255),
                        New SKColor(76, 92, 118, 255),
                        New SKColor(255, 255, 255, 255),
                        surfaceStrengthLevel)

                Case "surface.material.media-chrome"
                    Return CreateMediaGalleryChromePalette(
                        New SKColor(247, 250, 254, 255),
                        New SKColor(234, 242, 250, 255),
                        New SKColor(219, 231, 243, 255),
                        New SKColor(94, 132, 226, 255),
                        New SKColor(86, 102, 130, 255),
                        surfaceStrengthLevel)

                Case "surface.material.media-footer-chrome"
                    Return CreateMediaGalleryFooterChromePalette(
                        New SKColor(226, 236, 246, 255),
                        New SKColor(213, 225, 238, 255),
                        New SKColor(200, 214, 229, 255),
                        New SKColor(94, 132, 226, 255),
                        New SKColor(82, 96, 122, 255),
                        New SKColor(255, 255, 255, 255),
                        surfaceStrengthLevel)

                Case "surface.material.media-stage"
                    Return CreateMediaGalleryStagePalette(
                        New SKColor(222, 232, 246, 255),
                        New SKColor(204, 217, 235, 255),
                        New SKColor(186, 202, 224, 255),
                        New SKColor(94, 132, 226, 255),
                        New SKColor(82, 96, 122, 255),
                        surfaceStrengthLevel)

                ' Unknown ids get a fixed palette whose alphas, 32 and 70 for the last two colors,
                ' do not depend on the strength level.
                Case Else
                    Return New DRAVOLIOSurfaceMaterialPalette(New SKColor(238, 244, 249, 245), New SKColor(225, 234, 242, 244), New SKColor(211, 223, 234, 242), New SKColor(86, 155, 226, 255), New SKColor(255, 255, 255, 32), New SKColor(255, 255, 255, 70))
            End Select
        End Function

        ''' <summary>
        ''' Each band is a two-step Mix: first toward a fixed shell color at a constant weight (0.7,
        ''' 0.64, 0.62), then toward accent at a small strength-scaled weight, for example top 0.016
        ''' at factor 0 and 0.024 at factor 1. Line alpha runs 84 to 106; the sixth color mixes
        ''' white with accent at 0.045 and has alpha 78 to 98.
        ''' </summary>
        Private Shared Function CreateMediaGalleryShellPalette(topBase As SKColor, midBase As SKColor, bottomBase As SKColor, accent As SKColor, line As SKColor, surfaceStrengthLevel As Integer) As DRAVOLIOSurfaceMaterialPalette
            Dim strengthFactor As Single = DRAVOLIOSurfaceMaterialPaintUtils.LevelFactor(surfaceStrengthLevel, 0.0F, 1.0F)
            Dim shellTop As New SKColor(246, 249, 253, 255)
            Dim shellMid As New SKColor(233, 239, 247, 255)
            Dim shellBottom As New SKColor(220, 229, 239, 255)
            Return New DRAVOLIOSurfaceMaterialPalette(
                DRAVOLIOSurfaceMaterialPaintUtils.Mix(DRAVOLIOSurfaceMaterialPaintUtils.Mix(topBase, shellTop, 0.7F, CType(255, Byte)), accent, 0.016F + (strengthFactor * 0.008F), CType(255, Byte)),
                DRAVOLIOSurfaceMaterialPaintUtils.Mix(DRAVOLIOSurfaceMaterialPaintUtils.Mix(midBase, shellMid, 0.64F, CType(255, Byte)), accent, 0.02F + (strengthFactor * 0.01F), CType(255, Byte)),
                DRAVOLIOSurfaceMaterialPaintUtils.Mix(DRAVOLIOSurfaceMaterialPaintUtils.Mix(bottomBase, shellBottom, 0.62F, CType(255, Byte)), accent, 0.024F + (strengthFactor * 0.012F), CType(255, Byte)),
                accent,
                DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(DRAVOLIOSurfaceMaterialPaintUtils.Mix(line, New SKColor(82, 98, 124, 255), 0.6F, CType(255, Byte)), CType(84 + CInt(Math.Round(CDbl(strengthFactor * 22.0F))), Byte)),
                DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(DRAVOLIOSurfaceMaterialPaintUtils.Mix(SKColors.White, accent, 0.045F, CType(255, Byte)), CType(78 + CInt(Math.Round(CDbl(strengthFactor * 20.0F))), Byte)))
        End Function

        ''' <summary>
        ''' Same two-step shape as the shell helper, but all three bands and both Mix steps use the
        ''' single toolbarAlpha of 236. Line alpha runs 34 to 44 and the sixth color's alpha 28 to
        ''' 36.
        ''' </summary>
        Private Shared Function CreateMediaToolbarGlassPalette(topBase As SKColor, midBase As SKColor, bottomBase As SKColor, accent As SKColor, line As SKColor, surfaceStrengthLevel As Integer) As DRAVOLIOSurfaceMaterialPalette
            Dim strengthFactor As Single = DRAVOLIOSurfaceMaterialPaintUtils.LevelFactor(surfaceStrengthLevel, 0.0F, 1.0F)
            Const toolbarAlpha As Byte = 236
            Dim toolbarTop As New SKColor(232, 240, 249, 255)
            Dim toolbarMid As New SKColor(222, 233, 245, 255)
            Dim toolbarBottom As New SKColor(213, 226, 240, 255)
            Return New DRAVOLIOSurfaceMaterialPalette(
                DRAVOLIOSurfaceMaterialPaintUtils.Mix(DRAVOLIOSurfaceMaterialPaintUtils.Mix(topBase, toolbarTop, 0.58F, toolbarAlpha), accent, 0.012F + (strengthFactor * 0.004F), toolbarAlpha),
                DRAVOLIOSurfaceMaterialPaintUtils.Mix(DRAVOLIOSurfaceMaterialPaintUtils.Mix(midBase, toolbarMid, 0.54F, toolbarAlpha), accent, 0.016F + (strengthFactor * 0.006F), toolbarAlpha),
                DRAVOLIOSurfaceMaterialPaintUtils.Mix(DRAVOLIOSurfaceMaterialPaintUtils.Mix(bottomBase, toolbarBottom, 0.52F, toolbarAlpha), accent, 0.018F + (strengthFactor * 0.006F), toolbarAlpha),
                accent,
                DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(DRAVOLIOSurfaceMaterialPaintUtils.Mix(line, New SKColor(76, 92, 118, 255), 0.58F, CType(255, Byte)), CType(34 + CInt(Math.Round(CDbl(strengthFactor * 10.0F))), Byte)),
                DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(DRAVOLIOSurfaceMaterialPaintUtils.Mix(SKColors.White, accent, 0.035F, CType(255, Byte)), CType(28 + CInt(Math.Round(CDbl(strengthFactor * 8.0F))), Byte)))
        End Function

        Private Shared Function CreateMediaCommandRailPalette(topBase As SKColor, midBase As SKColor, bottomBase As SKColor, accent As SKColor, line As SKColor, glow As SKColor, surfaceStrengthLevel As Integer) As DRAVOLIOSurfaceMaterialPalette
            Dim strengthFactor As Single = DRAVOLIOSurfaceMaterialPaintUtils.LevelFactor(surfaceStrengthLevel, 0.0F, 1.0F)
            ' Each rail band gets its own strength-scaled alpha, used in both of its Mix steps:
            ' top 186 to 200, mid 170 to 186, bottom 180 to 194.
            Dim railTopAlpha As Byte = CType(186 + CInt(Math.Round(CDbl(strengthFactor * 14.0F))), Byte)
            Dim railMidAlpha As Byte = CType(170 + CInt(Math.Round(CDbl(strengthFactor * 16.0F))), Byte)
            Dim railBottomAlpha As Byte = CType(180 + CInt(Math.Round(CDbl(strengthFactor * 14.0F))), Byte)
            ' The first step mixes toward theme-supplied colors rather than fixed ones: top toward
            ' glow, mid toward the theme top, and bottom toward line, before the accent step.
            Dim railTop = DRAVOLIOSurfaceMaterialPaintUtils.Mix(DRAVOLIOSurfaceMaterialPaintUtils.Mix(topBase, glow, 0.34F + (strengthFactor * 0.06F), railTopAlpha), accent, 0.01F + (strengthFactor * 0.006F), railTopAlpha)
            Dim railMid = DRAVOLIOSurfaceMaterialPaintUtils.Mix(DRAVOLIOSurfaceMaterialPaintUtils.Mix(midBase, topBase, 0.26F + (strengthFactor * 0.05F), railMidAlpha), accent, 0.014F + (strengthFactor * 0.008F), railMidAlpha)
            Dim railBottom = DRAVOLIOSurfaceMaterialPaintUtils.Mix(DRAVOLIOSurfaceMaterialPaintUtils.Mix(bottomBase, line, 0.035F + (strengthFactor * 0.015F), railBottomAlpha), accent, 0.018F + (strengthFactor * 0.01F), railBottomAlpha)
            ' The only helper that lowers the accent's own alpha (34 to 52); the fifth and sixth
            ' colors mix line and glow toward accent at strength-scaled weights.
            Return New DRAVOLIOSurfaceMaterialPalette(
                railTop,
                railMid,
                railBottom,
                DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(accent, CType(34 + CInt(Math.Round(CDbl(strengthFactor * 18.0F))), Byte)),
                DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(DRAVOLIOSurfaceMaterialPaintUtils.Mix(line, accent, 0.1F + (strengthFactor * 0.04F), CType(255, Byte)), CType(26 + CInt(Math.Round(CDbl(strengthFactor * 12.0F))), Byte)),
                DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(DRAVOLIOSurfaceMaterialPaintUtils.Mix(glow, accent, 0.05F + (strengthFactor * 0.03F), CType(255, Byte)), CType(46 + CInt(Math.Round(CDbl(strengthFactor * 16.0F))), Byte)))
        End Function

        ''' <summary>
        ''' Fixed chrome colors are weighted 0.78, 0.7 and 0.66. The sixth color, white mixed with
        ''' accent at 0.075, has the highest alpha of the media helpers, 104 to 128. Line alpha runs
        ''' 82 to 106.
        ''' </summary>
        Private Shared Function CreateMediaGalleryChromePalette(topBase As SKColor, midBase As SKColor, bottomBase As SKColor, accent As SKColor, line As SKColor, surfaceStrengthLevel As Integer) As DRAVOLIOSurfaceMaterialPalette
            Dim strengthFactor As Single = DRAVOLIOSurfaceMaterialPaintUtils.LevelFactor(surfaceStrengthLevel, 0.0F, 1.0F)
            Dim topChrome As New SKColor(251, 253, 255, 255)
            Dim midChrome As New SKColor(237, 244, 251, 255)
            Dim bottomChrome As New SKColor(224, 234, 245, 255)
            Return New DRAVOLIOSurfaceMaterialPalette(
                DRAVOLIOSurfaceMaterialPaintUtils.Mix(DRAVOLIOSurfaceMaterialPaintUtils.Mix(topBase, topChrome, 0.78F, CType(255, Byte)), accent, 0.016F + (strengthFactor * 0.008F), CType(255, Byte)),
                DRAVOLIOSurfaceMaterialPaintUtils.Mix(DRAVOLIOSurfaceMaterialPaintUtils.Mix(midBase, midChrome, 0.7F, CType(255, Byte)), accent, 0.024F + (strengthFactor * 0.01F), CType(255, Byte)),
                DRAVOLIOSurfaceMaterialPaintUtils.Mix(DRAVOLIOSurfaceMaterialPaintUtils.Mix(bottomBase, bottomChrome, 0.66F, CType(255, Byte)), accent, 0.03F + (strengthFactor * 0.012F), CType(255, Byte)),
                accent,
                DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(DRAVOLIOSurfaceMaterialPaintUtils.Mix(line, New SKColor(88, 106, 132, 255), 0.56F, CType(255, Byte)), CType(82 + CInt(Math.Round(CDbl(strengthFactor * 24.0F))), Byte)),
                DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(DRAVOLIOSurfaceMaterialPaintUtils.Mix(SKColors.White, accent, 0.075F, CType(255, Byte)), CType(104 + CInt(Math.Round(CDbl(strengthFactor * 24.0F))), Byte)))
        End Function

        Private Shared Function CreateMediaGalleryFooterChromePalette(topBase As SKColor, midBase As SKColor, bottomBase As SKColor, accent As SKColor, line As SKColor, glow As SKColor, surfaceStrengthLevel As Integer) As DRAVOLIOSurfaceMaterialPalette
            Dim strengthFactor As Single = DRAVOLIOSurfaceMaterialPaintUtils.LevelFactor(surfaceStrengthLevel, 0.0F, 1.0F)
            Dim footerTop As New SKColor(219, 229, 240, 255)
            Dim footerMid As New SKColor(205, 218, 233, 255)
            Dim footerBottom As New SKColor(190, 206, 224, 255)
            ' footerRim, line mixed toward accent at 0.24 to 0.32, feeds only the bottom band's
            ' second step, with weight 0.12 at factor 0 and 0.165 at factor 1.
            Dim footerRim As SKColor = DRAVOLIOSurfaceMaterialPaintUtils.Mix(line, accent, 0.24F + (strengthFactor * 0.08F), CType(255, Byte))
            ' Top and mid take larger accent weights than the other media helpers (0.055 to 0.073
            ' and 0.07 to 0.092), and the fixed footer colors get lower weights (0.36, 0.4, 0.46)
            ' than the fixed colors in the shell, toolbar, chrome and stage helpers.
            Dim footerBodyTop As SKColor = DRAVOLIOSurfaceMaterialPaintUtils.Mix(DRAVOLIOSurfaceMaterialPaintUtils.Mix(topBase, footerTop, 0.36F, CType(255, Byte)), accent, 0.055F + (strengthFactor * 0.018F), CType(255, Byte))
            Dim footerBodyMid As SKColor = DRAVOLIOSurfaceMaterialPaintUtils.Mix(DRAVOLIOSurfaceMaterialPaintUtils.Mix(midBase, footerMid, 0.4F, CType(255, Byte)), accent, 0.07F + (strengthFactor * 0.022F), CType(255, Byte))
            Dim footerBodyBottom As SKColor = DRAVOLIOSurfaceMaterialPaintUtils.Mix(DRAVOLIOSurfaceMaterialPaintUtils.Mix(bottomBase, footerBottom, 0.46F, CType(255, Byte)), footerRim, 0.12F + (strengthFactor * 0.045F), CType(255, Byte))

            ' Line is mixed toward accent at 0.24 to 0.34 with alpha 52 to 70; glow is mixed
            ' toward accent at 0.1 to 0.15 with alpha 34 to 48.
            Return New DRAVOLIOSurfaceMaterialPalette(
                footerBodyTop,
                footerBodyMid,
                footerBodyBottom,
                accent,
                DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(DRAVOLIOSurfaceMaterialPaintUtils.Mix(line, accent, 0.24F + (strengthFactor * 0.1F), CType(255, Byte)), CType(52 + CInt(Math.Round(CDbl(strengthFactor * 18.0F))), Byte)),
                DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(DRAVOLIOSurfaceMaterialPaintUtils.Mix(glow, accent, 0.1F + (strengthFactor * 0.05F), CType(255, Byte)), CType(34 + CInt(Math.Round(CDbl(strengthFactor * 14.0F))), Byte)))
        End Function

        ''' <summary>
        ''' The fixed-color weight rises from top to bottom (0.66, 0.68, 0.7), while the shell and
        ''' chrome helpers lower it from top to bottom. Line alpha runs 42 to 56 and the sixth
        ''' color's alpha 30 to 40.
        ''' </summary>
        Private Shared Function CreateMediaGalleryStagePalette(topBase As SKColor, midBase As SKColor, bottomBase As SKColor, accent As SKColor, line As SKColor, surfaceStrengthLevel As Integer) As DRAVOLIOSurfaceMaterialPalette
            Dim strengthFactor As Single = DRAVOLIOSurfaceMaterialPaintUtils.LevelFactor(surfaceStrengthLevel, 0.0F, 1.0F)
            Dim stageTop As New SKColor(220, 231, 244, 255)
            Dim stageMid As New SKColor(206, 219, 235, 255)
            Dim stageBottom As New SKColor(192, 207, 225, 255)
            Return New DRAVOLIOSurfaceMaterialPalette(
                DRAVOLIOSurfaceMaterialPaintUtils.Mix(DRAVOLIOSurfaceMaterialPaintUtils.Mix(topBase, stageTop, 0.66F, CType(255, Byte)), accent, 0.016F + (strengthFactor * 0.008F), CType(255, Byte)),
                DRAVOLIOSurfaceMaterialPaintUtils.Mix(DRAVOLIOSurfaceMaterialPaintUtils.Mix(midBase, stageMid, 0.68F, CType(255, Byte)), accent, 0.022F + (strengthFactor * 0.01F), CType(255, Byte)),
                DRAVOLIOSurfaceMaterialPaintUtils.Mix(DRAVOLIOSurfaceMaterialPaintUtils.Mix(bottomBase, stageBottom, 0.7F, CType(255, Byte)), accent, 0.026F + (strengthFactor * 0.012F), CType(255, Byte)),
                accent,
                DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(DRAVOLIOSurfaceMaterialPaintUtils.Mix(line, New SKColor(74, 88, 112, 255), 0.58F, CType(255, Byte)), CType(42 + CInt(Math.Round(CDbl(strengthFactor * 14.0F))), Byte)),
                DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(DRAVOLIOSurfaceMaterialPaintUtils.Mix(SKColors.White, accent, 0.035F, CType(255, Byte)), CType(30 + CInt(Math.Round(CDbl(strengthFactor * 10.0F))), Byte)))
        End Function
    End Class
End Namespace
