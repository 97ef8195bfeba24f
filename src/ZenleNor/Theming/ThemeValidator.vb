' Checks a theme's color tokens for presence, opacity, separation and contrast, and throws one
' InvalidOperationException that lists every failure found. ValidateComposition checks the
' identity fields and that both bundles exist, then runs ValidateFoundation and ValidateFamilies.
' Each entry point owns an error list that the private helpers append to instead of throwing, and
' each ends with ThrowIfAny. Every rule comes down to a few measures built on RelativeLuminance: a
' combined RGB-and-luminance ColorDistance, a plain luminance delta, a contrast ratio, and
' source-over compositing for translucent colors drawn on a background.
Imports SkiaSharp

Namespace ZenleNor.Theming
    Friend NotInheritable Class ThemeValidator
        ''' <summary>
        ''' The private constructor stops instances from being created, so the class is only used
        ''' through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Minimum contrast ratios as returned by ContrastRatio, on a scale from 1 (identical
        ''' luminance) to 21 (white against black).
        ''' </summary>
        Private Const MinTextContrast As Double = 4.5R
        Private Const MinLargeTextContrast As Double = 3.0R
        Private Const MinAccentTextContrast As Double = 4.5R
        Private Const MinDisabledTextContrast As Double = 2.2R

        ''' <summary>
        ''' Thresholds on the ColorDistance scale: the Euclidean RGB distance in byte units plus
        ''' half the luminance gap scaled to 0..255. The largest possible value is about 569.2, for
        ''' white against black.
        ''' </summary>
        Private Const MinDifferentiationDistance As Double = 12.0R
        Private Const MinSurfaceStepDistance As Double = 8.0R
        Private Const MinBorderDistance As Double = 6.0R
        Private Const MinStrongStateDistance As Double = 14.0R

        ''' <summary>
        ''' Thresholds on absolute relative luminance differences, where luminance runs from 0 for
        ''' black to 1 for white.
        ''' </summary>
        Private Const MinSurfaceStepLuminanceDelta As Double = 0.018R
        Private Const MinBorderLuminanceDelta As Double = 0.012R
        Private Const MinTextLuminanceDelta As Double = 0.2R

        ''' <summary>
        ''' Minimum alpha bytes out of 255. For example, 170 is about 67% opacity for text, and 200
        ''' is about 78% opacity for the solid neutral surfaces.
        ''' </summary>
        Private Const MinVisibleAlphaByte As Byte = 24
        Private Const MinBorderAlphaByte As Byte = 28
        Private Const MinTextAlphaByte As Byte = 170
        Private Const MinSolidSurfaceAlphaByte As Byte = 200
        Private Const MinShadowAlphaByte As Byte = 18

        ''' <summary>
        ''' Runs every section check first and the cross-section check last, so all problems surface
        ''' in one exception and not one at a time. A null bundle throws ArgumentNullException right
        ''' away, but a null section only adds a message.
        ''' </summary>
        Friend Shared Sub ValidateFoundation(bundle As IJalriRexFoundation)
            ' This guard must come before any section access, because the calls below read bundle
            ' members directly.
            If bundle Is Nothing Then Throw New ArgumentNullException(NameOf(bundle))

            Dim errors As New List(Of String)()
            ValidateBrand(bundle.Brand, errors)
            ValidateNeutrals(bundle.Neutrals, errors)
            ValidateSemantics(bundle.Semantics, errors)
            ValidateTextColors(bundle.TextColors, errors)
            ValidateInteraction(bundle.Interaction, errors)
            ValidateSurface(bundle.Surface, errors)
            ValidateFoundationCrossConsistency(bundle, errors)
            ThrowIfAny(errors, "Theme foundation validation failed.")
        End Sub

        ''' <summary>
        ''' Checks only that each family is present. It does not inspect the contents of any family,
        ''' and every missing family is listed, not just the first.
        ''' </summary>
        Friend Shared Sub ValidateFamilies(bundle As IJalriRexFamilies)
            If bundle Is Nothing Then Throw New ArgumentNullException(NameOf(bundle))

            Dim errors As New List(Of String)()
            If bundle.SelectorItem Is Nothing Then errors.Add("Family 'SelectorItem' is Nothing.")
            If bundle.SegmentedControl Is Nothing Then errors.Add("Family 'SegmentedControl' is Nothing.")
            If bundle.List Is Nothing Then errors.Add("Family 'List' is Nothing.")
            If bundle.Input Is Nothing Then errors.Add("Family 'Input' is Nothing.")
            If bundle.Tile Is Nothing Then errors.Add("Family 'Tile' is Nothing.")
            If bundle.Buttons Is Nothing Then errors.Add("Family 'Buttons' is Nothing.")
            If bundle.Cards Is Nothing Then errors.Add("Family 'Cards' is Nothing.")
            If bundle.Media Is Nothing Then errors.Add("Family 'Media' is Nothing.")
            If bundle.Menu Is Nothing Then errors.Add("Family 'Menu' is Nothing.")
            If bundle.Scroll Is Nothing Then errors.Add("Family 'Scroll' is Nothing.")
            If bundle.TopBar Is Nothing Then errors.Add("Family 'TopBar' is Nothing.")
            If bundle.Progress Is Nothing Then errors.Add("Family 'Progress' is Nothing.")
            If bundle.Toast Is Nothing Then errors.Add("Family 'Toast' is Nothing.")
            If bundle.Tooltip Is Nothing Then errors.Add("Family 'Tooltip' is Nothing.")
            If bundle.CheckBox Is Nothing Then errors.Add("Family 'CheckBox' is Nothing.")
            If bundle.RadioButton Is Nothing Then errors.Add("Family 'RadioButton' is Nothing.")
            If bundle.ToggleSwitch Is Nothing Then errors.Add("Family 'ToggleSwitch' is Nothing.")
            If bundle.ColorPicker Is Nothing Then errors.Add("Family 'ColorPicker' is Nothing.")
            If bundle.Tabs Is Nothing Then errors.Add("Family 'Tabs' is Nothing.")
            If bundle.PanelShell Is Nothing Then errors.Add("Family 'PanelShell' is Nothing.")
            If bundle.GroupBox Is Nothing Then errors.Add("Family 'GroupBox' is Nothing.")

            ThrowIfAny(errors, "Theme family validation failed.")
        End Sub

        ''' <summary>
        ''' Identity and presence problems are reported together in one exception before any deeper
        ''' checks run.
        ''' </summary>
        Friend Shared Sub ValidateComposition(
            id As String,
            displayName As String,
            version As Integer,
            foundation As IJalriRexFoundation,
            families As IJalriRexFamilies)

            Dim errors As New List(Of String)()
            If String.IsNullOrWhiteSpace(id) Then errors.Add("Theme id cannot be null, empty, or whitespace.")
            If String.IsNullOrWhiteSpace(displayName) Then errors.Add("Theme display name cannot be null, empty, or whitespace.")
            If version < 1 Then errors.Add("Theme version must be greater than or equal to 1.")
            If foundation Is Nothing Then errors.Add("Foundation bundle is Nothing.")
            If families Is Nothing Then errors.Add("Families bundle is Nothing.")
            ' This throw must come before the two calls below. A null bundle would otherwise reach
            ' ValidateFoundation or ValidateFamilies and raise ArgumentNullException in place of
            ' the combined composition message.
            ThrowIfAny(errors, "Theme composition validation failed.")
            ' Each of these throws its own exception. If the foundation fails, families are never
            ' checked in this call.
            ValidateFoundation(foundation)
            ValidateFamilies(families)
        End Sub

        ''' <summary>
        ''' Appends to the caller's list and never throws. The four highlight, shade, glow and sheen
        ''' colors are only checked for presence, not for alpha or separation.
        ''' </summary>
        Private Shared Sub ValidateButtonSurface(surface As DRAVOLIOButtonSurfaceTheme, source As String, errors As List(Of String))
            ValidateRequiredColor(surface.FillTop, $"{source}.FillTop", errors)
            ValidateRequiredColor(surface.FillBottom, $"{source}.FillBottom", errors)
            ValidateRequiredColor(surface.BorderOuter, $"{source}.BorderOuter", errors)
            ValidateRequiredColor(surface.BorderInner, $"{source}.BorderInner", errors)
            ValidateRequiredColor(surface.InnerHighlight, $"{source}.InnerHighlight", errors)
            ValidateRequiredColor(surface.InnerShade, $"{source}.InnerShade", errors)
            ValidateRequiredColor(surface.MaterialWash, $"{source}.MaterialWash", errors)
            ValidateRequiredColor(surface.BodyGlow, $"{source}.BodyGlow", errors)
            ValidateRequiredColor(surface.TopSheen, $"{source}.TopSheen", errors)

            ValidateMinimumAlpha(surface.FillTop, $"{source}.FillTop", MinVisibleAlphaByte, errors)
            ValidateMinimumAlpha(surface.FillBottom, $"{source}.FillBottom", MinVisibleAlphaByte, errors)
            ValidateMinimumAlpha(surface.BorderOuter, $"{source}.BorderOuter", MinBorderAlphaByte, errors)
            ValidateMinimumAlpha(surface.BorderInner, $"{source}.BorderInner", MinBorderAlphaByte, errors)
            ValidateMinimumAlpha(surface.MaterialWash, $"{source}.MaterialWash", MinVisibleAlphaByte, errors)

            ' The fill and border pairs must differ by both measures: the ColorDistance floor and
            ' the separate luminance delta. A pair that differs only in hue can pass the first
            ' check and still fail the second.
            ValidateDistinctEnough(surface.FillTop, surface.FillBottom, $"{source}.FillTop vs FillBottom", MinSurfaceStepDistance, errors)
            ValidateDistinctEnough(surface.BorderOuter, surface.BorderInner, $"{source}.BorderOuter vs BorderInner", MinBorderDistance, errors)
            ValidatePerceptualDifference(surface.FillTop, surface.FillBottom, $"{source}.FillTop vs FillBottom", MinSurfaceStepLuminanceDelta, errors)
            ValidatePerceptualDifference(surface.BorderOuter, surface.BorderInner, $"{source}.BorderOuter vs BorderInner", MinBorderLuminanceDelta, errors)
        End Sub
        ''' <summary>
        ''' A null brand section records one message and skips the color checks, so its members are
        ''' never read.
        ''' </summary>
        Private Shared Sub ValidateBrand(brand As IMASBrandTheme, errors As List(Of String))
            If brand Is Nothing Then
                errors.Add("Brand theme is Nothing.")
                Return
            End If

            ValidateRequiredColor(brand.BrandPrimary, "Brand.BrandPrimary", errors)
            ValidateRequiredColor(brand.BrandPrimaryStrong, "Brand.BrandPrimaryStrong", errors)
            ValidateRequiredColor(brand.BrandPrimarySoft, "Brand.BrandPrimarySoft", errors)
            ValidateRequiredColor(brand.BrandSecondary, "Brand.BrandSecondary", errors)
            ValidateRequiredColor(brand.BrandSecondarySoft, "Brand.BrandSecondarySoft", errors)
            ValidateRequiredColor(brand.BrandSilver, "Brand.BrandSilver", errors)
            ValidateRequiredColor(brand.BrandSilverSoft, "Brand.BrandSilverSoft", errors)
            ValidateRequiredColor(brand.BrandHighlight, "Brand.BrandHighlight", errors)

            ' Each base color is compared with its variants on the stricter differentiation
            ' distance of 12. For example, (100,100,100) against (110,100,100) scores about 10.77:
            ' a raw RGB gap of 10 plus half of the 1.54 scaled luminance gap. That fails this
            ' check even though it would pass the surface step distance of 8.
            ValidateDistinctEnough(brand.BrandPrimary, brand.BrandPrimaryStrong, "BrandPrimary vs BrandPrimaryStrong", MinDifferentiationDistance, errors)
            ValidateDistinctEnough(brand.BrandPrimary, brand.BrandPrimarySoft, "BrandPrimary vs BrandPrimarySoft", MinDifferentiationDistance, errors)
            ValidateDistinctEnough(brand.BrandSecondary, brand.BrandSecondarySoft, "BrandSecondary vs BrandSecondarySoft", MinDifferentiationDistance, errors)
            ValidateDistinctEnough(brand.BrandSilver, brand.BrandSilverSoft, "BrandSilver vs BrandSilverSoft", MinDifferentiationDistance, errors)

            ' A fixed luminance delta of 0.03 applies here. It is larger than the surface and
            ' border deltas, so the soft variants must also read lighter or darker, not just shift
            ' in hue.
            ValidatePerceptualDifference(brand.BrandPrimary, brand.BrandPrimarySoft, "BrandPrimary vs BrandPrimarySoft", 0.03R, errors)
            ValidatePerceptualDifference(brand.BrandSecondary, brand.BrandSecondarySoft, "BrandSecondary vs BrandSecondarySoft", 0.03R, errors)
        End Sub

        ''' <summary>
        ''' A null neutrals section records one message and returns before any member is read.
        ''' </summary>
        Private Shared Sub ValidateNeutrals(neutrals As IMASNeutralTheme, errors As List(Of String))
            If neutrals Is Nothing Then
                errors.Add("Neutral theme is Nothing.")
                Return
            End If

            ValidateRequiredColor(neutrals.Surface0, "Neutrals.Surface0", errors)
            ValidateRequiredColor(neutrals.Surface1, "Neutrals.Surface1", errors)
            ValidateRequiredColor(neutrals.Surface2, "Neutrals.Surface2", errors)
            ValidateRequiredColor(neutrals.Surface3, "Neutrals.Surface3", errors)

            ValidateRequiredColor(neutrals.BorderSubtle, "Neutrals.BorderSubtle", errors)
            ValidateRequiredColor(neutrals.BorderDefault, "Neutrals.BorderDefault", errors)
            ValidateRequiredColor(neutrals.BorderStrong, "Neutrals.BorderStrong", errors)
            ValidateRequiredColor(neutrals.MetallicSoft, "Neutrals.MetallicSoft", errors)
            ValidateRequiredColor(neutrals.MetallicEdge, "Neutrals.MetallicEdge", errors)

            ' Only the four surfaces need near-solid alpha (200 or more). The borders get the
            ' lower border floor further down.
            ValidateMinimumAlpha(neutrals.Surface0, "Neutrals.Surface0", MinSolidSurfaceAlphaByte, errors)
            ValidateMinimumAlpha(neutrals.Surface1, "Neutrals.Surface1", MinSolidSurfaceAlphaByte, errors)
            ValidateMinimumAlpha(neutrals.Surface2, "Neutrals.Surface2", MinSolidSurfaceAlphaByte, errors)
            ValidateMinimumAlpha(neutrals.Surface3, "Neutrals.Surface3", MinSolidSurfaceAlphaByte, errors)

            ' Only adjacent steps are compared. Surface0 against Surface2 is never checked
            ' directly, but the monotonic check below keeps the ends apart.
            ValidateDistinctEnough(neutrals.Surface0, neutrals.Surface1, "Surface0 vs Surface1", MinSurfaceStepDistance, errors)
            ValidateDistinctEnough(neutrals.Surface1, neutrals.Surface2, "Surface1 vs Surface2", MinSurfaceStepDistance, errors)
            ValidateDistinctEnough(neutrals.Surface2, neutrals.Surface3, "Surface2 vs Surface3", MinSurfaceStepDistance, errors)
            ValidatePerceptualDifference(neutrals.Surface0, neutrals.Surface1, "Surface0 vs Surface1", MinSurfaceStepLuminanceDelta, errors)
            ValidatePerceptualDifference(neutrals.Surface1, neutrals.Surface2, "Surface1 vs Surface2", MinSurfaceStepLuminanceDelta, errors)
            ValidatePerceptualDifference(neutrals.Surface2, neutrals.Surface3, "Surface2 vs Surface3", MinSurfaceStepLuminanceDelta, errors)

            ValidateDistinctEnough(neutrals.BorderSubtle, neutrals.BorderDefault, "BorderSubtle vs BorderDefault", MinBorderDistance, errors)
            ValidateDistinctEnough(neutrals.BorderDefault, neutrals.BorderStrong, "BorderDefault vs BorderStrong", MinBorderDistance, errors)
            ValidatePerceptualDifference(neutrals.BorderSubtle, neutrals.BorderDefault, "BorderSubtle vs BorderDefault", MinBorderLuminanceDelta, errors)
            ValidatePerceptualDifference(neutrals.BorderDefault, neutrals.BorderStrong, "BorderDefault vs BorderStrong", MinBorderLuminanceDelta, errors)

            ' Strict monotonic luminance across the four surfaces is required. Either
            ' light-to-dark or dark-to-light is accepted, but two equal luminances fail.
            ValidateSurfaceOrderingMonotonic(neutrals.Surface0, neutrals.Surface1, neutrals.Surface2, neutrals.Surface3, "Neutrals surfaces", errors)
            ValidateMinimumAlpha(neutrals.BorderSubtle, "Neutrals.BorderSubtle", MinBorderAlphaByte, errors)
            ValidateMinimumAlpha(neutrals.BorderDefault, "Neutrals.BorderDefault", MinBorderAlphaByte, errors)
            ValidateMinimumAlpha(neutrals.BorderStrong, "Neutrals.BorderStrong", MinBorderAlphaByte, errors)
        End Sub

        ''' <summary>
        ''' Only a few semantic pairs are compared. Success against Warning, and Info, Muted and
        ''' Disabled against anything, are checked for presence only.
        ''' </summary>
        Private Shared Sub ValidateSemantics(semantics As IMASSemanticTheme, errors As List(Of String))
            If semantics Is Nothing Then
                errors.Add("Semantic theme is Nothing.")
                Return
            End If

            ValidateRequiredColor(semantics.Success, "Semantics.Success", errors)
            ValidateRequiredColor(semantics.Warning, "Semantics.Warning", errors)
            ValidateRequiredColor(semantics.Danger, "Semantics.Danger", errors)
            ValidateRequiredColor(semantics.Info, "Semantics.Info", errors)
            ValidateRequiredColor(semantics.Muted, "Semantics.Muted", errors)
            ValidateRequiredColor(semantics.Disabled, "Semantics.Disabled", errors)
            ValidateRequiredColor(semantics.FocusStrong, "Semantics.FocusStrong", errors)
            ValidateRequiredColor(semantics.SelectionSoft, "Semantics.SelectionSoft", errors)

            ValidateDistinctEnough(semantics.Success, semantics.Danger, "Semantic Success vs Danger", MinDifferentiationDistance, errors)
            ValidateDistinctEnough(semantics.Warning, semantics.Danger, "Semantic Warning vs Danger", MinDifferentiationDistance, errors)
            ValidateDistinctEnough(semantics.FocusStrong, semantics.SelectionSoft, "Semantic FocusStrong vs SelectionSoft", MinDifferentiationDistance, errors)
            ValidatePerceptualDifference(semantics.FocusStrong, semantics.SelectionSoft, "Semantic FocusStrong vs SelectionSoft", 0.03R, errors)
        End Sub

        ''' <summary>
        ''' A null text section records one message. The contrast of text against backgrounds is
        ''' checked later, in ValidateFoundationCrossConsistency.
        ''' </summary>
        Private Shared Sub ValidateTextColors(textColors As IMASTextColorTheme, errors As List(Of String))
            If textColors Is Nothing Then
                errors.Add("Text color theme is Nothing.")
                Return
            End If

            ' ValidateRequiredTextColor adds the text alpha floor of 170 on top of the presence
            ' check. A translucent text color can therefore produce an alpha error even when its
            ' RGB is fine.
            ValidateRequiredTextColor(textColors.PrimaryText, "TextColors.PrimaryText", errors)
            ValidateRequiredTextColor(textColors.SecondaryText, "TextColors.SecondaryText", errors)
            ValidateRequiredTextColor(textColors.MutedText, "TextColors.MutedText", errors)
            ValidateRequiredTextColor(textColors.DisabledText, "TextColors.DisabledText", errors)
            ValidateRequiredTextColor(textColors.InverseText, "TextColors.InverseText", errors)
            ValidateRequiredTextColor(textColors.OnBrandPrimaryText, "TextColors.OnBrandPrimaryText", errors)
            ValidateRequiredTextColor(textColors.OnBrandPrimaryStrongText, "TextColors.OnBrandPrimaryStrongText", errors)

            ' The chain from primary through disabled text must keep each adjacent step apart. The
            ' luminance deltas below shrink from 0.05 to 0.03 further down the chain.
            ValidateDistinctEnough(textColors.PrimaryText, textColors.SecondaryText, "PrimaryText vs SecondaryText", MinSurfaceStepDistance, errors)
            ValidateDistinctEnough(textColors.SecondaryText, textColors.MutedText, "SecondaryText vs MutedText", MinSurfaceStepDistance, errors)
            ValidateDistinctEnough(textColors.MutedText, textColors.DisabledText, "MutedText vs DisabledText", MinSurfaceStepDistance, errors)
            ValidatePerceptualDifference(textColors.PrimaryText, textColors.SecondaryText, "PrimaryText vs SecondaryText", 0.05R, errors)
            ValidatePerceptualDifference(textColors.SecondaryText, textColors.MutedText, "SecondaryText vs MutedText", 0.04R, errors)
            ValidatePerceptualDifference(textColors.MutedText, textColors.DisabledText, "MutedText vs DisabledText", 0.03R, errors)
        End Sub


        ''' <summary>
        ''' Reads the state layers without null checks, so the layers are taken as always present.
        ''' Only their Enabled flags gate the checks.
        ''' </summary>
        Private Shared Sub ValidateInteraction(interaction As IMelneZaTheme, errors As List(Of String))
            If interaction Is Nothing Then
                errors.Add("Interaction theme is Nothing.")
                Return
            End If

            ValidateInteractionState(interaction.Hover, "Interaction.Hover", errors)
            ValidateInteractionState(interaction.Pressed, "Interaction.Pressed", errors)
            ValidateInteractionState(interaction.Selected, "Interaction.Selected", errors)
            ValidateInteractionState(interaction.Focused, "Interaction.Focused", errors)
            ' DisabledFill is a single layer, not a state with a fill and a ring, so it goes
            ' straight to the layer check.
            ValidateInteractionLayer(interaction.DisabledFill, "Interaction.DisabledFill", errors)

            ' State pairs are compared only when both layers are enabled. A disabled layer's color
            ' takes part in no comparison.
            If interaction.Hover.Fill.Enabled AndAlso interaction.Pressed.Fill.Enabled Then
                ' Hover and pressed fills use the strongest distance of 14, so a press reads as a
                ' visible change from the hover state.
                ValidateDistinctEnough(interaction.Hover.Fill.Color, interaction.Pressed.Fill.Color, "Interaction Hover.Fill vs Pressed.Fill", MinStrongStateDistance, errors)
            End If

            If interaction.Hover.Ring.Enabled AndAlso interaction.Selected.Ring.Enabled Then
                ValidateDistinctEnough(interaction.Hover.Ring.Color, interaction.Selected.Ring.Color, "Interaction Hover.Ring vs Selected.Ring", MinDifferentiationDistance, errors)
            End If

            If interaction.Selected.Ring.Enabled AndAlso interaction.Focused.Ring.Enabled Then
                ValidateDistinctEnough(interaction.Selected.Ring.Color, interaction.Focused.Ring.Color, "Interaction Selected.Ring vs Focused.Ring", MinDifferentiationDistance, errors)
            End If

            If interaction.Selected.Fill.Enabled AndAlso interaction.DisabledFill.Enabled Then
                ValidateDistinctEnough(interaction.Selected.Fill.Color, interaction.DisabledFill.Color, "Interaction Selected.Fill vs DisabledFill", MinStrongStateDistance, errors)
            End If
        End Sub

        ''' <summary>
        ''' Checks a state's fill and ring separately, then keeps them apart from each other by the
        ''' border distance when both are enabled.
        ''' </summary>
        Private Shared Sub ValidateInteractionState(state As MelneZaThemeState, source As String, errors As List(Of String))
            ValidateInteractionLayer(state.Fill, $"{source}.Fill", errors)
            ValidateInteractionLayer(state.Ring, $"{source}.Ring", errors)

            If state.Fill.Enabled AndAlso state.Ring.Enabled Then
                ValidateDistinctEnough(state.Fill.Color, state.Ring.Color, $"{source}.Fill vs Ring", MinBorderDistance, errors)
            End If
        End Sub

        ''' <summary>
        ''' A disabled layer is skipped entirely, so its color may be transparent or empty without
        ''' producing an error.
        ''' </summary>
        Private Shared Sub ValidateInteractionLayer(layer As MelneZaThemeLayer, source As String, errors As List(Of String))
            If layer.Enabled Then
                ValidateRequiredColor(layer.Color, source, errors)
                ValidateMinimumAlpha(layer.Color, source, MinVisibleAlphaByte, errors)
            End If
        End Sub

        ''' <summary>
        ''' A null surface section records one message and returns before any member is read.
        ''' </summary>
        Private Shared Sub ValidateSurface(surface As IMASFoundationSurfaceTheme, errors As List(Of String))
            If surface Is Nothing Then
                errors.Add("Foundation surface theme is Nothing.")
                Return
            End If

            ValidateRequiredColor(surface.SurfaceTop, "Surface.SurfaceTop", errors)
            ValidateRequiredColor(surface.SurfaceMid, "Surface.SurfaceMid", errors)
            ValidateRequiredColor(surface.SurfaceBot, "Surface.SurfaceBot", errors)
            ValidateRequiredColor(surface.MaterialWash, "Surface.MaterialWash", errors)
            ValidateRequiredColor(surface.BorderOuter, "Surface.BorderOuter", errors)
            ValidateRequiredColor(surface.BorderInner, "Surface.BorderInner", errors)
            ValidateRequiredColor(surface.ShadowBase, "Surface.ShadowBase", errors)
            ValidateRequiredColor(surface.BackgroundColdTint, "Surface.BackgroundColdTint", errors)

            ValidateDistinctEnough(surface.SurfaceTop, surface.SurfaceMid, "SurfaceTop vs SurfaceMid", MinSurfaceStepDistance, errors)
            ValidateDistinctEnough(surface.SurfaceMid, surface.SurfaceBot, "SurfaceMid vs SurfaceBot", MinSurfaceStepDistance, errors)
            ValidateDistinctEnough(surface.BorderOuter, surface.BorderInner, "BorderOuter vs BorderInner", MinBorderDistance, errors)
            ValidatePerceptualDifference(surface.SurfaceTop, surface.SurfaceMid, "SurfaceTop vs SurfaceMid", MinSurfaceStepLuminanceDelta, errors)
            ValidatePerceptualDifference(surface.SurfaceMid, surface.SurfaceBot, "SurfaceMid vs SurfaceBot", MinSurfaceStepLuminanceDelta, errors)
            ValidatePerceptualDifference(surface.BorderOuter, surface.BorderInner, "BorderOuter vs BorderInner", MinBorderLuminanceDelta, errors)

            ' Nothing fills the optional fourth slot, so only the three gradient stops are tested
            ' for a strict luminance order.
            ValidateSurfaceOrderingMonotonic(surface.SurfaceTop, surface.SurfaceMid, surface.SurfaceBot, Nothing, "Acrylic surface gradient", errors)
            ValidateMinimumAlpha(surface.MaterialWash, "Surface.MaterialWash", MinVisibleAlphaByte, errors)
            ValidateMinimumAlpha(surface.BorderOuter, "Surface.BorderOuter", MinBorderAlphaByte, errors)
            ValidateMinimumAlpha(surface.BorderInner, "Surface.BorderInner", MinBorderAlphaByte, errors)
            ' The shadow needs only 18 alpha, far below the other floors, because
            ' ValidateShadowSanity below handles its brightness.
            ValidateMinimumAlpha(surface.ShadowBase, "Surface.ShadowBase", MinShadowAlphaByte, errors)
            ValidateShadowSanity(surface.ShadowBase, "Surface.ShadowBase", errors)
        End Sub

        ''' <summary>
        ''' Compares colors across sections: text against the surfaces it sits on, borders and fills
        ''' composited over their backgrounds, and a few brand and interaction pairs.
        ''' </summary>
        Private Shared Sub ValidateFoundationCrossConsistency(bundle As IJalriRexFoundation, errors As List(Of String))
            Dim textColors As IMASTextColorTheme = bundle.TextColors
            Dim brand As IMASBrandTheme = bundle.Brand
            Dim neutrals As IMASNeutralTheme = bundle.Neutrals
            Dim interaction As IMelneZaTheme = bundle.Interaction
            Dim surface As IMASFoundationSurfaceTheme = bundle.Surface
            ' A missing section has already been recorded by its own check.
            If textColors Is Nothing OrElse brand Is Nothing OrElse neutrals Is Nothing OrElse interaction Is Nothing OrElse surface Is Nothing Then Return

            ' Primary text needs a ratio of 4.5 on Surface0 through Surface2 only. Surface3 is
            ' never paired with text here.
            ValidateContrast(textColors.PrimaryText, neutrals.Surface0, "PrimaryText on Surface0", MinTextContrast, errors)
            ValidateContrast(textColors.PrimaryText, neutrals.Surface1, "PrimaryText on Surface1", MinTextContrast, errors)
            ValidateContrast(textColors.PrimaryText, neutrals.Surface2, "PrimaryText on Surface2", MinTextContrast, errors)
            ' Secondary text gets the lower large-text floor of 3.0. Disabled text gets 2.2 and is
            ' only checked against Surface0.
            ValidateContrast(textColors.SecondaryText, neutrals.Surface0, "SecondaryText on Surface0", MinLargeTextContrast, errors)
            ValidateContrast(textColors.SecondaryText, neutrals.Surface1, "SecondaryText on Surface1", MinLargeTextContrast, errors)
            ValidateContrast(textColors.DisabledText, neutrals.Surface0, "DisabledText on Surface0", MinDisabledTextContrast, errors)
            ValidateContrast(textColors.OnBrandPrimaryText, brand.BrandPrimary, "OnBrandPrimaryText on BrandPrimary", MinTextContrast, errors)
            ValidateContrast(textColors.OnBrandPrimaryStrongText, brand.BrandPrimaryStrong, "OnBrandPrimaryStrongText on BrandPrimaryStrong", MinTextContrast, errors)

            ' The foundation surface gradient is checked separately from the neutral surfaces,
            ' because primary text may sit on either.
            ValidateContrast(textColors.PrimaryText, surface.SurfaceTop, "PrimaryText on SurfaceTop", MinTextContrast, errors)
            ValidateContrast(textColors.PrimaryText, surface.SurfaceMid, "PrimaryText on SurfaceMid", MinTextContrast, errors)
            ValidateContrast(textColors.PrimaryText, surface.SurfaceBot, "PrimaryText on SurfaceBot", MinTextContrast, errors)

            ' Each border is composited onto the surface it is drawn over before being measured. A
            ' faint translucent border is judged by how it actually renders, not by its raw RGB.
            ValidateCompositeSeparation(surface.BorderOuter, surface.SurfaceTop, "BorderOuter over SurfaceTop", MinBorderDistance, MinBorderLuminanceDelta, errors)
            ValidateCompositeSeparation(surface.BorderInner, surface.SurfaceMid, "BorderInner over SurfaceMid", MinBorderDistance, MinBorderLuminanceDelta, errors)
            ValidateCompositeSeparation(neutrals.BorderSubtle, neutrals.Surface0, "BorderSubtle over Surface0", MinBorderDistance, MinBorderLuminanceDelta, errors)
            ValidateCompositeSeparation(neutrals.BorderDefault, neutrals.Surface1, "BorderDefault over Surface1", MinBorderDistance, MinBorderLuminanceDelta, errors)
            ValidateCompositeSeparation(neutrals.BorderStrong, neutrals.Surface2, "BorderStrong over Surface2", MinBorderDistance, MinBorderLuminanceDelta, errors)
            ' The wash gets looser limits (distance 5, delta 0.01) than the borders, since it only
            ' needs to be just visible over SurfaceMid.
            ValidateCompositeSeparation(surface.MaterialWash, surface.SurfaceMid, "MaterialWash over SurfaceMid", 5.0R, 0.01R, errors)

            ' Enabled interaction layers are measured after being composited over Surface1. The
            ' focus ring gets the strictest limits (10 and 0.02), so it stands out most.
            If interaction.Hover.Fill.Enabled Then
                ValidateCompositeSeparation(interaction.Hover.Fill.Color, neutrals.Surface1, "Hover.Fill over Surface1", 6.0R, 0.01R, errors)
            End If
            If interaction.Pressed.Fill.Enabled Then
                ValidateCompositeSeparation(interaction.Pressed.Fill.Color, neutrals.Surface1, "Pressed.Fill over Surface1", MinSurfaceStepDistance, 0.015R, errors)
            End If
            If interaction.Selected.Fill.Enabled Then
                ValidateCompositeSeparation(interaction.Selected.Fill.Color, neutrals.Surface1, "Selected.Fill over Surface1", MinSurfaceStepDistance, 0.015R, errors)
            End If
            If interaction.Focused.Ring.Enabled Then
                ValidateCompositeSeparation(interaction.Focused.Ring.Color, neutrals.Surface1, "Focused.Ring over Surface1", 10.0R, 0.02R, errors)
            End If
            If interaction.Selected.Ring.Enabled Then
                ValidateCompositeSeparation(interaction.Selected.Ring.Color, neutrals.Surface1, "Selected.Ring over Surface1", MinSurfaceStepDistance, 0.015R, errors)
            End If
            If interaction.Focused.Ring.Enabled AndAlso interaction.DisabledFill.Enabled Then
                ValidateDistinctEnough(interaction.Focused.Ring.Color, interaction.DisabledFill.Color, "FocusedRing vs DisabledFill", MinDifferentiationDistance, errors)
            End If

            ' These two pairs compare raw colors without compositing, so the alpha of BrandPrimary
            ' and ShadowBase has no effect here.
            ValidateDistinctEnough(brand.BrandPrimary, neutrals.Surface0, "BrandPrimary vs Surface0", MinDifferentiationDistance, errors)
            ValidateDistinctEnough(brand.BrandPrimaryStrong, surface.ShadowBase, "BrandPrimaryStrong vs ShadowBase", MinSurfaceStepDistance, errors)
            ' A plain luminance gap of at least 0.2 is required on top of the contrast ratio
            ' above.
            ValidatePerceptualDifference(textColors.PrimaryText, neutrals.Surface0, "PrimaryText vs Surface0", MinTextLuminanceDelta, errors)
            ValidatePerceptualDifference(textColors.PrimaryText, surface.SurfaceTop, "PrimaryText vs SurfaceTop", MinTextLuminanceDelta, errors)
        End Sub

        ''' <summary>
        ''' Appends a message instead of throwing, so every remaining check still runs and adds its
        ''' own errors.
        ''' </summary>
        Private Shared Sub ValidateRequiredColor(color As SKColor, name As String, errors As List(Of String))
            If IsClearlyInvalidColor(color) Then
                errors.Add($"Color '{name}' is invalid or empty.")
            End If
        End Sub

        ''' <summary>
        ''' Chains the presence check and the text alpha floor. A fully empty text color therefore
        ''' yields two messages.
        ''' </summary>
        Private Shared Sub ValidateRequiredTextColor(color As SKColor, name As String, errors As List(Of String))
            ValidateRequiredColor(color, name, errors)
            ValidateMinimumAlpha(color, name, MinTextAlphaByte, errors)
        End Sub

        ''' <summary>
        ''' The comparison is on the raw alpha byte, with no compositing. Alpha exactly equal to the
        ''' minimum passes.
        ''' </summary>
        Private Shared Sub ValidateMinimumAlpha(color As SKColor, name As String, minimumAlpha As Byte, errors As List(Of String))
            If color.Alpha < minimumAlpha Then
                errors.Add($"Color '{name}' alpha is too low. Alpha={color.Alpha}, required>={minimumAlpha}.")
            End If
        End Sub

        ''' <summary>
        ''' Only a color whose four channels are all zero, fully transparent black, counts as
        ''' missing. A transparent color with any nonzero RGB channel passes this check.
        ''' </summary>
        Private Shared Function IsClearlyInvalidColor(color As SKColor) As Boolean
            Return color.Alpha = 0 AndAlso color.Red = 0 AndAlso color.Green = 0 AndAlso color.Blue = 0
        End Function

        ''' <summary>
        ''' The message prints the measured distance to two decimals next to the threshold, so a
        ''' theme author can see how far off the pair is.
        ''' </summary>
        Private Shared Sub ValidateDistinctEnough(a As SKColor, b As SKColor, pairName As String, minDistance As Double, errors As List(Of String))
            Dim distance As Double = ColorDistance(a, b)
            If distance < minDistance Then
                errors.Add($"Colors '{pairName}' are too similar. Distance={distance:F2}, required>={minDistance:F2}.")
            End If
        End Sub

        ''' <summary>
        ''' Compares the absolute luminance gap, so the order of a and b and which one is lighter do
        ''' not matter. Alpha is ignored.
        ''' </summary>
        Private Shared Sub ValidatePerceptualDifference(a As SKColor, b As SKColor, pairName As String, minLuminanceDelta As Double, errors As List(Of String))
            Dim delta As Double = Math.Abs(RelativeLuminance(a) - RelativeLuminance(b))
            If delta < minLuminanceDelta Then
                errors.Add($"Colors '{pairName}' are too close perceptually. LuminanceDelta={delta:F4}, required>={minLuminanceDelta:F4}.")
            End If
        End Sub

        ''' <summary>
        ''' The foreground is first composited over the background, so translucent text is judged by
        ''' the color it actually shows. The background's own alpha is not composited onto anything,
        ''' and RelativeLuminance ignores it.
        ''' </summary>
        Private Shared Sub ValidateContrast(foreground As SKColor, background As SKColor, pairName As String, minContrast As Double, errors As List(Of String))
            Dim composited As SKColor = CompositeOver(foreground, background)
            Dim ratio As Double = ContrastRatio(composited, background)
            If ratio < minContrast Then
                errors.Add($"Contrast for '{pairName}' is too low. Ratio={ratio:F2}, required>={minContrast:F2}.")
            End If
        End Sub

        ''' <summary>
        ''' Runs both tests on the composited color and reports each separately. One pair can
        ''' therefore add two messages.
        ''' </summary>
        Private Shared Sub ValidateCompositeSeparation(foreground As SKColor, background As SKColor, pairName As String, minDistance As Double, minLuminanceDelta As Double, errors As List(Of String))
            Dim composited As SKColor = CompositeOver(foreground, background)
            Dim distance As Double = ColorDistance(composited, background)
            Dim perceptualDelta As Double = Math.Abs(RelativeLuminance(composited) - RelativeLuminance(background))
            If distance < minDistance Then
                errors.Add($"Composite separation for '{pairName}' is too weak. Distance={distance:F2}, required>={minDistance:F2}.")
            End If
            If perceptualDelta < minLuminanceDelta Then
                errors.Add($"Composite luminance separation for '{pairName}' is too weak. LuminanceDelta={perceptualDelta:F4}, required>={minLuminanceDelta:F4}.")
            End If
        End Sub

        ''' <summary>
        ''' c4 is optional so the same check serves the four neutral surfaces and the three-stop
        ''' gradient. The error message reports only the label, not the luminance values.
        ''' </summary>
        Private Shared Sub ValidateSurfaceOrderingMonotonic(c1 As SKColor, c2 As SKColor, c3 As SKColor, c4 As SKColor?, label As String, errors As List(Of String))
            Dim luminances As New List(Of Double) From {RelativeLuminance(c1), RelativeLuminance(c2), RelativeLuminance(c3)}
            If c4.HasValue Then luminances.Add(RelativeLuminance(c4.Value))

            If Not IsStrictlyMonotonic(luminances) Then
                errors.Add($"'{label}' must have a clear luminance progression. Current sequence is not monotonic.")
            End If
        End Sub

        ''' <summary>
        ''' Returns True only when every neighbor strictly rises or every neighbor strictly falls.
        ''' For example, [0.1, 0.2, 0.3] passes, [0.3, 0.2, 0.1] passes, and [0.1, 0.1, 0.2] fails
        ''' because the tie clears both flags.
        ''' </summary>
        Private Shared Function IsStrictlyMonotonic(values As IList(Of Double)) As Boolean
            If values Is Nothing Then Throw New ArgumentNullException(NameOf(values))
            ' Zero or one value counts as monotonic, so the loop below always has a previous
            ' element.
            If values.Count < 2 Then Return True

            Dim increasing As Boolean = True
            Dim decreasing As Boolean = True

            For i As Integer = 1 To values.Count - 1
                If values(i) <= values(i - 1) Then increasing = False
                If values(i) >= values(i - 1) Then decreasing = False
            Next

            Return increasing OrElse decreasing
        End Function

        ''' <summary>
        ''' Rejects a transparent or bright shadow base. Mid grey (128,128,128) has luminance of
        ''' about 0.216 and passes, while (170,170,170) reaches about 0.402 and fails.
        ''' </summary>
        Private Shared Sub ValidateShadowSanity(shadow As SKColor, name As String, errors As List(Of String))
            If shadow.Alpha = 0 Then
                errors.Add($"'{name}' cannot be fully transparent.")
            End If

            Dim luminance As Double = RelativeLuminance(shadow)
            If luminance > 0.35R Then
                errors.Add($"'{name}' is too bright for a shadow base. Luminance={luminance:F4}, recommended<=0.35.")
            End If
        End Sub

        ''' <summary>
        ''' Adds half the luminance gap, scaled to 0..255, to the Euclidean RGB distance. Pairs that
        ''' differ in brightness therefore score higher than pairs that differ only in hue. Alpha is
        ''' ignored.
        ''' </summary>
        Private Shared Function ColorDistance(a As SKColor, b As SKColor) As Double
            Dim red As Double = CDbl(a.Red) - CDbl(b.Red)
            Dim green As Double = CDbl(a.Green) - CDbl(b.Green)
            Dim blue As Double = CDbl(a.Blue) - CDbl(b.Blue)
            Dim rgbDistance As Double = Math.Sqrt(red * red + green * green + blue * blue)
            Dim luminancePenalty As Double = Math.Abs(RelativeLuminance(a) - RelativeLuminance(b)) * 255.0R
            Return rgbDistance + luminancePenalty * 0.5R
        End Function

        ''' <summary>
        ''' Uses (lighter + 0.05) / (darker + 0.05), so the argument order does not matter. White
        ''' against black gives 1.05 / 0.05 = 21, and white against mid grey 128 gives about 3.95.
        ''' </summary>
        Private Shared Function ContrastRatio(a As SKColor, b As SKColor) As Double
            Dim luminanceA As Double = RelativeLuminance(a)
            Dim luminanceB As Double = RelativeLuminance(b)
            Dim lighter As Double = Math.Max(luminanceA, luminanceB)
            Dim darker As Double = Math.Min(luminanceA, luminanceB)
            Return (lighter + 0.05R) / (darker + 0.05R)
        End Function

        ''' <summary>
        ''' Weights the linearized sRGB channels 0.2126, 0.7152 and 0.0722, so green dominates. The
        ''' result runs from 0 to 1 and ignores alpha.
        ''' </summary>
        Private Shared Function RelativeLuminance(color As SKColor) As Double
            Dim red As Double = Linearize(CDbl(color.Red) / 255.0R)
            Dim green As Double = Linearize(CDbl(color.Green) / 255.0R)
            Dim blue As Double = Linearize(CDbl(color.Blue) / 255.0R)
            Return 0.2126R * red + 0.7152R * green + 0.0722R * blue
        End Function

        ''' <summary>
        ''' This is the sRGB transfer function. Values up to 0.04045 are scaled linearly, so 10/255
        ''' gives about 0.0030, and larger values follow the 2.4 power curve, so 128/255 gives about
        ''' 0.216.
        ''' </summary>
        Private Shared Function Linearize(channel As Double) As Double
            If channel <= 0.04045R Then Return channel / 12.92R
            Return Math.Pow((channel + 0.055R) / 1.055R, 2.4R)
        End Function

        ''' <summary>
        ''' Source-over blending with straight, non-premultiplied channels, with the result divided
        ''' back by the output alpha. For example, white at alpha 128 over opaque black gives out
        ''' alpha 1 and red 0.502, which is (128,128,128,255).
        ''' </summary>
        Private Shared Function CompositeOver(foreground As SKColor, background As SKColor) As SKColor
            Dim fg As Double = CDbl(foreground.Alpha) / 255.0R
            Dim bg As Double = CDbl(background.Alpha) / 255.0R
            Dim outAlpha As Double = fg + bg * (1.0R - fg)
            ' When both inputs are fully transparent, the output alpha is 0. Returning here avoids
            ' the divisions by zero below.
            If outAlpha <= 0R Then Return New SKColor(0, 0, 0, 0)

            Dim fr As Double = CDbl(foreground.Red) / 255.0R
            Dim fgGreen As Double = CDbl(foreground.Green) / 255.0R
            Dim fb As Double = CDbl(foreground.Blue) / 255.0R
            Dim br As Double = CDbl(background.Red) / 255.0R
            Dim bgGreen As Double = CDbl(background.Green) / 255.0R
            Dim bb As Double = CDbl(background.Blue) / 255.0R

            Dim outR As Double = (fr * fg + br * bg * (1.0R - fg)) / outAlpha
            Dim outG As Double = (fgGreen * fg + bgGreen * bg * (1.0R - fg)) / outAlpha
            Dim outB As Double = (fb * fg + bb * bg * (1.0R - fg)) / outAlpha
            Return New SKColor(ToByte(outR * 255.0R), ToByte(outG * 255.0R), ToByte(outB * 255.0R), ToByte(outAlpha * 255.0R))
        End Function

        ''' <summary>
        ''' Clamps to 0..255 before converting, so small floating-point excess cannot overflow
        ''' CByte. Halves round away from zero, so 127.5 becomes 128.
        ''' </summary>
        Private Shared Function ToByte(value As Double) As Byte
            If value <= 0R Then Return 0
            If value >= 255R Then Return 255
            Return CByte(Math.Round(value, MidpointRounding.AwayFromZero))
        End Function

        ''' <summary>
        ''' An empty list means the checks passed and nothing is thrown. Otherwise one exception
        ''' carries the header and every collected message.
        ''' </summary>
        Private Shared Sub ThrowIfAny(errors As List(Of String), header As String)
            If errors Is Nothing Then Throw New ArgumentNullException(NameOf(errors))
            If errors.Count = 0 Then Return
            Throw New InvalidOperationException(BuildMessage(header, errors))
        End Sub

        ''' <summary>
        ''' Puts the header on the first line and each error on its own " - " prefixed line, joined
        ''' with the platform newline.
        ''' </summary>
        Private Shared Function BuildMessage(header As String, errors As List(Of String)) As String
            Dim lines As New List(Of String)()
            lines.Add(header)
            For i As Integer = 0 To errors.Count - 1
                lines.Add($" - {errors(i)}")
            Next
            Return String.Join(Environment.NewLine, lines)
        End Function
    End Class
End Namespace
