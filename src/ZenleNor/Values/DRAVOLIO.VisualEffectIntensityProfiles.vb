' Maps each surface family to a set of acrylic effect strengths, and each theme preset to
' background shading, noise and vignette settings, returning both as value-type structures. Both
' resolvers follow the same path: they fill a structure with case-specific numbers, then pass it
' through a Normalize function. That function clamps fractions to 0 to 1, replaces non-positive
' frequencies, scales and octave counts with fallbacks, and enforces relations between fields.
' ResolveAcrylic starts from CreateDefaultAcrylic so that unlisted families still get values,
' while ResolveBackground sets every field in each branch. No state is kept between calls, because
' all members are Shared and the class cannot be instantiated.
Option Strict On
Option Explicit On
Option Infer Off


Namespace ZenleNor.Values

    ''' <summary>
    ''' Theme-Presets arbeiten über Profile.
    ''' Renderer arbeiten also indirekt über Profile.
    ''' Controls fragen Profile ab oder liefern bewusst Ausnahmen.
    ''' </summary>
    ''' <remarks>
    ''' Controls  →  holen Profile  →  definieren Ausnahmen  
    ''' Renderer  →  konsumieren Profile  →  färben nicht selbst  
    ''' Themes  →  liefern Profile  →  sind nur Presets
    ''' </remarks>
    Friend NotInheritable Class DRAVOLIOVisualEffectIntensityProfiles

        ''' <summary>
        ''' Only the two named signature presets have their own branch in ResolveBackground.
        ''' PremiumOfficeRenleVel, and any integer cast to this enum outside 0 to 2, get
        ''' the Case Else values.
        ''' </summary>
        Friend Enum ThemePreset
            PremiumOfficeRenleVel = 0
            GreenOceanRenleVel = 1
            DarkBlueNightSkyRenleVel = 2
        End Enum

        ''' <summary>
        ''' This is a value type, so ResolveAcrylic hands each caller its own copy. After
        ''' NormalizeAcrylic, every Single field lies in 0 to 1.
        ''' </summary>
        Friend Structure AcrylicSurfaceIntensityProfile
            ''' <summary>
            ''' When this is False, NormalizeAcrylic forces BodyGlowStrength to 0, whatever a case
            ''' assigned.
            ''' </summary>
            Friend UseBodyGlow As Boolean
            Friend BodyGlowStrength As Single

            ''' <summary>
            ''' When this is False, SheenStrength is forced to 0, but SheenHeightMul is kept and
            ''' only clamped.
            ''' </summary>
            Friend UseTopSheen As Boolean
            Friend SheenStrength As Single
            Friend SheenHeightMul As Single

            Friend OuterBorderStrength As Single
            Friend InnerBorderStrength As Single

            Friend TopBandEmphasis As Single
            Friend BottomAnchorStrength As Single
        End Structure

        ''' <summary>
        ''' This is also a value type. NormalizeBackground clamps its fractions to 0 to 1 and keeps
        ''' frequencies, scales and octave counts positive, but leaves VignetteAlpha and
        ''' NoiseEnabled as they were set.
        ''' </summary>
        Friend Structure BackgroundIntensityProfile
            Friend TopLift As Single
            Friend BottomCool As Single
            ''' <summary>
            ''' Neither NormalizeBackground nor its helpers touch this byte, so it reaches callers
            ''' exactly as the preset set it.
            ''' </summary>
            Friend VignetteAlpha As Byte

            Friend NoiseEnabled As Boolean
            Friend NoiseAlpha As Byte
            Friend NoiseFrequency As Single
            ''' <summary>
            ''' After normalization this is at least 1, because zero or negative counts become 2.
            ''' </summary>
            Friend NoiseOctaves As Integer

            Friend OverlayTintStrength As Single
            Friend OverlayTintMix As Single
            Friend OverlayGrainAlpha As Byte
            ''' <summary>
            ''' Forced to be positive, with a fallback of 1.0, but like the frequencies it has no
            ''' upper limit.
            ''' </summary>
            Friend OverlayGrainScale As Single
            Friend OverlayNoiseFrequency As Single
            Friend OverlayNoiseOctaves As Integer

            ''' <summary>
            ''' Kept positive but not capped at 1 by normalization, unlike the other vignette
            ''' fractions.
            ''' </summary>
            Friend VignetteRadiusFactor As Single
            Friend TopGlowHeightBias As Single
            Friend VignetteCenterLiftMul As Single
            ''' <summary>
            ''' Base, lift multiplier and max are each clamped to 0 to 1, and max is then raised to
            ''' base if it was lower.
            ''' </summary>
            Friend VignetteInnerStopBase As Single
            Friend VignetteInnerStopLiftMul As Single
            Friend VignetteInnerStopMax As Single
        End Structure

        ''' <summary>
        ''' Private, so the class is used only through its Shared functions.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Copies the defaults, overwrites fields in the branch for fam, then normalizes. A family
        ''' with no Case, including any value outside the listed members, keeps the
        ''' CreateDefaultAcrylic numbers.
        ''' </summary>
        Friend Shared Function ResolveAcrylic(fam As CommonEnums.SurfaceFamily) As AcrylicSurfaceIntensityProfile
            Dim p As AcrylicSurfaceIntensityProfile = CreateDefaultAcrylic()

            Select Case fam

                ' =================================================
                ' --- ROOT SHELLS
                ' =================================================
                Case CommonEnums.SurfaceFamily.PanelShell
                    ' Shells get strong borders (outer 0.48, inner 0.4) and a sheen over 0.54 of
                    ' the height. This is close to the window group but with less glow.
                    p.UseBodyGlow = True
                    p.BodyGlowStrength = 0.3F
                    p.UseTopSheen = True
                    p.SheenStrength = 0.22F
                    p.SheenHeightMul = 0.54F
                    p.OuterBorderStrength = 0.48F
                    p.InnerBorderStrength = 0.4F
                    p.TopBandEmphasis = 0.28F
                    p.BottomAnchorStrength = 0.2F

                ' =================================================
                ' --- INPUTS / FIELDS / CHOICE CONTROLS
                ' =================================================
                Case CommonEnums.SurfaceFamily.Input, CommonEnums.SurfaceFamily.ComboBox
                    ' These fields turn glow off. The sheen multiplier of 0.82 is the largest of
                    ' any case here, while the borders stay light at 0.22 and 0.12.
                    p.UseBodyGlow = False
                    p.BodyGlowStrength = 0.0F
                    p.UseTopSheen = True
                    p.SheenStrength = 0.2F
                    p.SheenHeightMul = 0.82F
                    p.OuterBorderStrength = 0.22F
                    p.InnerBorderStrength = 0.12F
                    p.TopBandEmphasis = 0.2F
                    p.BottomAnchorStrength = 0.1F

                ' =================================================
                ' --- BUTTON FAMILIES
                ' =================================================
                Case CommonEnums.SurfaceFamily.ButtonDravolio
                    ' The outer border of 0.5 ties with the window group for the highest value,
                    ' and BottomAnchorStrength 0.28 is the highest of all cases.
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
                    ' Every strength here is lower than the ButtonDravolio figures, though the
                    ' sheen covers a slightly taller 0.48 of the height against 0.44.
                    p.UseBodyGlow = True
                    p.BodyGlowStrength = 0.14F
                    p.UseTopSheen = True
                    p.SheenStrength = 0.18F
                    p.SheenHeightMul = 0.48F
                    p.OuterBorderStrength = 0.34F
                    p.InnerBorderStrength = 0.22F
                    p.TopBandEmphasis = 0.18F
                    p.BottomAnchorStrength = 0.18F

                ' =================================================
                ' --- LIST / GRID / ROW SURFACES
                ' =================================================
                Case CommonEnums.SurfaceFamily.ListSurface, CommonEnums.SurfaceFamily.Row, CommonEnums.SurfaceFamily.DataGrid
                    ' These data surfaces share one profile, with weak glow and sheen at 0.12 but
                    ' an inner border of 0.42, matching the window group's inner border.
                    p.UseBodyGlow = True
                    p.BodyGlowStrength = 0.12F
                    p.UseTopSheen = True
                    p.SheenStrength = 0.12F
                    p.SheenHeightMul = 0.54F
                    p.OuterBorderStrength = 0.44F
                    p.InnerBorderStrength = 0.42F
                    p.TopBandEmphasis = 0.14F
                    p.BottomAnchorStrength = 0.22F

                ' =================================================
                ' --- WINDOWS / MENUS / LISTBOX / FLY-OUTS / TOPLEVEL SURFACES
                ' =================================================
                Case CommonEnums.SurfaceFamily.Fenster,
                    CommonEnums.SurfaceFamily.DropDown,
                    CommonEnums.SurfaceFamily.Menu,
                    CommonEnums.SurfaceFamily.ListBox,
                    CommonEnums.SurfaceFamily.ContextMenu,
                    CommonEnums.SurfaceFamily.DropDownMenu
                    ' BodyGlowStrength 0.34 is the highest of all cases, and these six families
                    ' share one profile.
                    p.UseBodyGlow = True
                    p.BodyGlowStrength = 0.34F
                    p.UseTopSheen = True
                    p.SheenStrength = 0.22F
                    p.SheenHeightMul = 0.56F
                    p.OuterBorderStrength = 0.5F
                    p.InnerBorderStrength = 0.42F
                    p.TopBandEmphasis = 0.26F
                    p.BottomAnchorStrength = 0.18F

                ' =================================================
                ' --- CARDS / TILES / DASHBOARD SURFACES
                ' =================================================
                Case CommonEnums.SurfaceFamily.Card
                    p.UseBodyGlow = True
                    p.BodyGlowStrength = 0.24F
                    p.UseTopSheen = True
                    p.SheenStrength = 0.22F
                    p.SheenHeightMul = 0.52F
                    p.OuterBorderStrength = 0.34F
                    p.InnerBorderStrength = 0.36F
                    p.TopBandEmphasis = 0.32F
                    p.BottomAnchorStrength = 0.24F
                    p.UseBodyGlow = True
                    p.BodyGlowStrength = 0.14F
                    p.UseTopSheen = True
                    p.SheenStrength = 0.14F
                    p.SheenHeightMul = 0.48F
                    p.OuterBorderStrength = 0.26F
                    p.InnerBorderStrength = 0.24F
                    p.TopBandEmphasis = 0.18F
                    p.BottomAnchorStrength = 0.16F

                ' No glow and a weak 0.1 sheen, with BottomAnchorStrength 0.26 above
                ' TopBandEmphasis 0.14.
                Case CommonEnums.SurfaceFamily.TopBar, CommonEnums.SurfaceFamily.SelectorItem
                    p.UseBodyGlow = False
                    p.BodyGlowStrength = 0.0F
                    p.UseTopSheen = True
                    p.SheenStrength = 0.1F
                    p.SheenHeightMul = 0.68F
                    p.OuterBorderStrength = 0.26F
                    p.InnerBorderStrength = 0.2F
                    p.TopBandEmphasis = 0.14F
                    p.BottomAnchorStrength = 0.26F

                ' Tile and TileBox use equal outer and inner border strengths of 0.4 each.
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

                ' =================================================
                ' --- PAGER / TAB SELECTOR / SEGMENTED CONTROLS
                ' =================================================
                Case CommonEnums.SurfaceFamily.SegmentedControl
                    ' Borders of 0.08 are the lowest of any case, so the 0.16 sheen is the
                    ' strongest remaining effect.
                    p.UseBodyGlow = False
                    p.BodyGlowStrength = 0.0F
                    p.UseTopSheen = True
                    p.SheenStrength = 0.16F
                    p.SheenHeightMul = 0.52F
                    p.OuterBorderStrength = 0.08F
                    p.InnerBorderStrength = 0.08F
                    p.TopBandEmphasis = 0.2F
                    p.BottomAnchorStrength = 0.16F

                ' Glow is off, and every remaining strength sits between 0.14 and 0.18.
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

                ' Uses the same 0.5 sheen height as ToggleSwitch, but with a sheen of 0.16 and
                ' borders of 0.26 and 0.24.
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

                ' This is the only case with UseTopSheen False. SheenHeightMul 0.7 still survives
                ' normalization, because only SheenStrength is zeroed.
                Case CommonEnums.SurfaceFamily.ScrollBar
                    p.UseBodyGlow = False
                    p.BodyGlowStrength = 0.0F
                    p.UseTopSheen = False
                    p.SheenStrength = 0.0F
                    p.SheenHeightMul = 0.7F
                    p.OuterBorderStrength = 0.1F
                    p.InnerBorderStrength = 0.1F
                    p.TopBandEmphasis = 0.08F
                    p.BottomAnchorStrength = 0.12F

                ' Every strength here is below the TabItem figures that follow.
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

                ' =================================================
                ' --- OVERLAY / FLOATING SURFACES
                ' =================================================
                Case CommonEnums.SurfaceFamily.Toast
                    ' Toast keeps glow at 0.22 and borders at 0.42 and 0.34, whereas Tooltip below
                    ' turns glow off.
                    p.UseBodyGlow = True
                    p.BodyGlowStrength = 0.22F
                    p.UseTopSheen = True
                    p.SheenStrength = 0.18F
                    p.SheenHeightMul = 0.48F
                    p.OuterBorderStrength = 0.42F
                    p.InnerBorderStrength = 0.34F
                    p.TopBandEmphasis = 0.24F
                    p.BottomAnchorStrength = 0.18F

                ' The sheen height of 0.42 is the smallest of any case.
                Case CommonEnums.SurfaceFamily.Tooltip
                    p.UseBodyGlow = False
                    p.BodyGlowStrength = 0.0F
                    p.UseTopSheen = True
                    p.SheenStrength = 0.1F
                    p.SheenHeightMul = 0.42F
                    p.OuterBorderStrength = 0.26F
                    p.InnerBorderStrength = 0.2F
                    p.TopBandEmphasis = 0.12F
                    p.BottomAnchorStrength = 0.14F

                ' =================================================
                ' --- GROUP BOX / TITLE PLATE
                ' =================================================
                Case CommonEnums.SurfaceFamily.GroupBox, CommonEnums.SurfaceFamily.GroupBoxTitlePlate
                    ' GroupBox and its title plate share one branch, so both resolve to identical
                    ' values.
                    p.UseBodyGlow = True
                    p.BodyGlowStrength = 0.18F
                    p.UseTopSheen = True
                    p.SheenStrength = 0.16F
                    p.SheenHeightMul = 0.5F
                    p.OuterBorderStrength = 0.34F
                    p.InnerBorderStrength = 0.3F
                    p.TopBandEmphasis = 0.2F
                    p.BottomAnchorStrength = 0.18F

                ' =================================================
                ' --- COLOR PICKER
                ' =================================================
                Case CommonEnums.SurfaceFamily.ColorPicker,
                    CommonEnums.SurfaceFamily.ColorPickerPreview,
                    CommonEnums.SurfaceFamily.ColorPickerSVBox,
                    CommonEnums.SurfaceFamily.ColorPickerHueBar,
                    CommonEnums.SurfaceFamily.ColorPickerSlot,
                    CommonEnums.SurfaceFamily.ColorPickerSwatch,
                    CommonEnums.SurfaceFamily.ColorPickerMarker
                    ' All seven color picker parts resolve to one profile.
                    p.UseBodyGlow = True
                    p.BodyGlowStrength = 0.22F
                    p.UseTopSheen = True
                    p.SheenStrength = 0.18F
                    p.SheenHeightMul = 0.52F
                    p.OuterBorderStrength = 0.38F
                    p.InnerBorderStrength = 0.34F
                    p.TopBandEmphasis = 0.24F
                    p.BottomAnchorStrength = 0.2F

            End Select

            ' Normalization clamps each Single to 0 to 1 and zeroes a strength whose Use flag is
            ' False. For example, UseBodyGlow False with a strength of 0.3 returns 0.
            Return NormalizeAcrylic(p)
        End Function

        ''' <summary>
        ''' Picks one of three branches by preset, then normalizes. Each branch sets all 19 fields,
        ''' so no field keeps the structure's zero default.
        ''' </summary>
        Friend Shared Function ResolveBackground(preset As ThemePreset) As BackgroundIntensityProfile
            ' Declared without New. As a Structure it starts with every field zero or False, which
            ' the Select below then overwrites in full.
            Dim p As BackgroundIntensityProfile

            Select Case preset

                ' Compared with the Case Else values, this preset raises TopLift to 0.18, noise
                ' alpha to 12 and grain alpha to 10, and lowers VignetteInnerStopBase to 0.7.
                Case ThemePreset.GreenOceanRenleVel
                    p.TopLift = 0.18F
                    p.BottomCool = 0.14F
                    p.VignetteAlpha = 34
                    p.NoiseEnabled = True
                    p.NoiseAlpha = 12
                    p.NoiseFrequency = 0.82F
                    p.NoiseOctaves = 2
                    p.OverlayTintStrength = 0.09F
                    p.OverlayTintMix = 0.28F
                    p.OverlayGrainAlpha = 10
                    p.OverlayGrainScale = 1.0F
                    p.OverlayNoiseFrequency = 0.9F
                    p.OverlayNoiseOctaves = 2
                    p.VignetteRadiusFactor = 0.9F
                    p.TopGlowHeightBias = 0.1F
                    p.VignetteCenterLiftMul = 0.2F
                    p.VignetteInnerStopBase = 0.7F
                    p.VignetteInnerStopLiftMul = 0.08F
                    p.VignetteInnerStopMax = 0.87F

                ' BottomCool 0.16, VignetteAlpha 38 and NoiseFrequency 0.86 are the highest of the
                ' three presets, and VignetteInnerStopMax 0.86 is the lowest.
                Case ThemePreset.DarkBlueNightSkyRenleVel
                    p.TopLift = 0.16F
                    p.BottomCool = 0.16F
                    p.VignetteAlpha = 38
                    p.NoiseEnabled = True
                    p.NoiseAlpha = 10
                    p.NoiseFrequency = 0.86F
                    p.NoiseOctaves = 2
                    p.OverlayTintStrength = 0.08F
                    p.OverlayTintMix = 0.3F
                    p.OverlayGrainAlpha = 9
                    p.OverlayGrainScale = 1.0F
                    p.OverlayNoiseFrequency = 0.9F
                    p.OverlayNoiseOctaves = 2
                    p.VignetteRadiusFactor = 0.9F
                    p.TopGlowHeightBias = 0.08F
                    p.VignetteCenterLiftMul = 0.18F
                    p.VignetteInnerStopBase = 0.7F
                    p.VignetteInnerStopLiftMul = 0.08F
                    p.VignetteInnerStopMax = 0.86F

                ' Covers PremiumOfficeRenleVel and unknown enum values.
                ' NormalizeBackground's fallbacks 0.82, 0.88, 0.92, 1.0 and 2 equal the
                ' frequencies, radius factor, grain scale and octave counts set here.
                Case Else
                    p.TopLift = 0.16F
                    p.BottomCool = 0.15F
                    p.VignetteAlpha = 36
                    p.NoiseEnabled = True
                    p.NoiseAlpha = 8
                    p.NoiseFrequency = 0.82F
                    p.NoiseOctaves = 2
                    p.OverlayTintStrength = 0.08F
                    p.OverlayTintMix = 0.28F
                    p.OverlayGrainAlpha = 8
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

            Return NormalizeBackground(p)
        End Function

        ''' <summary>
        ''' This is the baseline for ResolveAcrylic: families without a Case receive these values
        ''' unchanged. Normalization leaves them as they are, since all lie in 0 to 1 and both flags
        ''' are True.
        ''' </summary>
        Private Shared Function CreateDefaultAcrylic() As AcrylicSurfaceIntensityProfile
            Dim p As New AcrylicSurfaceIntensityProfile
            p.UseBodyGlow = True
            p.BodyGlowStrength = 0.2F
            p.UseTopSheen = True
            p.SheenStrength = 0.16F
            p.SheenHeightMul = 0.44F
            p.OuterBorderStrength = 0.36F
            p.InnerBorderStrength = 0.26F
            p.TopBandEmphasis = 0.2F
            p.BottomAnchorStrength = 0.16F
            Return p
        End Function


        ''' <summary>
        ''' p is a ByVal structure, so the function edits its own copy and returns it. Clamping runs
        ''' before the flag checks; the order does not change the result, because a disabled
        ''' strength ends at 0 either way.
        ''' </summary>
        Private Shared Function NormalizeAcrylic(p As AcrylicSurfaceIntensityProfile) As AcrylicSurfaceIntensityProfile
            p.BodyGlowStrength = Clamp01(p.BodyGlowStrength)
            p.SheenStrength = Clamp01(p.SheenStrength)
            p.SheenHeightMul = Clamp01(p.SheenHeightMul)
            p.OuterBorderStrength = Clamp01(p.OuterBorderStrength)
            p.InnerBorderStrength = Clamp01(p.InnerBorderStrength)
            p.TopBandEmphasis = Clamp01(p.TopBandEmphasis)
            p.BottomAnchorStrength = Clamp01(p.BottomAnchorStrength)

            If Not p.UseBodyGlow Then
                p.BodyGlowStrength = 0.0F
            End If

            If Not p.UseTopSheen Then
                p.SheenStrength = 0.0F
            End If

            Return p
        End Function


        ''' <summary>
        ''' For example, NoiseFrequency 0 becomes 0.82, NoiseOctaves -1 becomes 2, and TopLift 1.5
        ''' becomes 1. Byte alphas pass through ClampByte unchanged.
        ''' </summary>
        Private Shared Function NormalizeBackground(p As BackgroundIntensityProfile) As BackgroundIntensityProfile
            p.TopLift = Clamp01(p.TopLift)
            p.BottomCool = Clamp01(p.BottomCool)
            p.NoiseAlpha = ClampByte(p.NoiseAlpha)
            p.NoiseFrequency = SafePositive(p.NoiseFrequency, 0.82F)
            p.NoiseOctaves = SafePositiveInt(p.NoiseOctaves, 2)
            p.OverlayTintStrength = Clamp01(p.OverlayTintStrength)
            p.OverlayTintMix = Clamp01(p.OverlayTintMix)
            p.OverlayGrainAlpha = ClampByte(p.OverlayGrainAlpha)
            p.OverlayGrainScale = SafePositive(p.OverlayGrainScale, 1.0F)
            p.OverlayNoiseFrequency = SafePositive(p.OverlayNoiseFrequency, 0.88F)
            p.OverlayNoiseOctaves = SafePositiveInt(p.OverlayNoiseOctaves, 2)
            p.VignetteRadiusFactor = SafePositive(p.VignetteRadiusFactor, 0.92F)
            p.TopGlowHeightBias = Clamp01(p.TopGlowHeightBias)
            p.VignetteCenterLiftMul = Clamp01(p.VignetteCenterLiftMul)
            p.VignetteInnerStopBase = Clamp01(p.VignetteInnerStopBase)
            p.VignetteInnerStopLiftMul = Clamp01(p.VignetteInnerStopLiftMul)
            p.VignetteInnerStopMax = Clamp01(p.VignetteInnerStopMax)

            ' Keeps the inner stop range from being inverted: a base of 0.72 with a max of 0.6
            ' returns a max of 0.72. All three presets already have max at or above base.
            If p.VignetteInnerStopMax < p.VignetteInnerStopBase Then
                p.VignetteInnerStopMax = p.VignetteInnerStopBase
            End If

            Return p
        End Function

        ''' <summary>
        ''' Non-finite input maps to 0, even positive infinity, rather than to the nearest bound.
        ''' 1.4 gives 1 and -0.2 gives 0.
        ''' </summary>
        Private Shared Function Clamp01(v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function


        ''' <summary>
        ''' A Byte already lies in 0 to 255, so the value is returned as it is.
        ''' </summary>
        Private Shared Function ClampByte(v As Byte) As Byte
            Return v
        End Function

        ''' <summary>
        ''' NaN, either infinity, zero and negative values all yield the fallback. For example, -0.5
        ''' with a fallback of 0.92 gives 0.92, while 0.3 is kept.
        ''' </summary>
        Private Shared Function SafePositive(v As Single, fallback As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v <= 0.0F Then Return fallback
            Return v
        End Function

        ''' <summary>
        ''' Zero or negative counts yield the fallback. There is no upper bound, so 9 stays 9.
        ''' </summary>
        Private Shared Function SafePositiveInt(v As Integer, fallback As Integer) As Integer
            If v <= 0 Then Return fallback
            Return v
        End Function

    End Class

End Namespace
