' Turns a DRAVOLIOSurfaceChromeContext into a DRAVOLIOSurfaceHeaderChromePlan, the color set that
' DRAVOLIOSurfaceHeaderChromePainter draws from. The header gradient, sheen and separator start
' from the theme's chrome profile. When the context names a concrete material, those colors are
' replaced by colors derived from that material's palette. Text, shadow, divider and glow colors
' always come from the chrome profile. A missing context or theme profile is repaired by building
' a new context and resolving again.
Imports System
Imports SkiaSharp

Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOSurfaceHeaderChromePlanner

        Private Sub New()
        End Sub

        Friend Shared Function Resolve(context As DRAVOLIOSurfaceChromeContext) As DRAVOLIOSurfaceHeaderChromePlan
            ' Rebuilds a context with a freshly resolved theme profile, using defaults or the
            ' given context's values. The recursive call then takes the main path, because the
            ' rebuilt profile is not Nothing. The defaults of 3 for both levels sit inside the
            ' 1..6 range the constructor enforces.
            If context Is Nothing OrElse context.SurfaceTheme Is Nothing Then
                Dim themeContext As ZenleNor.Theming.JalriRexContext = Nothing
                Dim materialId As String = "auto"
                Dim boundsPx As SKRect = SKRect.Empty
                Dim baseBoundsPx As SKRect = SKRect.Empty
                Dim cornerRadiusPx As Single = 0.0F
                Dim borderStrengthLevel As Integer = 3
                Dim surfaceStrengthLevel As Integer = 3
                Dim dpi As Single = 1.0F
                Dim surfaceRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Unknown
                Dim visualState As DRAVOLIOSurfaceVisualState = DRAVOLIOSurfaceVisualState.Normal

                If context IsNot Nothing Then
                    themeContext = context.ThemeContext
                    materialId = context.MaterialId
                    boundsPx = context.BoundsPx
                    baseBoundsPx = context.BaseBoundsPx
                    cornerRadiusPx = context.CornerRadiusPx
                    borderStrengthLevel = context.BorderStrengthLevel
                    surfaceStrengthLevel = context.SurfaceStrengthLevel
                    dpi = context.Dpi
                    surfaceRole = context.SurfaceRole
                    visualState = context.VisualState
                End If

                ' themeContext may be Nothing here; in that case the profile resolver uses its
                ' built-in fallbacks.
                Dim surfaceTheme As DRAVOLIOSurfaceThemeProfile = DRAVOLIOSurfaceThemeProfileResolver.Resolve(themeContext)
                Return Resolve(New DRAVOLIOSurfaceChromeContext(
                    themeContext,
                    surfaceTheme,
                    materialId,
                    boundsPx,
                    baseBoundsPx,
                    cornerRadiusPx,
                    borderStrengthLevel,
                    surfaceStrengthLevel,
                    dpi,
                    surfaceRole,
                    visualState))
            End If

            Dim chromeProfile As DRAVOLIOSurfaceChromeThemeProfile = context.SurfaceTheme.Chrome
            Dim headerTop As SKColor = chromeProfile.HeaderTop
            Dim headerMid As SKColor = chromeProfile.HeaderMid
            Dim headerBottom As SKColor = chromeProfile.HeaderBottom
            Dim headerSheen As SKColor = chromeProfile.HeaderSheen
            Dim headerSeparator As SKColor = chromeProfile.HeaderSeparator

            If UsesMaterialDrivenHeader(context.MaterialId) Then
                ' The material context is built from the chrome context's own values, with
                ' SurfaceStrengthLevel as its level and VisualState and SurfaceRole passed last.
                Dim materialContext As New DRAVOLIOSurfaceMaterialContext(
                    context.ThemeContext,
                    context.SurfaceTheme,
                    context.SurfaceStrengthLevel,
                    context.Dpi,
                    context.BoundsPx,
                    context.CornerRadiusPx,
                    1.0F,
                    context.VisualState,
                    context.SurfaceRole)
                Dim materialPalette As DRAVOLIOSurfaceMaterialPalette = DRAVOLIOSurfaceMaterialThemeResolver.Resolve(context.MaterialId, materialContext)

                ' Mix is given weights of 0.16 toward white for the top, 0.045 toward the palette
                ' accent for the middle and 0.035 toward black for the bottom. Each call passes
                ' the source palette color's own alpha.
                headerTop = DRAVOLIOSurfaceMaterialPaintUtils.Mix(materialPalette.Top, SKColors.White, 0.16F, materialPalette.Top.Alpha)
                headerMid = DRAVOLIOSurfaceMaterialPaintUtils.Mix(materialPalette.Mid, materialPalette.Accent, 0.045F, materialPalette.Mid.Alpha)
                headerBottom = DRAVOLIOSurfaceMaterialPaintUtils.Mix(materialPalette.Bottom, SKColors.Black, 0.035F, materialPalette.Bottom.Alpha)
                ' The sheen and separator take the material's Glow and Line unchanged.
                headerSheen = materialPalette.Glow
                headerSeparator = materialPalette.Line
            End If

            Return New DRAVOLIOSurfaceHeaderChromePlan(
                headerTop,
                headerMid,
                headerBottom,
                headerSheen,
                headerSeparator,
                chromeProfile.TextTitle,
                chromeProfile.TextSubtitle,
                chromeProfile.TextIcon,
                chromeProfile.TextAccent,
                chromeProfile.ShadowBase,
                chromeProfile.ShadowAmbient,
                chromeProfile.ShadowContact,
                chromeProfile.DividerLight,
                chromeProfile.DividerDark,
                chromeProfile.Glow)
        End Function

        ''' <summary>
        ''' Returns true only for a non-empty id other than "auto" or
        ''' "surface.material.platform-default", compared case-insensitively after the same
        ''' normalization the context uses. For example, "auto" and an empty id keep the
        ''' chrome-profile colors. The platform-default string equals the fallback material key in
        ''' DRAVOLIOSurfaceVisualStyle.
        ''' </summary>
        Private Shared Function UsesMaterialDrivenHeader(materialId As String) As Boolean
            Dim id As String = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialId)
            Return id.Length > 0 AndAlso
                   Not String.Equals(id, "auto", StringComparison.OrdinalIgnoreCase) AndAlso
                   Not String.Equals(id, "surface.material.platform-default", StringComparison.OrdinalIgnoreCase)
        End Function

    End Class
End Namespace
