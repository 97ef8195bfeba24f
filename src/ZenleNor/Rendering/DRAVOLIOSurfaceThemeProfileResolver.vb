' Assembles a DRAVOLIOSurfaceThemeProfile from the theme's frame-surface and surface-chrome
' families. The frame profile is resolved first because both later steps read it. When the theme
' has no chrome family, chrome colors are derived from frame colors, and the material profile is
' always built from frame values. Each family falls back to fixed values when the theme context,
' its theme or the family itself is Nothing, so Resolve always returns a new, fully populated
' profile. DRAVOLIOSurfaceChromeContext and the header planner call this when no profile is
' supplied.
Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOSurfaceThemeProfileResolver
        ' =========================================================
        ' КОНСТРУКТОР
        ' =========================================================
        Private Sub New()
        End Sub

        ' =========================================================
        ' ПУБЛИЧНЫЕ ТОЧКИ ВХОДА
        ' =========================================================
        Friend Shared Function Resolve(themeContext As ZenleNor.Theming.JalriRexContext) As DRAVOLIOSurfaceThemeProfile
            Dim frameSource As ZenleNor.Theming.IMASFrameSurfaceTheme = Nothing
            Dim chromeSource As ZenleNor.Theming.IMASSurfaceChromeTheme = Nothing

            ' Without a theme, both sources stay Nothing, which sends each resolver to its
            ' fallback.
            If themeContext IsNot Nothing AndAlso themeContext.Theme IsNot Nothing Then
                Dim families As ZenleNor.Theming.IJalriRexFamilies = ZenleNor.Theming.DRAVOLIOAppThemeContracts.Families(themeContext.Theme)
                frameSource = families.FrameSurface
                chromeSource = families.SurfaceChrome
            End If

            ' Order matters: chrome and material both read the frame profile, so the frame must be
            ' resolved first.
            Dim frame As DRAVOLIOSurfaceFrameThemeProfile = ResolveFrame(frameSource)
            Dim chrome As DRAVOLIOSurfaceChromeThemeProfile = ResolveChrome(chromeSource, frame)
            Dim material As DRAVOLIOSurfaceMaterialThemeProfile = ResolveMaterial(frame, chrome)

            Return New DRAVOLIOSurfaceThemeProfile(material, frame, chrome)
        End Function

        ' =========================================================
        ' РАСПОЗНАЕТ FRAME-ПРОФИЛЬ ИЗ ТЕМНОГО ОБЪЕКТА
        ' =========================================================
        Private Shared Function ResolveFrame(frameSource As ZenleNor.Theming.IMASFrameSurfaceTheme) As DRAVOLIOSurfaceFrameThemeProfile
            ' Theme frame values are copied as given, including fully transparent colors.
            If frameSource IsNot Nothing Then
                Return New DRAVOLIOSurfaceFrameThemeProfile(
                    frameSource.FallbackFill,
                    frameSource.BorderHairline,
                    frameSource.SeparatorHairline,
                    frameSource.SurfaceTop,
                    frameSource.SurfaceMid,
                    frameSource.SurfaceBot,
                    frameSource.MaterialWash,
                    frameSource.ColdTint,
                    frameSource.BorderOuter,
                    frameSource.BorderInner,
                    frameSource.ShadowBase,
                    frameSource.BorderAccent,
                    frameSource.TopLift,
                    frameSource.BottomAnchor)
            End If

            ' Built-in frame colors, used when the theme has no frame family. FallbackFill and
            ' SurfaceMid share one value, and the shadow base comes from
            ' ZenleNor.Values.Color.Core.ShadowBase.
            Return New DRAVOLIOSurfaceFrameThemeProfile(
                New SkiaSharp.SKColor(225, 234, 242, 244),
                New SkiaSharp.SKColor(255, 255, 255, 32),
                New SkiaSharp.SKColor(255, 255, 255, 36),
                New SkiaSharp.SKColor(238, 244, 249, 245),
                New SkiaSharp.SKColor(225, 234, 242, 244),
                New SkiaSharp.SKColor(211, 223, 234, 242),
                New SkiaSharp.SKColor(255, 255, 255, 24),
                New SkiaSharp.SKColor(180, 220, 255, 28),
                New SkiaSharp.SKColor(86, 155, 226, 96),
                New SkiaSharp.SKColor(255, 255, 255, 72),
                ZenleNor.Values.Color.Core.ShadowBase,
                New SkiaSharp.SKColor(86, 155, 226, 255),
                New SkiaSharp.SKColor(255, 255, 255, 70),
                New SkiaSharp.SKColor(0, 0, 0, 28))
        End Function

        ' =========================================================
        ' РАСПОЗНАЕТ CHROME-ПРОФИЛЬ ИЗ ТЕМНОГО ОБЪЕКТА
        ' =========================================================
        Private Shared Function ResolveChrome(
            chromeSource As ZenleNor.Theming.IMASSurfaceChromeTheme,
            frame As DRAVOLIOSurfaceFrameThemeProfile) As DRAVOLIOSurfaceChromeThemeProfile

            ' Theme chrome values are copied in order, including the default border and surface
            ' strengths.
            If chromeSource IsNot Nothing Then
                Return New DRAVOLIOSurfaceChromeThemeProfile(
                    chromeSource.HeaderTop,
                    chromeSource.HeaderMid,
                    chromeSource.HeaderBottom,
                    chromeSource.HeaderSheen,
                    chromeSource.HeaderSeparator,
                    chromeSource.TextTitle,
                    chromeSource.TextSubtitle,
                    chromeSource.TextIcon,
                    chromeSource.TextDetail,
                    chromeSource.TextAccent,
                    chromeSource.ShadowBase,
                    chromeSource.ShadowAmbient,
                    chromeSource.ShadowContact,
                    chromeSource.DefaultBorderStrength,
                    chromeSource.DefaultSurfaceStrength,
                    chromeSource.DividerLight,
                    chromeSource.DividerDark,
                    chromeSource.Glow)
            End If

            ' Fallback chrome derived from the frame. The header gradient reuses the frame surface
            ' gradient; the sheen and glow use TopLift; the separator and light divider use
            ' SeparatorHairline; the dark divider uses BottomAnchor; the accent uses BorderAccent;
            ' and all three shadows share ShadowBase. Title, subtitle, icon and detail text get
            ' fixed opaque colors, and both default strengths are 3.
            Return New DRAVOLIOSurfaceChromeThemeProfile(
                frame.SurfaceTop,
                frame.SurfaceMid,
                frame.SurfaceBottom,
                frame.TopLift,
                frame.SeparatorHairline,
                New SkiaSharp.SKColor(28, 36, 46, 255),
                New SkiaSharp.SKColor(79, 92, 108, 255),
                New SkiaSharp.SKColor(50, 64, 82, 255),
                New SkiaSharp.SKColor(95, 108, 124, 255),
                frame.BorderAccent,
                frame.ShadowBase,
                frame.ShadowBase,
                frame.ShadowBase,
                3,
                3,
                frame.SeparatorHairline,
                frame.BottomAnchor,
                frame.TopLift)
        End Function

        ' =========================================================
        ' РАСПОЗНАЕТ MATERIAL-ПРОФИЛЬ ЕДИНЫХ ПОВЕРХНОСТЕЙ
        ' =========================================================
        Private Shared Function ResolveMaterial(
            frame As DRAVOLIOSurfaceFrameThemeProfile,
            chrome As DRAVOLIOSurfaceChromeThemeProfile) As DRAVOLIOSurfaceMaterialThemeProfile

            ' The material profile is taken from frame values: the surface gradient, wash, cold
            ' tint, accent, separator hairline, top lift, inner border and shadow base.
            Return New DRAVOLIOSurfaceMaterialThemeProfile(
                frame.SurfaceTop,
                frame.SurfaceMid,
                frame.SurfaceBottom,
                frame.MaterialWash,
                frame.ColdTint,
                frame.BorderAccent,
                frame.SeparatorHairline,
                frame.TopLift,
                frame.BorderInner,
                frame.ShadowBase)
        End Function

    End Class
End Namespace
