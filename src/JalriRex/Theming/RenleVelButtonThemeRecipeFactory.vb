' Turns a theme foundation into a four-variant button recipe (neutral, primary, subtle, danger)
' and picks one of two personalities by kind. Create checks the foundation and hands it to one
' builder. Each builder first requires its foundation groups to be non-null, then fills a surface,
' text and interaction theme per variant and returns them in a fixed positional order. Dravolio
' takes three surfaces from the foundation and mixes every interaction colour itself. Tal copies
' its interaction colours from two prepared foundation interaction sets and only mixes the danger
' surface and the primary text.
Option Explicit On
Option Strict On

Imports JalriRex.Theming
Imports JalriRex.Values

Namespace JalriRex.Theming
    ''' <summary>
    ''' Builds the RenleVel/Tal button personality recipe from a theme foundation.
    ''' </summary>
    Friend NotInheritable Class RenleVelButtonThemeRecipeFactory
        ''' <summary>
        ''' The private constructor stops instances from being made, so the shared Create is the
        ''' only way in.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Only a Nothing foundation is caught here; a missing group inside the foundation is
        ''' caught by the chosen builder, which throws InvalidOperationException naming that group.
        ''' </summary>
        Public Shared Function Create(foundation As IThemeFoundation, kind As RenleVelButtonRecipeKind) As ButtonPersonalityThemeRecipe
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            ' Dispatch goes by enum value alone, so any other value, including an undefined number
            ' cast to RenleVelButtonRecipeKind, reaches Case Else.
            Select Case kind
                Case RenleVelButtonRecipeKind.Dravolio
                    Return CreateDravolioRecipe(foundation)

                Case RenleVelButtonRecipeKind.Tal
                    Return CreateTalRecipe(foundation)

                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(kind), kind, "Unsupported RenleVel button recipe kind.")
            End Select
        End Function

        ''' <summary>
        ''' In the Dravolio personality, only the neutral, primary and subtle surfaces come from the
        ''' foundation. The danger surface and all four interaction sets are mixed here from the
        ''' brand, neutral, semantic, text and surface colours.
        ''' </summary>
        Private Shared Function CreateDravolioRecipe(foundation As IThemeFoundation) As ButtonPersonalityThemeRecipe
            ' The five groups are read once into locals, so the null checks and every later mix
            ' use the same instances. The checks run in this order, so when several groups are
            ' missing the message names the first of Brand, Neutrals, Semantics, TextColors and
            ' Surface.
            Dim brand = foundation.Brand
            Dim neutrals = foundation.Neutrals
            Dim semantics = foundation.Semantics
            Dim textColors = foundation.TextColors
            Dim surface = foundation.Surface

            If brand Is Nothing Then
                Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            End If
            If neutrals Is Nothing Then
                Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            End If
            If semantics Is Nothing Then
                Throw New InvalidOperationException("Foundation.Semantics is Nothing.")
            End If
            If textColors Is Nothing Then
                Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
            End If
            If surface Is Nothing Then
                Throw New InvalidOperationException("Foundation.Surface is Nothing.")
            End If

            ' These three surfaces are used exactly as the foundation supplies them, with no
            ' mixing, and only the danger surface is built in this method.
            Dim neutralSurface = foundation.DravolioNeutralSurface
            Dim primarySurface = foundation.DravolioPrimarySurface
            Dim subtleSurface = foundation.DravolioSubtleSurface
            ' Nine colours, each tinted toward Danger. Dravolio blends harder than Tal (0.12 against
            ' 0.06 on the top colour). SkiaSharp alphas are bytes, so WithAlpha(88) is about 35%
            ' opacity (88 / 255).
            Dim dangerSurface = New ButtonSurfaceTheme(
                ColorMath.Mix(surface.SurfaceTop, semantics.Danger, 0.12F),
                ColorMath.Mix(surface.SurfaceMid, semantics.Danger, 0.18F),
                ColorMath.Mix(neutrals.BorderStrong, semantics.Danger, 0.38F),
                ColorMath.Mix(SkiaSharp.SKColors.White, semantics.Danger, 0.1F),
                ColorMath.Mix(SkiaSharp.SKColors.White, semantics.Danger, 0.04F).WithAlpha(88),
                ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.Black, 0.28F).WithAlpha(68),
                ColorMath.Mix(surface.MaterialWash, semantics.Danger, 0.18F).WithAlpha(30),
                ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.White, 0.16F).WithAlpha(14),
                ColorMath.Mix(SkiaSharp.SKColors.White, semantics.Danger, 0.08F).WithAlpha(20))

            ' Each ButtonTextTheme takes four colours. The first two hold the enabled text colour
            ' and the last two the disabled one, and every variant uses DisabledText for its
            ' disabled slots.
            Dim neutralText = New ButtonTextTheme(
                textColors.PrimaryText,
                textColors.PrimaryText,
                textColors.DisabledText,
                textColors.DisabledText)
            Dim primaryText = New ButtonTextTheme(
                textColors.OnBrandPrimaryStrongText,
                textColors.OnBrandPrimaryStrongText,
                textColors.DisabledText,
                textColors.DisabledText)
            Dim subtleText = New ButtonTextTheme(
                textColors.SecondaryText,
                textColors.SecondaryText,
                textColors.DisabledText,
                textColors.DisabledText)
            ' Danger text keeps PrimaryText, the same as neutral text, so the danger variant
            ' differs from neutral only in its surface and interaction colours.
            Dim dangerText = New ButtonTextTheme(
                textColors.PrimaryText,
                textColors.PrimaryText,
                textColors.DisabledText,
                textColors.DisabledText)

            ' ButtonInteractionTheme takes seventeen colours in a fixed order: fill then ring for
            ' hover, pressed, selected and focused, then the disabled fill, then fill and ring for
            ' the danger hover, pressed, selected and focused states. The Tal builder passes the
            ' foundation's interaction states in the same order. Here the first eight come from
            ' the brand colours, the ninth from BorderSubtle and the last eight from Danger.
            Dim neutralInteraction = New ButtonInteractionTheme(
                brand.BrandHighlight.WithAlpha(36),
                ColorMath.Mix(brand.BrandPrimaryStrong, surface.BorderOuter, 0.32F).WithAlpha(96),
                brand.BrandPrimaryStrong.WithAlpha(74),
                ColorMath.Mix(brand.BrandPrimaryStrong, SkiaSharp.SKColors.Black, 0.18F).WithAlpha(118),
                brand.BrandPrimary.WithAlpha(48),
                ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimaryStrong, 0.42F).WithAlpha(122),
                brand.BrandHighlight.WithAlpha(26),
                brand.BrandHighlight.WithAlpha(136),
                neutrals.BorderSubtle.WithAlpha(34),
                semantics.Danger.WithAlpha(30),
                ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.48F).WithAlpha(102),
                semantics.Danger.WithAlpha(54),
                ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.Black, 0.2F).WithAlpha(120),
                semantics.Danger.WithAlpha(40),
                ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.42F).WithAlpha(112),
                semantics.Danger.WithAlpha(22),
                ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.White, 0.08F).WithAlpha(96))

            ' The layout matches the neutral set, with slightly stronger alphas on the eight brand
            ' colours. For example, hover fill is 42 instead of 36, about 16% instead of 14%
            ' opacity (42 / 255 and 36 / 255). The disabled fill and the eight danger colours are
            ' identical to the neutral set.
            Dim primaryInteraction = New ButtonInteractionTheme(
                brand.BrandHighlight.WithAlpha(42),
                ColorMath.Mix(brand.BrandPrimaryStrong, brand.BrandHighlight, 0.24F).WithAlpha(108),
                brand.BrandPrimaryStrong.WithAlpha(82),
                ColorMath.Mix(brand.BrandPrimaryStrong, SkiaSharp.SKColors.Black, 0.2F).WithAlpha(128),
                brand.BrandPrimary.WithAlpha(54),
                ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimaryStrong, 0.48F).WithAlpha(130),
                brand.BrandHighlight.WithAlpha(28),
                brand.BrandHighlight.WithAlpha(144),
                neutrals.BorderSubtle.WithAlpha(34),
                semantics.Danger.WithAlpha(30),
                ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.48F).WithAlpha(102),
                semantics.Danger.WithAlpha(54),
                ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.Black, 0.2F).WithAlpha(120),
                semantics.Danger.WithAlpha(40),
                ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.42F).WithAlpha(112),
                semantics.Danger.WithAlpha(22),
                ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.White, 0.08F).WithAlpha(96))

            ' The subtle set swaps the brand primary colours for BrandSilverSoft mixed with the
            ' neutral borders and lowers every alpha, including the danger colours (hover fill 24
            ' against 30). Subtle buttons therefore react more faintly than neutral ones.
            Dim subtleInteraction = New ButtonInteractionTheme(
                brand.BrandSilverSoft.WithAlpha(22),
                ColorMath.Mix(neutrals.BorderDefault, brand.BrandSilverSoft, 0.18F).WithAlpha(62),
                brand.BrandSilverSoft.WithAlpha(34),
                ColorMath.Mix(neutrals.BorderStrong, brand.BrandSilverSoft, 0.2F).WithAlpha(74),
                brand.BrandSilverSoft.WithAlpha(26),
                ColorMath.Mix(neutrals.BorderDefault, brand.BrandPrimarySoft, 0.18F).WithAlpha(68),
                brand.BrandSilverSoft.WithAlpha(18),
                brand.BrandSilverSoft.WithAlpha(84),
                neutrals.BorderSubtle.WithAlpha(28),
                semantics.Danger.WithAlpha(24),
                ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.38F).WithAlpha(84),
                semantics.Danger.WithAlpha(36),
                ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.42F).WithAlpha(96),
                semantics.Danger.WithAlpha(28),
                ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.38F).WithAlpha(88),
                semantics.Danger.WithAlpha(18),
                ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.34F).WithAlpha(74))

            ' The first eight colours repeat the danger eight of the neutral set. A danger button
            ' therefore shows danger tints in its ordinary hover, pressed, selected and focused
            ' states. The disabled fill and the trailing danger eight match the neutral set
            ' exactly.
            Dim dangerInteraction = New ButtonInteractionTheme(
                semantics.Danger.WithAlpha(30),
                ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.48F).WithAlpha(102),
                semantics.Danger.WithAlpha(54),
                ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.Black, 0.2F).WithAlpha(120),
                semantics.Danger.WithAlpha(40),
                ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.42F).WithAlpha(112),
                semantics.Danger.WithAlpha(22),
                ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.White, 0.08F).WithAlpha(96),
                neutrals.BorderSubtle.WithAlpha(34),
                semantics.Danger.WithAlpha(30),
                ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.48F).WithAlpha(102),
                semantics.Danger.WithAlpha(54),
                ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.Black, 0.2F).WithAlpha(120),
                semantics.Danger.WithAlpha(40),
                ColorMath.Mix(semantics.Danger, neutrals.BorderStrong, 0.42F).WithAlpha(112),
                semantics.Danger.WithAlpha(22),
                ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.White, 0.08F).WithAlpha(96))

            ' ButtonPersonalityThemeRecipe is filled by position: neutral, primary, subtle,
            ' danger. Every argument is a ButtonVariantRecipe, so swapping two still compiles but
            ' hands the variants the wrong colours.
            Return New ButtonPersonalityThemeRecipe(
                New ButtonVariantRecipe(neutralSurface, neutralText, neutralInteraction),
                New ButtonVariantRecipe(primarySurface, primaryText, primaryInteraction),
                New ButtonVariantRecipe(subtleSurface, subtleText, subtleInteraction),
                New ButtonVariantRecipe(dangerSurface, dangerText, dangerInteraction))
        End Function

        ''' <summary>
        ''' Surfaces and interaction colours come from the foundation's Tal members; only the danger
        ''' surface and the primary text are mixed here.
        ''' </summary>
        Private Shared Function CreateTalRecipe(foundation As IThemeFoundation) As ButtonPersonalityThemeRecipe
            Dim brand = foundation.Brand
            Dim neutrals = foundation.Neutrals
            Dim semantics = foundation.Semantics
            Dim textColors = foundation.TextColors
            Dim surface = foundation.Surface
            ' Both interaction sets are required. The primary variant reads the primary set, and
            ' the neutral, subtle and danger variants all read the neutral set.
            Dim neutralInteraction = foundation.TalNeutralInteraction
            Dim primaryInteraction = foundation.TalPrimaryInteraction

            ' All seven groups are checked before any colour is read, so a missing group throws
            ' InvalidOperationException before anything is built.
            If brand Is Nothing Then
                Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            End If
            If neutrals Is Nothing Then
                Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            End If
            If semantics Is Nothing Then
                Throw New InvalidOperationException("Foundation.Semantics is Nothing.")
            End If
            If textColors Is Nothing Then
                Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
            End If
            If surface Is Nothing Then
                Throw New InvalidOperationException("Foundation.Surface is Nothing.")
            End If
            If neutralInteraction Is Nothing Then
                Throw New InvalidOperationException("Foundation.TalNeutralInteraction is Nothing.")
            End If
            If primaryInteraction Is Nothing Then
                Throw New InvalidOperationException("Foundation.TalPrimaryInteraction is Nothing.")
            End If

            Dim neutralSurface = foundation.TalNeutralSurface
            Dim primarySurface = foundation.TalPrimarySurface
            ' The subtle variant reuses the neutral surface. Its interaction colours also come
            ' from the neutral set, so in Tal a subtle button differs from a neutral one only by
            ' its SecondaryText label.
            Dim subtleSurface = foundation.TalNeutralSurface
            ' Same nine-colour layout as the Dravolio danger surface with roughly half the danger tint
            ' and much lower alphas (28 against 88 on the fifth colour).
            Dim dangerSurface = New ButtonSurfaceTheme(
                ColorMath.Mix(surface.SurfaceTop, semantics.Danger, 0.06F),
                ColorMath.Mix(surface.SurfaceMid, semantics.Danger, 0.1F),
                ColorMath.WithAlpha(ColorMath.Mix(neutrals.BorderStrong, semantics.Danger, 0.24F), 170.0F),
                ColorMath.Mix(SkiaSharp.SKColors.White, semantics.Danger, 0.04F),
                ColorMath.Mix(SkiaSharp.SKColors.White, semantics.Danger, 0.02F).WithAlpha(28),
                ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.Black, 0.24F).WithAlpha(30),
                ColorMath.Mix(surface.MaterialWash, semantics.Danger, 0.08F).WithAlpha(10),
                ColorMath.Mix(semantics.Danger, SkiaSharp.SKColors.White, 0.1F).WithAlpha(6),
                ColorMath.Mix(SkiaSharp.SKColors.White, semantics.Danger, 0.04F).WithAlpha(8))

            ' The text themes follow the same slot layout as Dravolio, with two enabled slots and
            ' then two disabled slots.
            Dim neutralText = New ButtonTextTheme(
                textColors.PrimaryText,
                textColors.PrimaryText,
                textColors.DisabledText,
                textColors.DisabledText)

            ' Unlike Dravolio, the enabled primary text is pulled 18% toward BrandSilverSoft. The same
            ' mixed value fills both enabled slots.
            Dim primaryText = New ButtonTextTheme(
                ColorMath.Mix(textColors.OnBrandPrimaryStrongText, brand.BrandSilverSoft, 0.18F),
                ColorMath.Mix(textColors.OnBrandPrimaryStrongText, brand.BrandSilverSoft, 0.18F),
                textColors.DisabledText,
                textColors.DisabledText)

            Dim subtleText = New ButtonTextTheme(
                textColors.SecondaryText,
                textColors.SecondaryText,
                textColors.DisabledText,
                textColors.DisabledText)

            Dim dangerText = New ButtonTextTheme(
                textColors.PrimaryText,
                textColors.PrimaryText,
                textColors.DisabledText,
                textColors.DisabledText)

            ' Each foundation interaction state exposes a Fill and a Ring, and their Color values
            ' are copied into the seventeen flat slots in state order. Every slot has the same
            ' type, so a reordering here would compile while pairing colours with the wrong state.
            Dim neutralButtonInteraction = New ButtonInteractionTheme(
                neutralInteraction.Hover.Fill.Color,
                neutralInteraction.Hover.Ring.Color,
                neutralInteraction.Pressed.Fill.Color,
                neutralInteraction.Pressed.Ring.Color,
                neutralInteraction.Selected.Fill.Color,
                neutralInteraction.Selected.Ring.Color,
                neutralInteraction.Focused.Fill.Color,
                neutralInteraction.Focused.Ring.Color,
                neutralInteraction.DisabledFill.Color,
                neutralInteraction.DangerHover.Fill.Color,
                neutralInteraction.DangerHover.Ring.Color,
                neutralInteraction.DangerPressed.Fill.Color,
                neutralInteraction.DangerPressed.Ring.Color,
                neutralInteraction.DangerSelected.Fill.Color,
                neutralInteraction.DangerSelected.Ring.Color,
                neutralInteraction.DangerFocused.Fill.Color,
                neutralInteraction.DangerFocused.Ring.Color)

            ' This is the only place the primary interaction set is read.
            Dim primaryButtonInteraction = New ButtonInteractionTheme(
                primaryInteraction.Hover.Fill.Color,
                primaryInteraction.Hover.Ring.Color,
                primaryInteraction.Pressed.Fill.Color,
                primaryInteraction.Pressed.Ring.Color,
                primaryInteraction.Selected.Fill.Color,
                primaryInteraction.Selected.Ring.Color,
                primaryInteraction.Focused.Fill.Color,
                primaryInteraction.Focused.Ring.Color,
                primaryInteraction.DisabledFill.Color,
                primaryInteraction.DangerHover.Fill.Color,
                primaryInteraction.DangerHover.Ring.Color,
                primaryInteraction.DangerPressed.Fill.Color,
                primaryInteraction.DangerPressed.Ring.Color,
                primaryInteraction.DangerSelected.Fill.Color,
                primaryInteraction.DangerSelected.Ring.Color,
                primaryInteraction.DangerFocused.Fill.Color,
                primaryInteraction.DangerFocused.Ring.Color)

            ' The arguments are identical to the neutral set, so in Tal subtle and neutral buttons
            ' share every interaction colour. In Dravolio, by contrast, the subtle set is mixed
            ' separately.
            Dim subtleButtonInteraction = New ButtonInteractionTheme(
                neutralInteraction.Hover.Fill.Color,
                neutralInteraction.Hover.Ring.Color,
                neutralInteraction.Pressed.Fill.Color,
                neutralInteraction.Pressed.Ring.Color,
                neutralInteraction.Selected.Fill.Color,
                neutralInteraction.Selected.Ring.Color,
                neutralInteraction.Focused.Fill.Color,
                neutralInteraction.Focused.Ring.Color,
                neutralInteraction.DisabledFill.Color,
                neutralInteraction.DangerHover.Fill.Color,
                neutralInteraction.DangerHover.Ring.Color,
                neutralInteraction.DangerPressed.Fill.Color,
                neutralInteraction.DangerPressed.Ring.Color,
                neutralInteraction.DangerSelected.Fill.Color,
                neutralInteraction.DangerSelected.Ring.Color,
                neutralInteraction.DangerFocused.Fill.Color,
                neutralInteraction.DangerFocused.Ring.Color)

            ' This mirrors the Dravolio danger set. The ordinary state slots take the neutral
            ' set's danger states, so hovering a danger button shows the DangerHover colours. The
            ' disabled fill and the trailing danger slots are copied unchanged.
            Dim dangerButtonInteraction = New ButtonInteractionTheme(
                neutralInteraction.DangerHover.Fill.Color,
                neutralInteraction.DangerHover.Ring.Color,
                neutralInteraction.DangerPressed.Fill.Color,
                neutralInteraction.DangerPressed.Ring.Color,
                neutralInteraction.DangerSelected.Fill.Color,
                neutralInteraction.DangerSelected.Ring.Color,
                neutralInteraction.DangerFocused.Fill.Color,
                neutralInteraction.DangerFocused.Ring.Color,
                neutralInteraction.DisabledFill.Color,
                neutralInteraction.DangerHover.Fill.Color,
                neutralInteraction.DangerHover.Ring.Color,
                neutralInteraction.DangerPressed.Fill.Color,
                neutralInteraction.DangerPressed.Ring.Color,
                neutralInteraction.DangerSelected.Fill.Color,
                neutralInteraction.DangerSelected.Ring.Color,
                neutralInteraction.DangerFocused.Fill.Color,
                neutralInteraction.DangerFocused.Ring.Color)

            ' Same positional variant order as the Dravolio recipe.
            Return New ButtonPersonalityThemeRecipe(
                New ButtonVariantRecipe(neutralSurface, neutralText, neutralButtonInteraction),
                New ButtonVariantRecipe(primarySurface, primaryText, primaryButtonInteraction),
                New ButtonVariantRecipe(subtleSurface, subtleText, subtleButtonInteraction),
                New ButtonVariantRecipe(dangerSurface, dangerText, dangerButtonInteraction))
        End Function
    End Class
End Namespace
