Option Strict On
Option Explicit On
Option Infer Off

Imports JalriRex.Theming

Namespace JalriRex.Values
    ''' <summary>
    ''' Shared lookup tables of rendering strengths for each surface family and background preset.
    ''' The private constructor stops instances from being created.
    ''' </summary>
    Friend NotInheritable Class SurfaceIntensityProfiles

        ''' <summary>
        ''' All members are Shared, so callers reach the tables only through ResolveAcrylic and
        ''' ResolveBackground, with no instance to create or hold.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' ResolveBackground names only the last two presets. PremiumOfficeRenleVel, and
        ''' any value cast from an integer outside this enum, use its Case Else branch.
        ''' </summary>
        Friend Enum ThemePreset
            ''' <summary>
            ''' Because this member is 0, a ThemePreset variable that was never assigned holds this
            ''' value and resolves through the Case Else branch of ResolveBackground.
            ''' </summary>
            PremiumOfficeRenleVel = 0
            ''' <summary>
            ''' Has its own branch in ResolveBackground. Compared with the Case Else values, it has
            ''' a higher top lift and noise alpha and a smaller vignette radius.
            ''' </summary>
            GreenOceanRenleVel = 1
            DarkBlueNightSkyRenleVel = 2
        End Enum

        ''' <summary>
        ''' After ResolveAcrylic, every Single field lies in 0..1. BodyGlowStrength and
        ''' SheenStrength are 0 whenever their Use flag is False.
        ''' </summary>
        Friend Structure AcrylicSurfaceIntensityProfile
            ''' <summary>
            ''' NormalizeAcrylic reads this flag after clamping and sets BodyGlowStrength to 0 when
            ''' it is False, whatever strength a branch assigned.
            ''' </summary>
            Public UseBodyGlow As Boolean
            Public BodyGlowStrength As Single

            ''' <summary>
            ''' Has the same role for SheenStrength as UseBodyGlow has for BodyGlowStrength.
            ''' SheenHeightMul is not tied to this flag and keeps its value when the sheen is off.
            ''' </summary>
            Public UseTopSheen As Boolean
            Public SheenStrength As Single
            ''' <summary>
            ''' Clamped to 0..1 like the strengths. The largest value any case sets is 0.82, for
            ''' TextBox and ComboBox, so clamping never shortens a configured height.
            ''' </summary>
            Public SheenHeightMul As Single

            ''' <summary>
            ''' These four border and band values are clamped to 0..1 only. No flag zeroes them, so
            ''' a case that disables glow and sheen still keeps its borders.
            ''' </summary>
            Public OuterBorderStrength As Single
            Public InnerBorderStrength As Single

            Public TopBandEmphasis As Single
            Public BottomAnchorStrength As Single
        End Structure

        ''' <summary>
        ''' Byte alphas are 0..255. Fractional fields are clamped to 0..1 by NormalizeBackground.
        ''' Frequencies, octaves, grain scale and VignetteRadiusFactor are kept strictly positive.
        ''' </summary>
        Friend Structure BackgroundIntensityProfile
            ''' <summary>
            ''' Clamped to 0..1 by NormalizeBackground. For example, 1.2 would become 1 and NaN
            ''' would become 0.
            ''' </summary>
            Public TopLift As Single
            Public BottomCool As Single
            ''' <summary>
            ''' Not passed through any helper in NormalizeBackground, so the value a branch assigns
            ''' is the value returned.
            ''' </summary>
            Public VignetteAlpha As Byte

            ''' <summary>
            ''' NormalizeBackground never reads this flag. The noise alpha, frequency and octaves
            ''' are normalized the same way whether noise is enabled or not.
            ''' </summary>
            Public NoiseEnabled As Boolean
            Public NoiseAlpha As Byte
            Public NoiseFrequency As Single
            ''' <summary>
            ''' Integer count. Zero or negative becomes 2 through SafePositiveInt, so a profile
            ''' never reports zero octaves.
            ''' </summary>
            Public NoiseOctaves As Integer

            Public OverlayTintStrength As Single
            Public OverlayTintMix As Single
            ''' <summary>
            ''' ClampByte passes this Byte through unchanged, so it keeps exactly the value the
            ''' branch assigned.
            ''' </summary>
            Public OverlayGrainAlpha As Byte
            ''' <summary>
            ''' Replaced by 1.0 when it is zero, negative, NaN or infinite. A positive value passes
            ''' through unchanged, even above 1.
            ''' </summary>
            Public OverlayGrainScale As Single
            Public OverlayNoiseFrequency As Single
            Public OverlayNoiseOctaves As Integer

            Public VignetteRadiusFactor As Single
            Public TopGlowHeightBias As Single
            Public VignetteCenterLiftMul As Single
            ''' <summary>
            ''' After normalization VignetteInnerStopMax is at least this value. The three presets
            ''' set base 0.7, 0.7 and 0.72 against max 0.87, 0.86 and 0.88, so the raise never
            ''' occurs for them.
            ''' </summary>
            Public VignetteInnerStopBase As Single
            Public VignetteInnerStopLiftMul As Single
            Public VignetteInnerStopMax As Single
        End Structure

        ''' <summary>
        ''' Starts from CreateDefaultAcrylic, so any family not listed below gets those default
        ''' values. The result always passes through NormalizeAcrylic.
        ''' </summary>
        Friend Shared Function ResolveAcrylic(fam As CommonEnums.SurfaceFamily) As AcrylicSurfaceIntensityProfile
            ' Every case below assigns all nine fields, so the defaults only survive for families
            ' that have no case of their own.
            Dim p As AcrylicSurfaceIntensityProfile = CreateDefaultAcrylic()

            ' There is no Case Else. A family that matches no case, including a value cast from an
            ' out-of-range integer, keeps every CreateDefaultAcrylic value unchanged.
            Select Case fam
                Case CommonEnums.SurfaceFamily.PanelShell
                    p.UseBodyGlow = True
                    p.BodyGlowStrength = 0.3F

                    p.UseTopSheen = True
                    p.SheenStrength = 0.22F
                    p.SheenHeightMul = 0.54F

                    p.OuterBorderStrength = 0.48F
                    p.InnerBorderStrength = 0.4F

                    p.TopBandEmphasis = 0.28F
                    p.BottomAnchorStrength = 0.2F

                ' These preview-card parts get lighter values than PreviewCard itself, which is
                ' grouped with Card below. For example, the glow is 0.14 here against 0.24 there.
                Case CommonEnums.SurfaceFamily.PreviewCardToolbarButton,
                     CommonEnums.SurfaceFamily.PreviewCardToolbar,
                     CommonEnums.SurfaceFamily.PreviewCardViewport
                    p.UseBodyGlow = True
                    p.BodyGlowStrength = 0.14F

                    p.UseTopSheen = True
                    p.SheenStrength = 0.14F
                    p.SheenHeightMul = 0.48F

                    p.OuterBorderStrength = 0.26F
                    p.InnerBorderStrength = 0.24F

                    p.TopBandEmphasis = 0.18F
                    p.BottomAnchorStrength = 0.16F

                Case CommonEnums.SurfaceFamily.Card,
                     CommonEnums.SurfaceFamily.PreviewCard
                    p.UseBodyGlow = True
                    p.BodyGlowStrength = 0.24F

                    p.UseTopSheen = True
                    p.SheenStrength = 0.22F
                    p.SheenHeightMul = 0.52F

                    p.OuterBorderStrength = 0.34F
                    p.InnerBorderStrength = 0.36F

                    p.TopBandEmphasis = 0.32F
                    p.BottomAnchorStrength = 0.24F

                ' This group has the strongest body glow of any case, 0.34. Its outer border of
                ' 0.5 ties with ButtonDravolio for the highest.
                Case CommonEnums.SurfaceFamily.Fenster,
                CommonEnums.SurfaceFamily.DropDown,
                CommonEnums.SurfaceFamily.Menu,
                CommonEnums.SurfaceFamily.ContextMenu,
                CommonEnums.SurfaceFamily.DropDownMenu,
                CommonEnums.SurfaceFamily.ListBox
                    p.UseBodyGlow = True
                    p.BodyGlowStrength = 0.34F

                    p.UseTopSheen = True
                    p.SheenStrength = 0.22F
                    p.SheenHeightMul = 0.56F

                    p.OuterBorderStrength = 0.5F
                    p.InnerBorderStrength = 0.42F

                    p.TopBandEmphasis = 0.26F
                    p.BottomAnchorStrength = 0.18F

                Case CommonEnums.SurfaceFamily.Toast
                    p.UseBodyGlow = True
                    p.BodyGlowStrength = 0.22F

                    p.UseTopSheen = True
                    p.SheenStrength = 0.18F
                    p.SheenHeightMul = 0.48F

                    p.OuterBorderStrength = 0.42F
                    p.InnerBorderStrength = 0.34F

                    p.TopBandEmphasis = 0.24F
                    p.BottomAnchorStrength = 0.18F

                Case CommonEnums.SurfaceFamily.GroupBox,
                     CommonEnums.SurfaceFamily.GroupBoxTitlePlate
                    p.UseBodyGlow = True
                    p.BodyGlowStrength = 0.18F

                    p.UseTopSheen = True
                    p.SheenStrength = 0.16F
                    p.SheenHeightMul = 0.5F

                    p.OuterBorderStrength = 0.34F
                    p.InnerBorderStrength = 0.3F

                    p.TopBandEmphasis = 0.2F
                    p.BottomAnchorStrength = 0.18F

                Case CommonEnums.SurfaceFamily.Tooltip
                    ' The strength is set to 0 here as well as the flag, although NormalizeAcrylic
                    ' would force it to 0 anyway.
                    p.UseBodyGlow = False
                    p.BodyGlowStrength = 0.0F

                    p.UseTopSheen = True
                    p.SheenStrength = 0.1F
                    p.SheenHeightMul = 0.42F

                    p.OuterBorderStrength = 0.26F
                    p.InnerBorderStrength = 0.2F

                    p.TopBandEmphasis = 0.12F
                    p.BottomAnchorStrength = 0.14F

                ' The borders here are 0.1. Only SegmentedControl sets lower ones.
                Case CommonEnums.SurfaceFamily.ScrollBar
                    p.UseBodyGlow = False
                    p.BodyGlowStrength = 0.0F

                    ' Sheen is off, so NormalizeAcrylic keeps SheenStrength at 0. SheenHeightMul
                    ' 0.7 is kept but has no visible strength behind it.
                    p.UseTopSheen = False
                    p.SheenStrength = 0.0F
                    p.SheenHeightMul = 0.7F

                    p.OuterBorderStrength = 0.1F
                    p.InnerBorderStrength = 0.1F

                    p.TopBandEmphasis = 0.08F
                    p.BottomAnchorStrength = 0.12F

                ' The border strengths of 0.44 and 0.42 are high next to a body glow of only 0.12,
                ' so this group leans on edges rather than glow.
                Case CommonEnums.SurfaceFamily.Row,
                   CommonEnums.SurfaceFamily.ListSurface
                    p.UseBodyGlow = True
                    p.BodyGlowStrength = 0.12F

                    p.UseTopSheen = True
                    p.SheenStrength = 0.12F
                    p.SheenHeightMul = 0.54F

                    p.OuterBorderStrength = 0.44F
                    p.InnerBorderStrength = 0.42F

                    p.TopBandEmphasis = 0.14F
                    p.BottomAnchorStrength = 0.22F

                Case CommonEnums.SurfaceFamily.ColorPicker,
                     CommonEnums.SurfaceFamily.ColorPickerPreview,
                     CommonEnums.SurfaceFamily.ColorPickerSVBox,
                     CommonEnums.SurfaceFamily.ColorPickerHueBar,
                     CommonEnums.SurfaceFamily.ColorPickerSlot,
                     CommonEnums.SurfaceFamily.ColorPickerSwatch,
                     CommonEnums.SurfaceFamily.ColorPickerMarker
                    p.UseBodyGlow = True
                    p.BodyGlowStrength = 0.22F

                    p.UseTopSheen = True
                    p.SheenStrength = 0.18F
                    p.SheenHeightMul = 0.52F

                    p.OuterBorderStrength = 0.38F
                    p.InnerBorderStrength = 0.34F

                    p.TopBandEmphasis = 0.24F
                    p.BottomAnchorStrength = 0.2F

                ' Has the highest sheen strength of any case, 0.24, with a shorter sheen height of
                ' 0.44.
                Case CommonEnums.SurfaceFamily.ButtonDravolio
                    p.UseBodyGlow = True
                    p.BodyGlowStrength = 0.24F

                    p.UseTopSheen = True
                    p.SheenStrength = 0.24F
                    p.SheenHeightMul = 0.44F

                    p.OuterBorderStrength = 0.5F
                    p.InnerBorderStrength = 0.3F

                    p.TopBandEmphasis = 0.3F
                    p.BottomAnchorStrength = 0.28F

                Case CommonEnums.SurfaceFamily.ButtonTal
                    p.UseBodyGlow = True
                    p.BodyGlowStrength = 0.14F

                    p.UseTopSheen = True
                    p.SheenStrength = 0.18F
                    p.SheenHeightMul = 0.48F

                    p.OuterBorderStrength = 0.34F
                    p.InnerBorderStrength = 0.22F

                    p.TopBandEmphasis = 0.18F
                    p.BottomAnchorStrength = 0.18F

                ' From here on, the cases other than Tile and TileBox turn the body glow off. The
                ' explicit 0.0 matches what NormalizeAcrylic would produce from the False flag.
                Case CommonEnums.SurfaceFamily.Chip
                    p.UseBodyGlow = False
                    p.BodyGlowStrength = 0.0F

                    p.UseTopSheen = True
                    p.SheenStrength = 0.16F
                    p.SheenHeightMul = 0.5F

                    p.OuterBorderStrength = 0.26F
                    p.InnerBorderStrength = 0.24F

                    p.TopBandEmphasis = 0.2F
                    p.BottomAnchorStrength = 0.16F

                ' The sheen is weak at 0.1 but tall at 0.68, and the bottom anchor of 0.26 is
                ' stronger than the top band of 0.14.
                Case CommonEnums.SurfaceFamily.TopBar,
                     CommonEnums.SurfaceFamily.SelectorItem
                    p.UseBodyGlow = False
                    p.BodyGlowStrength = 0.0F

                    p.UseTopSheen = True
                    p.SheenStrength = 0.1F
                    p.SheenHeightMul = 0.68F

                    p.OuterBorderStrength = 0.26F
                    p.InnerBorderStrength = 0.2F

                    p.TopBandEmphasis = 0.14F
                    p.BottomAnchorStrength = 0.26F

                Case CommonEnums.SurfaceFamily.Tile, CommonEnums.SurfaceFamily.TileBox
                    p.UseBodyGlow = True
                    p.BodyGlowStrength = 0.24F

                    p.UseTopSheen = True
                    p.SheenStrength = 0.2F
                    p.SheenHeightMul = 0.52F

                    p.OuterBorderStrength = 0.4F
                    p.InnerBorderStrength = 0.4F

                    p.TopBandEmphasis = 0.28F
                    p.BottomAnchorStrength = 0.22F

                Case CommonEnums.SurfaceFamily.ToggleSwitch
                    p.UseBodyGlow = False
                    p.BodyGlowStrength = 0.0F

                    p.UseTopSheen = True
                    p.SheenStrength = 0.14F
                    p.SheenHeightMul = 0.5F

                    p.OuterBorderStrength = 0.18F
                    p.InnerBorderStrength = 0.14F

                    p.TopBandEmphasis = 0.16F
                    p.BottomAnchorStrength = 0.14F

                Case CommonEnums.SurfaceFamily.SegmentedControl
                    p.UseBodyGlow = False
                    p.BodyGlowStrength = 0.0F

                    p.UseTopSheen = True
                    p.SheenStrength = 0.16F
                    p.SheenHeightMul = 0.52F

                    ' Both borders are 0.08, the lowest border strengths set by any case.
                    p.OuterBorderStrength = 0.08F
                    p.InnerBorderStrength = 0.08F

                    p.TopBandEmphasis = 0.2F
                    p.BottomAnchorStrength = 0.16F

                Case CommonEnums.SurfaceFamily.TabStrip
                    p.UseBodyGlow = False
                    p.BodyGlowStrength = 0.0F

                    p.UseTopSheen = True
                    p.SheenStrength = 0.12F
                    p.SheenHeightMul = 0.56F

                    p.OuterBorderStrength = 0.18F
                    p.InnerBorderStrength = 0.14F

                    p.TopBandEmphasis = 0.14F
                    p.BottomAnchorStrength = 0.12F

                Case CommonEnums.SurfaceFamily.TabItem
                    p.UseBodyGlow = False
                    p.BodyGlowStrength = 0.0F

                    p.UseTopSheen = True
                    p.SheenStrength = 0.17F
                    p.SheenHeightMul = 0.48F

                    p.OuterBorderStrength = 0.24F
                    p.InnerBorderStrength = 0.22F

                    p.TopBandEmphasis = 0.22F
                    p.BottomAnchorStrength = 0.16F

                ' Has the tallest sheen of any case, 0.82, with the glow off and a weak bottom
                ' anchor of 0.1.
                Case CommonEnums.SurfaceFamily.TextBox,
                     CommonEnums.SurfaceFamily.ComboBox
                    p.UseBodyGlow = False
                    p.BodyGlowStrength = 0.0F

                    p.UseTopSheen = True
                    p.SheenStrength = 0.2F
                    p.SheenHeightMul = 0.82F

                    p.OuterBorderStrength = 0.22F
                    p.InnerBorderStrength = 0.12F

                    p.TopBandEmphasis = 0.2F
                    p.BottomAnchorStrength = 0.1F

            End Select

            ' Every literal above already lies in 0..1, so clamping changes nothing here. The
            ' returned structure is a value copy that the caller can modify freely.
            Return NormalizeAcrylic(p)
        End Function

        ''' <summary>
        ''' p is a structure with no New, so every field starts at zero. Each branch must assign
        ''' every field. A field a branch forgets stays 0, or takes its SafePositive fallback in
        ''' NormalizeBackground.
        ''' </summary>
        Friend Shared Function ResolveBackground(preset As ThemePreset) As BackgroundIntensityProfile
            Dim p As BackgroundIntensityProfile

            Select Case preset
                ' Keeps the default noise frequency, octaves and tint mix, but sets TopLift 0.18,
                ' NoiseAlpha 12 and OverlayGrainAlpha 10, which are all above the Case Else
                ' values.
                Case ThemePreset.GreenOceanRenleVel
                    p.TopLift = 0.18F
                    p.BottomCool = 0.14F
                    ' CByte of an in-range integer literal is a plain conversion. A literal above
                    ' 255 would throw OverflowException when it runs.
                    p.VignetteAlpha = CByte(34)
                    p.NoiseEnabled = True
                    p.NoiseAlpha = CByte(12)
                    p.NoiseFrequency = 0.82F
                    p.NoiseOctaves = 2
                    p.OverlayTintStrength = 0.09F
                    p.OverlayTintMix = 0.28F
                    p.OverlayGrainAlpha = CByte(10)
                    p.OverlayGrainScale = 1.0F
                    p.OverlayNoiseFrequency = 0.9F
                    p.OverlayNoiseOctaves = 2
                    p.VignetteRadiusFactor = 0.9F
                    p.TopGlowHeightBias = 0.1F
                    p.VignetteCenterLiftMul = 0.2F
                    p.VignetteInnerStopBase = 0.7F
                    p.VignetteInnerStopLiftMul = 0.08F
                    p.VignetteInnerStopMax = 0.87F


                ' Has the strongest vignette alpha of the three presets, 38, together with the
                ' highest BottomCool of 0.16 and the highest NoiseFrequency of 0.86.
                Case ThemePreset.DarkBlueNightSkyRenleVel
                    p.TopLift = 0.16F
                    p.BottomCool = 0.16F
                    p.VignetteAlpha = CByte(38)
                    p.NoiseEnabled = True
                    p.NoiseAlpha = CByte(10)
                    p.NoiseFrequency = 0.86F
                    p.NoiseOctaves = 2
                    p.OverlayTintStrength = 0.08F
                    p.OverlayTintMix = 0.3F
                    p.OverlayGrainAlpha = CByte(9)
                    p.OverlayGrainScale = 1.0F
                    p.OverlayNoiseFrequency = 0.9F
                    p.OverlayNoiseOctaves = 2
                    p.VignetteRadiusFactor = 0.9F
                    p.TopGlowHeightBias = 0.08F
                    p.VignetteCenterLiftMul = 0.18F
                    p.VignetteInnerStopBase = 0.7F
                    p.VignetteInnerStopLiftMul = 0.08F
                    p.VignetteInnerStopMax = 0.86F

                ' Default branch. Its values are the same as the fallbacks NormalizeBackground
                ' uses.
                Case Else
                    ' Both PremiumOfficeRenleVel and any undefined preset value reach this branch,
                    ' so every call gets a fully assigned profile.
                    p.TopLift = 0.16F
                    p.BottomCool = 0.15F
                    p.VignetteAlpha = CByte(36)

                    p.NoiseEnabled = True
                    p.NoiseAlpha = CByte(8)
                    p.NoiseFrequency = 0.82F
                    p.NoiseOctaves = 2
                    p.OverlayTintStrength = 0.08F
                    p.OverlayTintMix = 0.28F
                    p.OverlayGrainAlpha = CByte(8)
                    p.OverlayGrainScale = 1.0F
                    p.OverlayNoiseFrequency = 0.88F
                    p.OverlayNoiseOctaves = 2
                    p.VignetteRadiusFactor = 0.92F
                    p.TopGlowHeightBias = 0.08F
                    p.VignetteCenterLiftMul = 0.2F
                    p.VignetteInnerStopBase = 0.72F
                    p.VignetteInnerStopLiftMul = 0.08F
                    p.VignetteInnerStopMax = 0.88F
            End Select

            ' Every value assigned by the three branches already meets the clamp, positivity and
            ' base/max rules, so normalization returns them unchanged. It only alters a value
            ' outside those ranges.
            Return NormalizeBackground(p)
        End Function

        ''' <summary>
        ''' Baseline for families with no case of their own, and the starting point that each case
        ''' overwrites.
        ''' </summary>
        Private Shared Function CreateDefaultAcrylic() As AcrylicSurfaceIntensityProfile
            ' Every value lies in 0..1 and both flags are True, so a family that falls through
            ' gets a visible glow of 0.2 and a sheen of 0.16.
            Return New AcrylicSurfaceIntensityProfile With {
                .UseBodyGlow = True,
                .BodyGlowStrength = 0.2F,
                .UseTopSheen = True,
                .SheenStrength = 0.16F,
                .SheenHeightMul = 0.44F,
                .OuterBorderStrength = 0.36F,
                .InnerBorderStrength = 0.26F,
                .TopBandEmphasis = 0.2F,
                .BottomAnchorStrength = 0.16F
            }
        End Function

        ''' <summary>
        ''' Clamps first, then zeroes disabled strengths. The zeroing comes last so that a disabled
        ''' effect ends at exactly 0 whatever value was clamped.
        ''' </summary>
        Private Shared Function NormalizeAcrylic(p As AcrylicSurfaceIntensityProfile) As AcrylicSurfaceIntensityProfile
            ' Each strength and multiplier goes through Clamp01 independently. For example, 1.3
            ' becomes 1, -0.1 becomes 0, and NaN becomes 0.
            p.BodyGlowStrength = Clamp01(p.BodyGlowStrength)
            p.SheenStrength = Clamp01(p.SheenStrength)
            p.SheenHeightMul = Clamp01(p.SheenHeightMul)
            p.OuterBorderStrength = Clamp01(p.OuterBorderStrength)
            p.InnerBorderStrength = Clamp01(p.InnerBorderStrength)
            p.TopBandEmphasis = Clamp01(p.TopBandEmphasis)
            p.BottomAnchorStrength = Clamp01(p.BottomAnchorStrength)

            ' Consumers can read the strength alone, because a disabled glow or sheen always
            ' reports 0.
            If Not p.UseBodyGlow Then p.BodyGlowStrength = 0.0F
            If Not p.UseTopSheen Then p.SheenStrength = 0.0F

            ' p arrived ByVal as a structure copy, so the changes above affect only the returned
            ' value, not the caller's variable.
            Return p
        End Function

        ''' <summary>
        ''' VignetteAlpha is left as assigned; its Byte type already bounds it to 0..255.
        ''' </summary>
        Private Shared Function NormalizeBackground(p As BackgroundIntensityProfile) As BackgroundIntensityProfile
            p.TopLift = Clamp01(p.TopLift)
            p.BottomCool = Clamp01(p.BottomCool)
            ' ClampByte returns its input, so this line, like the one for OverlayGrainAlpha,
            ' leaves the alpha as the branch set it.
            p.NoiseAlpha = ClampByte(p.NoiseAlpha)
            ' Zero, negative, NaN or infinite inputs become the fallback. Each fallback equals the
            ' Case Else value: 0.82, 2, 1.0, 0.88 and 0.92.
            p.NoiseFrequency = SafePositive(p.NoiseFrequency, 0.82F)
            ' Octave counts use the integer variant. For example, 0 or -3 becomes 2, while 4 stays
            ' 4.
            p.NoiseOctaves = SafePositiveInt(p.NoiseOctaves, 2)
            p.OverlayTintStrength = Clamp01(p.OverlayTintStrength)
            p.OverlayTintMix = Clamp01(p.OverlayTintMix)
            p.OverlayGrainAlpha = ClampByte(p.OverlayGrainAlpha)
            p.OverlayGrainScale = SafePositive(p.OverlayGrainScale, 1.0F)
            p.OverlayNoiseFrequency = SafePositive(p.OverlayNoiseFrequency, 0.88F)
            p.OverlayNoiseOctaves = SafePositiveInt(p.OverlayNoiseOctaves, 2)
            ' Kept positive only, not clamped to 1, so a radius factor above 1 passes through.
            p.VignetteRadiusFactor = SafePositive(p.VignetteRadiusFactor, 0.92F)
            ' The five vignette fractions are clamped before the base/max comparison below, so
            ' that comparison sees clamped values. For example, base 1.4 becomes 1, and then a max
            ' of 0.9 is raised to 1.
            p.TopGlowHeightBias = Clamp01(p.TopGlowHeightBias)
            p.VignetteCenterLiftMul = Clamp01(p.VignetteCenterLiftMul)
            p.VignetteInnerStopBase = Clamp01(p.VignetteInnerStopBase)
            p.VignetteInnerStopLiftMul = Clamp01(p.VignetteInnerStopLiftMul)
            p.VignetteInnerStopMax = Clamp01(p.VignetteInnerStopMax)
            ' Keeps VignetteInnerStopMax at or above VignetteInnerStopBase after clamping. For
            ' example, base 0.72 with max 0.6 gives max 0.72.
            If p.VignetteInnerStopMax < p.VignetteInnerStopBase Then
                ' Raising the max rather than lowering the base keeps the preset's inner-stop base
                ' exactly as clamped.
                p.VignetteInnerStopMax = p.VignetteInnerStopBase
            End If
            Return p
        End Function

        ''' <summary>
        ''' NaN and either infinity map to 0, not to the nearest bound, so +Infinity gives 0 while
        ''' 1.3 gives 1. The NaN test is needed because NaN fails both comparisons below and would
        ''' otherwise be returned.
        ''' </summary>
        Private Shared Function Clamp01(v As Single) As Single
            ' Non-finite values are rejected first. After that the two comparisons are reliable,
            ' because only finite numbers reach them.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            ' Worked values: -0.2 returns 0, 0.5 returns 0.5 unchanged, and 1.0 itself is returned
            ' as is, because the test is strictly greater than 1.
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

        ''' <summary>
        ''' A Byte already lies in 0..255, so the value passes through unchanged.
        ''' </summary>
        Private Shared Function ClampByte(v As Byte) As Byte
            Return v
        End Function

        ''' <summary>
        ''' The NaN test is needed because NaN &lt;= 0 is False and would otherwise be returned. v
        ''' &lt;= 0 also catches negative zero.
        ''' </summary>
        Private Shared Function SafePositive(v As Single, fallback As Single) As Single
            ' Unlike Clamp01, a non-finite input here gives the caller's fallback, not 0. For
            ' example, +Infinity with fallback 0.82 returns 0.82, and 0.5 returns 0.5.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v <= 0.0F Then Return fallback
            Return v
        End Function

        ''' <summary>
        ''' Zero or negative counts take the fallback.
        ''' </summary>
        Private Shared Function SafePositiveInt(v As Integer, fallback As Integer) As Integer
            ' Integer has no NaN or infinity, so the sign test alone decides. For example, 0 with
            ' fallback 2 returns 2.
            If v <= 0 Then Return fallback
            Return v
        End Function

    End Class
End Namespace
