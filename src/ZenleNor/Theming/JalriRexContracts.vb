Imports System.ComponentModel
Imports SkiaSharp

Namespace ZenleNor.Theming

    ''' <summary>
    ''' This interface is Public, unlike the other theme interfaces here. Adding a member breaks
    ''' every implementation outside this assembly.
    ''' </summary>
    Public Interface IMASAppTheme
        ''' <summary>
        ''' Nothing at the interface level requires Id to be unique or non-empty, and as a String it
        ''' may even be Nothing. Version is a plain Integer, so zero or negative values are not
        ''' excluded by this contract.
        ''' </summary>
        ReadOnly Property Id As String
        ReadOnly Property DisplayName As String
        ReadOnly Property Version As Integer
    End Interface

    ''' <summary>
    ''' EditorBrowsable Advanced hides this from default IntelliSense listings without changing
    ''' access.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASBackgroundPaletteTheme
        ''' <summary>
        ''' SKColor is a SkiaSharp value type, so these members can never return Nothing. An
        ''' implementation that leaves a backing field unset returns a color with every channel
        ''' zero, which draws fully transparent.
        ''' </summary>
        ReadOnly Property BaseBg As SKColor
        ReadOnly Property ColdTint As SKColor
        ReadOnly Property WashBase As SKColor
        ReadOnly Property VignetteBase As SKColor
    End Interface

    ''' <summary>
    ''' Unlike the color members elsewhere, the two palettes are interface-typed references. An
    ''' implementer can return Nothing for either, and the contract does not forbid it.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASBackgroundTheme
        ''' <summary>
        ''' Bracketed because Default is a reserved word in Visual Basic.
        ''' </summary>
        ReadOnly Property [Default] As IMASBackgroundPaletteTheme
        ''' <summary>
        ''' Secondary has the same type as Default, so a single palette implementation can back
        ''' both. Two instances of it can differ only in their four colors.
        ''' </summary>
        ReadOnly Property Secondary As IMASBackgroundPaletteTheme
        ''' <summary>
        ''' TopLift and BottomCool are Single with no declared range, so negative, infinite or NaN
        ''' values pass through this contract untouched.
        ''' </summary>
        ReadOnly Property TopLift As Single
        ReadOnly Property BottomCool As Single
        ''' <summary>
        ''' Of all these values, the interface itself bounds only the Byte alphas, which run from 0
        ''' to 255.
        ''' </summary>
        ReadOnly Property VignetteAlpha As Byte
        ''' <summary>
        ''' NoiseEnabled is not tied to NoiseAlpha, NoiseFrequency or NoiseOctaves by the interface.
        ''' An implementer still has to supply all three even when it returns False.
        ''' </summary>
        ReadOnly Property NoiseEnabled As Boolean
        ReadOnly Property NoiseAlpha As Byte
        ReadOnly Property NoiseFrequency As Single
        ''' <summary>
        ''' NoiseOctaves is an unchecked Integer, and zero or negative counts are representable
        ''' here.
        ''' </summary>
        ReadOnly Property NoiseOctaves As Integer
        ''' <summary>
        ''' The overlay group has its own frequency, octaves and grain alpha, separate from the base
        ''' noise members. Overlay grain can therefore be tuned without touching the base noise.
        ''' </summary>
        ReadOnly Property OverlayTintStrength As Single
        ReadOnly Property OverlayTintMix As Single
        ReadOnly Property OverlayGrainAlpha As Byte
        ReadOnly Property OverlayGrainScale As Single
        ReadOnly Property OverlayNoiseFrequency As Single
        ReadOnly Property OverlayNoiseOctaves As Integer
        ''' <summary>
        ''' The vignette geometry is spread over five independent Singles rather than one aggregate.
        ''' Each one must be implemented and kept consistent by hand.
        ''' </summary>
        ReadOnly Property VignetteRadiusFactor As Single
        ReadOnly Property TopGlowHeightBias As Single
        ReadOnly Property VignetteCenterLiftMul As Single
        ''' <summary>
        ''' Nothing here requires VignetteInnerStopBase to stay at or below VignetteInnerStopMax.
        ''' Any ordering between these stops is left to implementers.
        ''' </summary>
        ReadOnly Property VignetteInnerStopBase As Single
        ReadOnly Property VignetteInnerStopLiftMul As Single
        ReadOnly Property VignetteInnerStopMax As Single
    End Interface

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASBrandTheme
        ''' <summary>
        ''' Each of the eight brand members is a separate SKColor, so a soft or strong variant is
        ''' not derived from its base color by this contract. Every implementation supplies all
        ''' eight values.
        ''' </summary>
        ReadOnly Property BrandPrimary As SKColor
        ReadOnly Property BrandPrimaryStrong As SKColor
        ReadOnly Property BrandPrimarySoft As SKColor
        ReadOnly Property BrandSecondary As SKColor
        ReadOnly Property BrandSecondarySoft As SKColor
        ReadOnly Property BrandSilver As SKColor
        ReadOnly Property BrandSilverSoft As SKColor
        ReadOnly Property BrandHighlight As SKColor
    End Interface

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASButtonTheme
        ''' <summary>
        ''' All three lookups take the same personality and intent pair. Personality is qualified
        ''' with ZenleNor.Components because it lives outside this namespace.
        ''' </summary>
        Function Surface(ByVal personality As ZenleNor.Components.DRAVOLIOButtonPersonality, ByVal intent As DRAVOLIOButtonIntent) As DRAVOLIOButtonSurfaceTheme
        ''' <summary>
        ''' Text and Interaction are keyed by the same personality and intent pair as Surface.
        ''' Changing the parameters of one lookup alone would leave the three out of step for
        ''' callers that query all of them together.
        ''' </summary>
        Function Text(ByVal personality As ZenleNor.Components.DRAVOLIOButtonPersonality, ByVal intent As DRAVOLIOButtonIntent) As DRAVOLIOButtonTextTheme
        Function Interaction(ByVal personality As ZenleNor.Components.DRAVOLIOButtonPersonality, ByVal intent As DRAVOLIOButtonIntent) As DRAVOLIOButtonInteractionTheme
    End Interface

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASCardsTheme
        ''' <summary>
        ''' The whole card theme is exposed through one aggregate property, so any new card value
        ''' enters through DRAVOLIOCardsVisualSet rather than through this interface.
        ''' </summary>
        ReadOnly Property Visuals As DRAVOLIOCardsVisualSet
    End Interface

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASCheckBoxTheme
        ReadOnly Property Text As DRAVOLIOCheckBoxTextTheme
        ReadOnly Property Selection As DRAVOLIOCheckBoxSelectionTheme
    End Interface

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASColorPickerTheme
        ''' <summary>
        ''' The color picker theme is split into seven sub-themes, each read through its own
        ''' property. An implementation must provide every one of them.
        ''' </summary>
        ReadOnly Property Surface As DRAVOLIOColorPickerSurfaceTheme
        ReadOnly Property Preview As DRAVOLIOColorPickerPreviewTheme
        ReadOnly Property Slot As DRAVOLIOColorPickerSlotTheme
        ReadOnly Property Text As DRAVOLIOColorPickerTextTheme
        ReadOnly Property GradientSurface As DRAVOLIOColorPickerGradientSurfaceTheme
        ReadOnly Property Marker As DRAVOLIOColorPickerMarkerTheme
        ReadOnly Property Swatch As DRAVOLIOColorPickerSwatchTheme
    End Interface

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASFoundationSurfaceTheme
        ''' <summary>
        ''' SurfaceTop, SurfaceMid and SurfaceBot form three separate stops. The interface imposes
        ''' no relation between them.
        ''' </summary>
        ReadOnly Property SurfaceTop As SKColor
        ReadOnly Property SurfaceMid As SKColor
        ReadOnly Property SurfaceBot As SKColor
        ReadOnly Property MaterialWash As SKColor
        ReadOnly Property BorderOuter As SKColor
        ReadOnly Property BorderInner As SKColor
        ReadOnly Property ShadowBase As SKColor
        ''' <summary>
        ''' Only this member carries the Background prefix. It corresponds to ColdTint in
        ''' IMASFrameSurfaceTheme.
        ''' </summary>
        ReadOnly Property BackgroundColdTint As SKColor
    End Interface

    ''' <summary>
    ''' Shares SurfaceTop, SurfaceMid, SurfaceBot, MaterialWash, BorderOuter, BorderInner and
    ''' ShadowBase by name with IMASFoundationSurfaceTheme. The cold tint is called ColdTint here
    ''' but BackgroundColdTint there.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASFrameSurfaceTheme
        ''' <summary>
        ''' FallbackFill, BorderHairline, SeparatorHairline, BorderAccent, TopLift and BottomAnchor
        ''' have no counterpart in IMASFoundationSurfaceTheme.
        ''' </summary>
        ReadOnly Property FallbackFill As SKColor
        ReadOnly Property BorderHairline As SKColor
        ReadOnly Property SeparatorHairline As SKColor
        ReadOnly Property SurfaceTop As SKColor
        ReadOnly Property SurfaceMid As SKColor
        ReadOnly Property SurfaceBot As SKColor
        ReadOnly Property MaterialWash As SKColor
        ReadOnly Property ColdTint As SKColor
        ReadOnly Property BorderOuter As SKColor
        ReadOnly Property BorderInner As SKColor
        ReadOnly Property ShadowBase As SKColor
        ReadOnly Property BorderAccent As SKColor
        ''' <summary>
        ''' TopLift here is an SKColor, while IMASBackgroundTheme.TopLift is a Single. A class
        ''' implementing both interfaces needs explicit Implements clauses to separate the two.
        ''' </summary>
        ReadOnly Property TopLift As SKColor
        ReadOnly Property BottomAnchor As SKColor
    End Interface

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASGroupBoxTheme
        ''' <summary>
        ''' Every member of the group box theme is a typed sub-theme, with no loose colors, in the
        ''' same pattern as the list, menu and input interfaces.
        ''' </summary>
        ReadOnly Property Surface As DRAVOLIOGroupBoxSurfaceTheme
        ReadOnly Property TitlePlate As DRAVOLIOGroupBoxTitlePlateTheme
        ReadOnly Property Text As DRAVOLIOGroupBoxTextTheme
        ReadOnly Property Separator As DRAVOLIOGroupBoxSeparatorTheme
    End Interface

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASInputTheme
        ''' <summary>
        ''' Search, Password and Numeric sit beside the shared Surface, Border, Text and States
        ''' members. Every input theme must provide all seven, including variants a given control
        ''' may not use.
        ''' </summary>
        ReadOnly Property Surface As DRAVOLIOInputSurfaceTheme
        ReadOnly Property Border As DRAVOLIOInputBorderTheme
        ReadOnly Property Text As DRAVOLIOInputTextTheme
        ReadOnly Property States As DRAVOLIOInputStateTheme
        ReadOnly Property Search As DRAVOLIOInputSearchTheme
        ReadOnly Property Password As DRAVOLIOInputPasswordTheme
        ReadOnly Property Numeric As DRAVOLIOInputNumericTheme
    End Interface

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMelneZaTheme
        ''' <summary>
        ''' Each of the four states has a Danger counterpart. DisabledFill is a single layer, not a
        ''' full state.
        ''' </summary>
        ReadOnly Property Hover As MelneZaThemeState
        ReadOnly Property Pressed As MelneZaThemeState
        ReadOnly Property Selected As MelneZaThemeState
        ReadOnly Property Focused As MelneZaThemeState
        ReadOnly Property DangerHover As MelneZaThemeState
        ReadOnly Property DangerPressed As MelneZaThemeState
        ReadOnly Property DangerSelected As MelneZaThemeState
        ReadOnly Property DangerFocused As MelneZaThemeState
        ''' <summary>
        ''' DisabledFill is typed MelneZaThemeLayer while every other member here is
        ''' MelneZaThemeState. The disabled case therefore supplies only one layer where each other
        ''' case supplies a whole state.
        ''' </summary>
        ReadOnly Property DisabledFill As MelneZaThemeLayer
    End Interface

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASListTheme
        ''' <summary>
        ''' The list theme splits the list surface from per-row surface and row text.
        ''' </summary>
        ReadOnly Property Surface As DRAVOLIOListSurfaceTheme
        ReadOnly Property RowSurface As DRAVOLIOListRowSurfaceTheme
        ReadOnly Property RowText As DRAVOLIOListRowTextTheme
    End Interface

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASMediaTheme
        ''' <summary>
        ''' Shell, Toolbar, Stage and Footer share the DRAVOLIOMediaRegionTheme type, so one region
        ''' value can be returned for several of them.
        ''' </summary>
        ReadOnly Property Shell As DRAVOLIOMediaRegionTheme
        ReadOnly Property Toolbar As DRAVOLIOMediaRegionTheme
        ReadOnly Property Stage As DRAVOLIOMediaRegionTheme
        ReadOnly Property Footer As DRAVOLIOMediaRegionTheme
        ReadOnly Property Control As DRAVOLIOMediaControlTheme
        ReadOnly Property Text As DRAVOLIOMediaTextTheme
    End Interface

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASMenuTheme
        ''' <summary>
        ''' The menu theme separates the menu surface from item surface and item text, following the
        ''' same split as IMASListTheme.
        ''' </summary>
        ReadOnly Property Surface As DRAVOLIOMenuSurfaceTheme
        ReadOnly Property ItemSurface As DRAVOLIOMenuItemSurfaceTheme
        ReadOnly Property ItemText As DRAVOLIOMenuItemTextTheme
    End Interface

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASNeutralTheme
        ''' <summary>
        ''' Surface0 through Surface3 are four numbered surface colors. The interface defines no
        ''' ordering among them, only that all four exist.
        ''' </summary>
        ReadOnly Property Surface0 As SKColor
        ReadOnly Property Surface1 As SKColor
        ReadOnly Property Surface2 As SKColor
        ReadOnly Property Surface3 As SKColor
        ReadOnly Property BorderSubtle As SKColor
        ReadOnly Property BorderDefault As SKColor
        ''' <summary>
        ''' The three border strengths are independent SKColor values, and nothing here ranks them
        ''' against one another.
        ''' </summary>
        ReadOnly Property BorderStrong As SKColor
        ReadOnly Property MetallicSoft As SKColor
        ReadOnly Property MetallicEdge As SKColor
    End Interface

End Namespace
