' Builds the button theme recipe for one of two personalities from a shared foundation object.
' Create checks the foundation and dispatches on the kind. Each personality method reads the
' foundation palettes into locals and rejects any that are Nothing. It then assembles four
' variants (neutral, primary, subtle, dangerous), each from a surface, a text theme and a
' seventeen-colour interaction theme. Dravolio derives the dangerous surface and all interaction
' colours here through Mix and SKColor.WithAlpha, while Tal takes its ordinary surfaces and all
' interaction colours from the foundation and derives only the dangerous surface and the primary
' text.
Imports SkiaSharp
Imports ZenleNor.Values

Namespace ZenleNor.Theming
    Friend NotInheritable Class RenleVelButtonThemeRecipeFactory
        Private Sub New()
            ' Functional-class not constructible
        End Sub

        ''' <summary>
        ''' Throws ArgumentNullException for a missing foundation. Any kind other than Dravolio or Tal
        ''' throws ArgumentOutOfRangeException, including undefined values cast from an integer.
        ''' Every call builds a new recipe; nothing is cached here.
        ''' </summary>
        Friend Shared Function Create(ByVal foundation As IJalriRexFoundation, ByVal kind As RenleVelButtonRecipeKind) As ButtonPersonalityThemeRecipe
            If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

            ' Only the two named members reach a builder, and Create reads nothing from the
            ' foundation beyond the null check, so a missing palette is reported by the builder as
            ' InvalidOperationException.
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
        ''' Dravolio personality. Neutral, primary and subtle surfaces come ready-made from the
        ''' foundation. The dangerous surface, all text themes and all interaction colours are
        ''' derived here from the foundation palettes.
        ''' </summary>
        Private Shared Function CreateDravolioRecipe(ByVal foundation As IJalriRexFoundation) As ButtonPersonalityThemeRecipe
            ' All five palettes are read once into locals, so the checks below and every later Mix
            ' call work from the same objects.
            Dim brand As IMASBrandTheme = foundation.Brand
            Dim neutrals As IMASNeutralTheme = foundation.Neutrals
            Dim semantics As IMASSemanticTheme = foundation.Semantics
            Dim text As IMASTextColorTheme = foundation.TextColors
            Dim surface As IMASFoundationSurfaceTheme = foundation.Surface

            ' Each palette is checked before any colour is built, so a missing one fails with an
            ' InvalidOperationException naming the property instead of a NullReferenceException
            ' partway through the constructors below. The checks run in this order, so when
            ' several are missing only the first is reported.
            If brand Is Nothing Then Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            If neutrals Is Nothing Then Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            If semantics Is Nothing Then Throw New InvalidOperationException("Foundation.Semantics is Nothing.")
            If text Is Nothing Then Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
            If surface Is Nothing Then Throw New InvalidOperationException("Foundation.Surface is Nothing.")

            ' The three ready-made surfaces are not checked for Nothing here; whatever the
            ' foundation returns goes into the recipe unchanged.
            Dim neutralSurface As DRAVOLIOButtonSurfaceTheme = foundation.DravolioNeutralSurface
            Dim primarySurface As DRAVOLIOButtonSurfaceTheme = foundation.DravolioPrimarySurface
            Dim subtleSurface As DRAVOLIOButtonSurfaceTheme = foundation.DravolioSubtleSurface

            ' Nine colours, each a Danger tint of a foundation colour or of White or Black. The
            ' first four keep whatever alpha Mix yields, while the last five have their alpha
            ' replaced by SKColor.WithAlpha regardless of the mixed alpha; for example slot five
            ' mixes White with Danger at 0.04 and then forces alpha 88, about 35 percent opacity
            ' (88 / 255). The Danger weight grows from top to border: 0.12 for the top, 0.18 for
            ' the middle and 0.38 for the border against BorderStrong.
            Dim dangerousSurface As New DRAVOLIOButtonSurfaceTheme(
                            Mix(surface.SurfaceTop, semantics.Danger, 0.12F),
                            Mix(surface.SurfaceMid, semantics.Danger, 0.18F),
                            Mix(neutrals.BorderStrong, semantics.Danger, 0.38F),
                            Mix(SKColors.White, semantics.Danger, 0.1F),
                            Mix(SKColors.White, semantics.Danger, 0.04F).WithAlpha(88),
                            Mix(semantics.Danger, SKColors.Black, 0.28F).WithAlpha(68),
                            Mix(surface.MaterialWash, semantics.Danger, 0.18F).WithAlpha(30),
                            Mix(semantics.Danger, SKColors.White, 0.16F).WithAlpha(14),
                            Mix(SKColors.White, semantics.Danger, 0.08F).WithAlpha(20))

            ' Text themes take four slots; the first two share one colour and the last two always
            ' use DisabledText. Neutral and dangerous text are identical, so a dangerous button
            ' differs from a neutral one only through its surface and interaction colours, not its
            ' label.
            Dim neutralText As New DRAVOLIOButtonTextTheme(
                            text.PrimaryText,
                            text.PrimaryText,
                            text.DisabledText,
                            text.DisabledText)
            ' Primary text uses OnBrandPrimaryStrongText directly; the Tal builder blends this
            ' same colour toward BrandSilverSoft.
            Dim primaryText As New DRAVOLIOButtonTextTheme(
                            text.OnBrandPrimaryStrongText,
                            text.OnBrandPrimaryStrongText,
                            text.DisabledText,
                            text.DisabledText)
            Dim subtleText As New DRAVOLIOButtonTextTheme(
                            text.SecondaryText,
                            text.SecondaryText,
                            text.DisabledText,
                            text.DisabledText)
            Dim dangerousText As New DRAVOLIOButtonTextTheme(
                            text.PrimaryText,
                            text.PrimaryText,
                            text.DisabledText,
                            text.DisabledText)

            ' Seventeen slots, in the order the Tal builder spells out: fill and ring for hover,
            ' pressed, selected and focused (slots 1 to 8), the disabled fill (slot 9), then fill
            ' and ring for the four danger states (slots 10 to 17). Here the first eight come from
            ' the brand colours, for example hover fill is BrandHighlight at alpha 36 and focus
            ' ring is BrandHighlight at alpha 136, while slots 9 to 17 are a danger tail that
            ' primary repeats exactly.
            Dim neutralInteraction As New DRAVOLIOButtonInteractionTheme(
                            brand.BrandHighlight.WithAlpha(36),
                            Mix(brand.BrandPrimaryStrong, surface.BorderOuter, 0.32F).WithAlpha(96),
                            brand.BrandPrimaryStrong.WithAlpha(74),
                            Mix(brand.BrandPrimaryStrong, SKColors.Black, 0.18F).WithAlpha(118),
                            brand.BrandPrimary.WithAlpha(48),
                            Mix(brand.BrandHighlight, brand.BrandPrimaryStrong, 0.42F).WithAlpha(122),
                            brand.BrandHighlight.WithAlpha(26),
                            brand.BrandHighlight.WithAlpha(136),
                            neutrals.BorderSubtle.WithAlpha(34),
                            semantics.Danger.WithAlpha(30),
                            Mix(semantics.Danger, neutrals.BorderStrong, 0.48F).WithAlpha(102),
                            semantics.Danger.WithAlpha(54),
                            Mix(semantics.Danger, SKColors.Black, 0.2F).WithAlpha(120),
                            semantics.Danger.WithAlpha(40),
                            Mix(semantics.Danger, neutrals.BorderStrong, 0.42F).WithAlpha(112),
                            semantics.Danger.WithAlpha(22),
                            Mix(semantics.Danger, SKColors.White, 0.08F).WithAlpha(96))
            ' Same layout as neutral with slots 9 to 17 identical, so only the ordinary states
            ' differ, each a little stronger: hover fill alpha 42 against 36, pressed ring
            ' darkened by 0.2 at alpha 128 against 0.18 at 118, and the hover ring blended toward
            ' BrandHighlight at 0.24 instead of toward the outer border at 0.32.
            Dim primaryInteraction As New DRAVOLIOButtonInteractionTheme(
                            brand.BrandHighlight.WithAlpha(42),
                            Mix(brand.BrandPrimaryStrong, brand.BrandHighlight, 0.24F).WithAlpha(108),
                            brand.BrandPrimaryStrong.WithAlpha(82),
                            Mix(brand.BrandPrimaryStrong, SKColors.Black, 0.2F).WithAlpha(128),
                            brand.BrandPrimary.WithAlpha(54),
                            Mix(brand.BrandHighlight, brand.BrandPrimaryStrong, 0.48F).WithAlpha(130),
                            brand.BrandHighlight.WithAlpha(28),
                            brand.BrandHighlight.WithAlpha(144),
                            neutrals.BorderSubtle.WithAlpha(34),
                            semantics.Danger.WithAlpha(30),
                            Mix(semantics.Danger, neutrals.BorderStrong, 0.48F).WithAlpha(102),
                            semantics.Danger.WithAlpha(54),
                            Mix(semantics.Danger, SKColors.Black, 0.2F).WithAlpha(120),
                            semantics.Danger.WithAlpha(40),
                            Mix(semantics.Danger, neutrals.BorderStrong, 0.42F).WithAlpha(112),
                            semantics.Danger.WithAlpha(22),
                            Mix(semantics.Danger, SKColors.White, 0.08F).WithAlpha(96))
            ' Subtle buttons avoid the brand primary colours: the ordinary states use
            ' BrandSilverSoft and the neutral borders, with BrandPrimarySoft appearing only in the
            ' selected ring. Its danger tail is its own and softer than the one neutral and
            ' primary share, for example disabled fill alpha 28 against 34 and danger hover fill
            ' alpha 24 against 30.
            Dim subtleInteraction As New DRAVOLIOButtonInteractionTheme(
                            brand.BrandSilverSoft.WithAlpha(22),
                            Mix(neutrals.BorderDefault, brand.BrandSilverSoft, 0.18F).WithAlpha(62),
                            brand.BrandSilverSoft.WithAlpha(34),
                            Mix(neutrals.BorderStrong, brand.BrandSilverSoft, 0.2F).WithAlpha(74),
                            brand.BrandSilverSoft.WithAlpha(26),
                            Mix(neutrals.BorderDefault, brand.BrandPrimarySoft, 0.18F).WithAlpha(68),
                            brand.BrandSilverSoft.WithAlpha(18),
                            brand.BrandSilverSoft.WithAlpha(84),
                            neutrals.BorderSubtle.WithAlpha(28),
                            semantics.Danger.WithAlpha(24),
                            Mix(semantics.Danger, neutrals.BorderStrong, 0.38F).WithAlpha(84),
                            semantics.Danger.WithAlpha(36),
                            Mix(semantics.Danger, neutrals.BorderStrong, 0.42F).WithAlpha(96),
                            semantics.Danger.WithAlpha(28),
                            Mix(semantics.Danger, neutrals.BorderStrong, 0.38F).WithAlpha(88),
                            semantics.Danger.WithAlpha(18),
                            Mix(semantics.Danger, neutrals.BorderStrong, 0.34F).WithAlpha(74))
            ' Slots 1 to 8 repeat the danger tail of slots 10 to 17 value for value, so a
            ' dangerous button shows danger colours even in its ordinary hover, pressed, selected
            ' and focused states; slot 9 keeps the disabled fill at alpha 34. Changing one danger
            ' value therefore means changing both copies to keep them in step.
            Dim dangerousInteraction As New DRAVOLIOButtonInteractionTheme(
                            semantics.Danger.WithAlpha(30),
                            Mix(semantics.Danger, neutrals.BorderStrong, 0.48F).WithAlpha(102),
                            semantics.Danger.WithAlpha(54),
                            Mix(semantics.Danger, SKColors.Black, 0.2F).WithAlpha(120),
                            semantics.Danger.WithAlpha(40),
                            Mix(semantics.Danger, neutrals.BorderStrong, 0.42F).WithAlpha(112),
                            semantics.Danger.WithAlpha(22),
                            Mix(semantics.Danger, SKColors.White, 0.08F).WithAlpha(96),
                            neutrals.BorderSubtle.WithAlpha(34),
                            semantics.Danger.WithAlpha(30),
                            Mix(semantics.Danger, neutrals.BorderStrong, 0.48F).WithAlpha(102),
                            semantics.Danger.WithAlpha(54),
                            Mix(semantics.Danger, SKColors.Black, 0.2F).WithAlpha(120),
                            semantics.Danger.WithAlpha(40),
                            Mix(semantics.Danger, neutrals.BorderStrong, 0.42F).WithAlpha(112),
                            semantics.Danger.WithAlpha(22),
                            Mix(semantics.Danger, SKColors.White, 0.08F).WithAlpha(96))

            ' The constructor is positional in the order neutral, primary, subtle, dangerous;
            ' since all four variant recipes have the same type, reordering these lines would
            ' silently give one variant another's colours.
            Return New ButtonPersonalityThemeRecipe(
                New ButtonVariantRecipe(neutralSurface, neutralText, neutralInteraction),
                New ButtonVariantRecipe(primarySurface, primaryText, primaryInteraction),
                New ButtonVariantRecipe(subtleSurface, subtleText, subtleInteraction),
                New ButtonVariantRecipe(dangerousSurface, dangerousText, dangerousInteraction))
        End Function

        ''' <summary>
        ''' Tal personality. Unlike Dravolio, interaction colours are not derived here but copied from
        ''' the foundation's Tal interaction themes. Those two themes are therefore required in
        ''' addition to the five palettes.
        ''' </summary>
        Private Shared Function CreateTalRecipe(ByVal foundation As IJalriRexFoundation) As ButtonPersonalityThemeRecipe
            Dim brand As IMASBrandTheme = foundation.Brand
            Dim neutrals As IMASNeutralTheme = foundation.Neutrals
            Dim semantics As IMASSemanticTheme = foundation.Semantics
            Dim text As IMASTextColorTheme = foundation.TextColors
            Dim surface As IMASFoundationSurfaceTheme = foundation.Surface
            ' Tal has only these two interaction themes, so the subtle and dangerous variants
            ' below also draw on the neutral one.
            Dim neutralInteraction As IMelneZaTheme = foundation.TalNeutralInteraction
            Dim primaryInteraction As IMelneZaTheme = foundation.TalPrimaryInteraction

            ' As in Dravolio, every input is checked before use and only the first missing one in
            ' this order is reported.
            If brand Is Nothing Then Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            If neutrals Is Nothing Then Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            If semantics Is Nothing Then Throw New InvalidOperationException("Foundation.Semantics is Nothing.")
            If text Is Nothing Then Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
            If surface Is Nothing Then Throw New InvalidOperationException("Foundation.Surface is Nothing.")
            If neutralInteraction Is Nothing Then Throw New InvalidOperationException("Foundation.TalNeutralInteraction is Nothing.")
            If primaryInteraction Is Nothing Then Throw New InvalidOperationException("Foundation.TalPrimaryInteraction is Nothing.")

            ' Surfaces are not checked for Nothing. The subtle variant reads TalNeutralSurface
            ' too, so subtle and neutral buttons share one surface, and a change to that
            ' foundation property reaches both.
            Dim neutralSurface As DRAVOLIOButtonSurfaceTheme = foundation.TalNeutralSurface
            Dim primarySurface As DRAVOLIOButtonSurfaceTheme = foundation.TalPrimarySurface
            Dim subtleSurface As DRAVOLIOButtonSurfaceTheme = foundation.TalNeutralSurface
            ' Same shape as the Dravolio dangerous surface but with about half the Danger weights and
            ' much lower alphas. For example, the top uses 0.06 against 0.12, and the fifth slot
            ' has alpha 28 against 88.
            Dim dangerousSurface As New DRAVOLIOButtonSurfaceTheme(
                            Mix(surface.SurfaceTop, semantics.Danger, 0.06F),
                            Mix(surface.SurfaceMid, semantics.Danger, 0.1F),
                            WithAlpha(Mix(neutrals.BorderStrong, semantics.Danger, 0.24F), 170),
                            Mix(SKColors.White, semantics.Danger, 0.04F),
                            Mix(SKColors.White, semantics.Danger, 0.02F).WithAlpha(28),
                            Mix(semantics.Danger, SKColors.Black, 0.24F).WithAlpha(30),
                            Mix(surface.MaterialWash, semantics.Danger, 0.08F).WithAlpha(10),
                            Mix(semantics.Danger, SKColors.White, 0.1F).WithAlpha(6),
                            Mix(SKColors.White, semantics.Danger, 0.04F).WithAlpha(8))

            ' Neutral, subtle and dangerous text match Dravolio's slot for slot; primary text is
            ' the only text that differs between the two personalities.
            Dim neutralText As New DRAVOLIOButtonTextTheme(
                            text.PrimaryText,
                            text.PrimaryText,
                            text.DisabledText,
                            text.DisabledText)
            ' Blends OnBrandPrimaryStrongText with BrandSilverSoft at 0.18, where Dravolio uses it
            ' unchanged.
            Dim primaryText As New DRAVOLIOButtonTextTheme(
                            Mix(text.OnBrandPrimaryStrongText, brand.BrandSilverSoft, 0.18F),
                            Mix(text.OnBrandPrimaryStrongText, brand.BrandSilverSoft, 0.18F),
                            text.DisabledText,
                            text.DisabledText)
            Dim subtleText As New DRAVOLIOButtonTextTheme(
                            text.SecondaryText,
                            text.SecondaryText,
                            text.DisabledText,
                            text.DisabledText)
            Dim dangerousText As New DRAVOLIOButtonTextTheme(
                            text.PrimaryText,
                            text.PrimaryText,
                            text.DisabledText,
                            text.DisabledText)

            ' Flattens the nested states into the positional constructor. Each state contributes
            ' Fill.Color then Ring.Color, matching the slot order Dravolio fills by hand.
            Dim neutralButtonInteraction As New DRAVOLIOButtonInteractionTheme(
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
            ' Flattened in the same slot order as the neutral theme but from
            ' TalPrimaryInteraction, so primary buttons are the only Tal variant that use that
            ' theme, including its danger states.
            Dim primaryButtonInteraction As New DRAVOLIOButtonInteractionTheme(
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
            ' Field for field identical to neutralButtonInteraction, so neutral and subtle Tal
            ' buttons take the same colours in every interaction state.
            Dim subtleButtonInteraction As New DRAVOLIOButtonInteractionTheme(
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
            ' As in Dravolio, the danger states fill both the ordinary and the danger slots. All of
            ' them come from the neutral interaction theme, so TalPrimaryInteraction's danger
            ' colours are not used for this variant.
            Dim dangerousButtonInteraction As New DRAVOLIOButtonInteractionTheme(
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

            ' Same positional order as the Dravolio recipe: neutral, primary, subtle, dangerous.
            Return New ButtonPersonalityThemeRecipe(
                New ButtonVariantRecipe(neutralSurface, neutralText, neutralButtonInteraction),
                New ButtonVariantRecipe(primarySurface, primaryText, primaryButtonInteraction),
                New ButtonVariantRecipe(subtleSurface, subtleText, subtleButtonInteraction),
                New ButtonVariantRecipe(dangerousSurface, dangerousText, dangerousButtonInteraction))
        End Function
    End Class
End Namespace
