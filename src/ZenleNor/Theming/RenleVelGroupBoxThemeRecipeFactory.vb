' Assembles the group box theme recipe from four parts. These are a three-stop body gradient taken
' straight from the foundation surface, three title plate looks of rising strength, text colors
' and separator colors. Each title plate look comes from BuildTitlePlateVisual, fed with the
' foundation surface and a row of alpha and mix values. Its enabled and disabled variants share
' the same base colors.
Imports SkiaSharp

Imports ZenleNor.Values

Namespace ZenleNor.Theming

    Friend NotInheritable Class RenleVelGroupBoxThemeRecipeFactory
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Throws ArgumentNullException for a null foundation. It throws InvalidOperationException
        ''' for the first missing Brand, Neutrals, TextColors or Surface, in that order.
        ''' </summary>
        Friend Shared Function Create(ByVal foundation As IJalriRexFoundation) As GroupBoxThemeRecipe
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            Dim brand As IMASBrandTheme = foundation.Brand
            Dim neutrals As IMASNeutralTheme = foundation.Neutrals
            Dim textColors As IMASTextColorTheme = foundation.TextColors
            Dim surface As IMASFoundationSurfaceTheme = foundation.Surface

            If brand Is Nothing Then
                Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            End If
            If neutrals Is Nothing Then
                Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            End If
            If textColors Is Nothing Then
                Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
            End If
            If surface Is Nothing Then
                Throw New InvalidOperationException("Foundation.Surface is Nothing.")
            End If

            ' The body gradient reuses SurfaceTop, SurfaceMid and SurfaceBot without blending.
            Dim surface_ As DRAVOLIOGroupBoxSurfaceTheme = New DRAVOLIOGroupBoxSurfaceTheme(
                    surface.SurfaceTop,
                    surface.SurfaceMid,
                    surface.SurfaceBot,
                    0.74F)

            ' The three looks are passed at strengths 0, 1 and 2. Every alpha rises with strength:
            ' enabled shadow 10, 18, 24 and enabled outer 82, 120, 142. The top gets more white
            ' (0, 0.04, 0.08) and less mid tone (0.28, 0.22, 0.18), and the bottom gets more cold
            ' tint (0.05, 0.08, 0.12).
            Dim titlePlate As DRAVOLIOGroupBoxTitlePlateTheme = New DRAVOLIOGroupBoxTitlePlateTheme(
                BuildTitlePlateVisual(surface, 0, 10, 5, 82, 40, 42, 20, 0F, 0.28F, 0.05F),
                BuildTitlePlateVisual(surface, 1, 18, 8, 120, 60, 62, 28, 0.04F, 0.22F, 0.08F),
                BuildTitlePlateVisual(surface, 2, 24, 10, 142, 68, 78, 34, 0.08F, 0.18F, 0.12F))

            ' Primary text keeps a near-full alpha of 245, while disabled text drops to 140.
            Dim text As DRAVOLIOGroupBoxTextTheme = New DRAVOLIOGroupBoxTextTheme(
                    ColorMath.WithAlpha(textColors.PrimaryText, 245F),
                    ColorMath.WithAlpha(textColors.DisabledText, 140F))

            ' The first separator alpha comes from GroupBoxTokens. The second uses
            ' CByte(Math.Max(4, 9)), which always evaluates to 9.
            Dim sep As DRAVOLIOGroupBoxSeparatorTheme = New DRAVOLIOGroupBoxSeparatorTheme(
                    ColorMath.WithAlpha(surface.BorderOuter, GroupBoxTokens.SeparatorAlpha),
                    ColorMath.WithAlpha(surface.BorderOuter, CByte(Math.Max(4, 9))))

            Return New GroupBoxThemeRecipe(surface_, titlePlate, text, sep)
        End Function

        ''' <summary>
        ''' Builds one title plate look. Example at strength 2: the top base is SurfaceTop mixed
        ''' with SurfaceMid at 0.18, then with white at 0.08. The bottom base is SurfaceMid mixed
        ''' with BackgroundColdTint at 0.12. The shadow and border colors are foundation colors with
        ''' the supplied alphas.
        ''' </summary>
        Private Shared Function BuildTitlePlateVisual(ByVal surface As IMASFoundationSurfaceTheme,
                                                      ByVal strength As Integer,
                                                      ByVal enabledShadowAlpha As Byte,
                                                      ByVal disabledShadowAlpha As Byte,
                                                      ByVal enabledOuterAlpha As Byte,
                                                      ByVal disabledOuterAlpha As Byte,
                                                      ByVal enabledInnerAlpha As Byte,
                                                      ByVal disabledInnerAlpha As Byte,
                                                      ByVal topMixWhite As Single,
                                                      ByVal topMixMid As Single,
                                                      ByVal bottomColdMix As Single) As GroupBoxTitlePlateVisualTheme
            Dim enabledTopBase As SKColor = ColorMath.Mix(surface.SurfaceTop, surface.SurfaceMid, topMixMid)
            ' A white mix of 0 or less skips the second blend entirely, so the strength-0 look
            ' keeps the plain top blend.
            If topMixWhite > 0F Then
                enabledTopBase = ColorMath.Mix(enabledTopBase, SKColors.White, topMixWhite)
            End If

            ' Enabled and disabled fills share one base and differ only in alpha: top 255 versus
            ' 190, bottom 248 versus 178.
            Dim enabledFillTop As SKColor = ColorMath.WithAlpha(enabledTopBase, 255F)
            Dim disabledFillTop As SKColor = ColorMath.WithAlpha(enabledTopBase, 190F)
            Dim enabledBottomBase As SKColor = ColorMath.Mix(surface.SurfaceMid, surface.BackgroundColdTint, bottomColdMix)
            Dim enabledFillBottom As SKColor = ColorMath.WithAlpha(enabledBottomBase, 248F)
            Dim disabledFillBottom As SKColor = ColorMath.WithAlpha(enabledBottomBase, 178F)

            ' The constructor takes the five enabled colors first (shadow, top fill, bottom fill,
            ' outer border, inner border), then the five disabled ones in the same order.
            Return New GroupBoxTitlePlateVisualTheme(
                ColorMath.WithAlpha(surface.ShadowBase, enabledShadowAlpha),
                enabledFillTop,
                enabledFillBottom,
                ColorMath.WithAlpha(surface.BorderOuter, enabledOuterAlpha),
                ColorMath.WithAlpha(surface.BorderInner, enabledInnerAlpha),
                ColorMath.WithAlpha(surface.ShadowBase, disabledShadowAlpha),
                disabledFillTop,
                disabledFillBottom,
                ColorMath.WithAlpha(surface.BorderOuter, disabledOuterAlpha),
                ColorMath.WithAlpha(surface.BorderInner, disabledInnerAlpha))
        End Function
    End Class

End Namespace
