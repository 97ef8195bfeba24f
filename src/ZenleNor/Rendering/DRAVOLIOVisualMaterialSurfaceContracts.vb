Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Konkrete DRAVOLIO Surface-Konsumentenarten. Diese Werte sagen, welche Flaechenart gerendert wird,
    ''' ohne die Flaechenwirkung selbst zu definieren.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceRole
        ''' <summary>
        ''' Unknown is 0, so a field of this type that was never assigned reads as Unknown rather
        ''' than as a concrete role.
        ''' </summary>
        Unknown = 0
        None = Unknown
        PanelShell = 1
        Dialog = 2
        Toast = 3
        DropDown = 4
        Popup = 5
        FilePicker = 6
        Card = 7
        ApplicationChrome = 8
        Control = 9
    End Enum

    ''' <summary>
    ''' Neutrale Material-Staerke, die von allen DRAVOLIO-Surface-Konsumenten gleich gelesen wird.
    ''' </summary>
    Public Enum DRAVOLIOSurfaceStrength
        ''' <summary>
        ''' ThemeDefault is 0 and each LevelN equals N, so a default value asks for the theme's own
        ''' level. This enum is Public, and its numbers are compiled into callers outside the
        ''' assembly as constants, so renumbering needs those callers rebuilt.
        ''' </summary>
        ThemeDefault = 0
        Auto = ThemeDefault
        Level1 = 1
        Level2 = 2
        Level3 = 3
        Level4 = 4
        Level5 = 5
        Level6 = 6
    End Enum

    ''' <summary>
    ''' Stabile Surface-Slots fuer Flaechenwirkung. Konsumenten bauen vor allem Slot-Frames und
    ''' muessen diese Begriffe ueber Konsumenten und Renderingfamilien hinweg gleich interpretieren.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceSlot
        ''' <summary>
        ''' Names and numbers 0 to 15 match DRAVOLIOComponentSurfaceRegion one for one. A conversion
        ''' through Integer keeps the name only while both lists stay identical.
        ''' </summary>
        Unknown = 0
        None = Unknown
        Root = 1
        Background = 2
        Header = 3
        Body = 4
        Content = 5
        Footer = 6
        Toolbar = 7
        Chrome = 8
        Overlay = 9
        Floating = 10
        Item = 11
        SelectedItem = 12
        Viewport = 13
        Badge = 14
        Separator = 15
    End Enum

    ''' <summary>
    ''' Konkrete Komponenten-Flaeche, deren Chrome- und Componentfamilien ueber einen gemeinsamen
    ''' Wahrheitsrahmen angesprochen werden. Diese Ebene liegt ueber SurfaceSlots und ist kein
    ''' Konsumentenname.
    ''' </summary>
    Friend Enum DRAVOLIOComponentSurfaceRegion
        ''' <summary>
        ''' Mirrors DRAVOLIOSurfaceSlot value for value, so add or renumber members in both enums
        ''' together.
        ''' </summary>
        Unknown = 0
        Root = 1
        Background = 2
        Header = 3
        Body = 4
        Content = 5
        Footer = 6
        Toolbar = 7
        Chrome = 8
        Overlay = 9
        Floating = 10
        Item = 11
        SelectedItem = 12
        Viewport = 13
        Badge = 14
        Separator = 15
    End Enum

    ''' <summary>
    ''' Neutrale Surface-Interaktionszustände, die jede Surface gleich kennt.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceVisualState
        ''' <summary>
        ''' The values are sequential and carry no Flags attribute, so one value holds exactly one
        ''' state. Hovered and Focused cannot be combined in a single value.
        ''' </summary>
        Normal = 0
        Hovered = 1
        Pressed = 2
        Focused = 3
        Disabled = 4
    End Enum

    ''' <summary>
    ''' Kanonische Materialkategorien der DRAVOLIO-Bibliothek. Action/Input/Chips sind kein Material,
    ''' sondern Komponenten-Chrome und liegen bewusst nicht in dieser Enum.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceMaterialCategory
        Unknown = 0
        Platform = 1
        Mist = 2
        Glass = 3
        Crystal = 4
        Paper = 5
        Metal = 6
        Media = 7
    End Enum

    ''' <summary>
    ''' Kanonische Material-Variante. Adaptive bedeutet: Material liefert Materialoptik und
    ''' adaptiert ihre Akzentanteile an DRAVOLIO-Theme/Accent. Native enthaelt in spaeteren Wellen
    ''' zusaetzlich eine markengebundene Materialschicht und steht dieser fruehen Architekturstufe
    ''' noch nicht als vollstaendig produktives Material zur Verfuegung.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceMaterialVariant
        Unknown = 0
        None = Unknown
        Adaptive = 1
        Native = 2
    End Enum

    ''' <summary>
    ''' Ready is 0, so a variable of this type that was never assigned reads as Ready.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceMaterialDesignerIntegrationStatus
        Ready = 0
        MissingMaterialCatalog = 1
        MissingProfileCatalog = 2
        MissingSlotCatalog = 3
        MissingNativeProfile = 4
        MissingAssignmentDetails = 5
        SnapshotMissingProfileFacts = 6
        SnapshotMissingSlotFacts = 7
        GateMissingNativeProfileProtection = 8
    End Enum

    ''' <summary>
    ''' Status, wenn ein bereits registriertes Surface-Treatment gegen seine Ziel-Materialfamilie
    ''' aufgeloest wird. Die Familien-Frame-Antwort darf eine schlankere Variante o.ä. wählen, soll
    ''' dabei aber nicht stillschweigend auf den generischen Family-Fallback oder einen konstanten
    ''' Rahmen kollabieren.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceTreatmentCompatibilityStatus
        ''' <summary>
        ''' Resolved outcomes take 1 to 4 and Blocked outcomes take 5 to 7. A range comparison
        ''' separates them only while new members keep that grouping.
        ''' </summary>
        Unknown = 0
        ResolvedDefaultPreservesCurrentVisual = 1
        ResolvedOverrideReady = 2
        ResolvedOverrideRequiresConsumerMigration = 3
        ResolvedWithMaterialFallback = 4
        BlockedByUnknownConsumer = 5
        BlockedByParallelSurfacePath = 6
        BlockedByFrameOverrideMismatch = 7
    End Enum

    ''' <summary>
    ''' Stabile Surface-Konsumenten, die den kleinen Behandlungs-Kompatibilitaetsrahmen auf DRAVOLIO-
    ''' eigene Regionen-/Frame-Rollen ziehen, ohne ein zweites Material- oder Komponentensystem
    ''' aufzubauen.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceTreatmentConsumerKind
        ''' <summary>
        ''' The numbers are not contiguous: 4, 5, 7, 11 and 12 have no member. This enum therefore
        ''' cannot index a dense array, and a cast from Integer can produce an unnamed value.
        ''' </summary>
        Unknown = 0
        None = Unknown
        ApplicationChromeSurface = 1
        PanelShellSurface = 2
        FloatingOverlaySurface = 3
        CardSurface = 6
        ToastSurface = 8
        TooltipSurface = 9
        ProgressSurface = 10
        BackgroundSurface = 13
        TopBarSurface = 14
        ToolbarSurface = 15
        GroupBoxSurface = 16
    End Enum

    Friend Enum DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus
        Unknown = 0
        AlignedLowRiskRuntimeSurfaceVisualRoute = 1
        PlannedFramePairingOnly = 2
        BlockedByIncompleteResolver = 3
        BlockedUnsupportedConsumer = 4
    End Enum

    Friend Enum DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationStatus
        Unknown = 0
        ReadyForSurfaceVisualMaterialSelection = 1
        BlockedByUnsupportedConsumer = 2
        BlockedByIncompleteResolver = 3
        BlockedByInteractiveControlScope = 4
    End Enum

    Friend Enum DRAVOLIOSurfaceTreatmentOwnershipStatus
        Unknown = 0
        SurfaceVisualOwned = 1
        DocumentedLegacyPainterSurface = 2
        CurrentVisualCaptureRequired = 3
        BlockedByParallelPath = 4
    End Enum

    Friend Enum DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus
        Unknown = 0
        CapturedLowRiskSurfaceVisualDefault = 1
        CapturedLowRiskSurfaceVisualDefaultWithFrameStrengthCoverage = 2
        BlockedLegacyPainterRequiresCapture = 3
        BlockedByIncompleteResolution = 4
        Deferred = 5
    End Enum

    Friend Enum DRAVOLIOSurfaceTreatmentFramePairingStatus
        Unknown = 0
        PlannedPlatformDefaultFramePairing = 1
        PlannedThemeTintedMaterialFramePairing = 2
        PlannedIdentityPreservingMaterialFramePairing = 3
        CompatibilityAliasUsesCanonicalFrame = 4
        BlockedByMissingSurfaceFrameId = 5
        BlockedByParallelFrameSystem = 6
    End Enum

    Friend Enum DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus
        Unknown = 0
        PlannedLowRiskFrameRuntimeProof = 1
        BlockedByFramePairingEvidence = 2
        BlockedByRuntimeAlignmentEvidence = 3
        BlockedByFrameOverrideMismatch = 4
        IncompleteEvidence = 5
    End Enum

    Friend Enum DRAVOLIOSurfaceTreatmentScopeBoundaryStatus
        Unknown = 0
        SurfaceOnlyScopeLocked = 1
        BlockedByInteractiveControlConsumer = 2
        BlockedByInteractiveControlSurfaceTreatmentPath = 3
        BlockedByParallelMaterialOrFramePath = 4
    End Enum

    Friend Enum DRAVOLIOSurfaceTreatmentThemeInfluenceMode
        Unknown = 0
        None = Unknown
        [Default] = Unknown
        ThemeBound = 1
        ThemeTinted = 2
        IdentityPreserving = 3
        AccentOnly = 4
        ThemeHarmonized = 5
    End Enum

    ''' <summary>
    ''' Assigning this structure copies every field. A default instance has all colors transparent
    ''' (SKColor value 0) and all three accent factors at 0. AccentTopT, AccentMidT and AccentBotT
    ''' line up by name with SurfaceTop, SurfaceMid and SurfaceBot.
    ''' </summary>
    Friend Structure DRAVOLIOCardSurfaceVisualPalette
        Friend SurfaceTop As SKColor
        Friend SurfaceMid As SKColor
        Friend SurfaceBot As SKColor
        Friend Sheen As SKColor
        Friend InnerShade As SKColor
        Friend NoiseTint As SKColor
        Friend BorderOuter As SKColor
        Friend BorderInner As SKColor
        Friend ColdTint As SKColor
        Friend AccentTint As SKColor
        Friend AccentTopT As Single
        Friend AccentMidT As Single
        Friend AccentBotT As Single
    End Structure

    Friend Enum DRAVOLIOComponentChromeRole
        Unknown = 0
        Action = 1
        InputField = 2
        Chip = 3
        Bar = 4
        StandardButton = 5
        DangerButton = 6
        IconButton = 7
        ThemeSwitchButton = 8
    End Enum

    ''' <summary>
    ''' InheritApplication is 0, so a component that never sets a source reads as
    ''' InheritApplication.
    ''' </summary>
    Friend Enum DRAVOLIOComponentSurfaceMaterialSourceKind
        InheritApplication = 0
        AuthoredMaterial = 1
    End Enum

    Friend Enum DRAVOLIOFlatActionButtonGlyphKind
        None = 0
        ZoomIn = 1
        ZoomOut = 2
        Fit = 3
        RotateRight = 4
        FlipHorizontal = 5
        Export = 6
        ResetView = 7
    End Enum

    Friend Structure DRAVOLIOFlatActionButtonPalette
        Friend Fill As SKColor
        Friend Stroke As SKColor
        Friend SurfaceFill As SKColor
        Friend SurfaceStroke As SKColor
        Friend Icon As SKColor
        Friend IconHover As SKColor
        Friend IconPressed As SKColor
        Friend Text As SKColor
    End Structure

    ''' <summary>
    ''' Holds one Icon color where DRAVOLIOFlatActionButtonPalette has Icon, IconHover and
    ''' IconPressed, and it has no surface colors. ShadowAlpha is a Byte from 0 to 255.
    ''' </summary>
    Friend Structure DRAVOLIOFlatActionButtonResolvedState
        Friend Fill As SKColor
        Friend Stroke As SKColor
        Friend Icon As SKColor
        Friend Text As SKColor
        Friend ShadowAlpha As Byte
    End Structure

    ''' <summary>
    ''' Fields ending in Dip are device-independent units of 1/96 inch. At Dpi 144, a 4 DIP inset
    ''' spans 4 * 144 / 96 = 6 px. A default instance has Enabled False, Label Nothing and every
    ''' ratio at 0.
    ''' </summary>
    Friend Structure DRAVOLIOFlatActionButtonSpec
        Friend Rect As SKRect
        Friend Glyph As DRAVOLIOFlatActionButtonGlyphKind
        Friend Label As String
        Friend Dpi As Single
        Friend Compact As Boolean
        Friend Enabled As Boolean
        Friend IsHover As Boolean
        Friend IsPressed As Boolean
        Friend IconTopInsetDip As Single
        Friend IconAreaHeightRatio As Single
        Friend IconSizeRatio As Single
        Friend IconSizeMinDip As Single
        Friend IconSizeMaxDip As Single
        Friend LabelTopRatio As Single
        Friend LabelBottomInsetDip As Single
        Friend Emphasized As Boolean
    End Structure

    ''' <summary>
    ''' Has two layers, A and B, each with its own sigma, alpha and vertical offset in DIP. PadMinPx
    ''' is in whole pixels.
    ''' </summary>
    Friend Structure DRAVOLIOLayeredShadowSpec
        Friend SigmaA_Dip As Single
        Friend AlphaA As Byte
        Friend OffY_A_Dip As Single
        Friend SigmaB_Dip As Single
        Friend AlphaB As Byte
        Friend OffY_B_Dip As Single
        Friend PadMinPx As Integer
        Friend PadSigmaMul As Single
    End Structure

    ''' <summary>
    ''' Compact is 0, so a default density is Compact, not Normal.
    ''' </summary>
    Friend Enum DRAVOLIOPanelShellDensity
        Compact = 0
        Normal = 1
        Comfortable = 2
    End Enum

    ''' <summary>
    ''' The values are sequential, not flags. IconTitleSubtitle is its own member, not IconTitle
    ''' combined with TitleSubtitle.
    ''' </summary>
    Friend Enum DRAVOLIOPanelShellHeaderLayout
        None = 0
        TitleOnly = 1
        IconTitle = 2
        TitleSubtitle = 3
        IconTitleSubtitle = 4
    End Enum

    ''' <summary>
    ''' Values rise from None through Hero, so comparing the numbers follows this order.
    ''' </summary>
    Friend Enum DRAVOLIOPanelShellHeaderSize
        None = 0
        Thin = 1
        Compact = 2
        Normal = 3
        Comfortable = 4
        Hero = 5
    End Enum

    Friend Enum DRAVOLIOPanelShellHitTarget
        None = 0
        Header = 1
        CloseButton = 2
        Content = 3
    End Enum

    ''' <summary>
    ''' Uses the same names and numbers as DRAVOLIOSurfaceStrength, including ThemeDefault = 0, so a
    ''' cast through Integer maps each level to its namesake.
    ''' </summary>
    Friend Enum DRAVOLIOPanelShellStrength
        ThemeDefault = 0
        Level1 = 1
        Level2 = 2
        Level3 = 3
        Level4 = 4
        Level5 = 5
        Level6 = 6
        Subtle = Level1
        Low = Level2
        Normal = Level3
        High = Level4
        Accent = Level5
        Override = Level6
    End Enum

    ''' <summary>
    ''' Acrylic is 0, so a default recipe is Acrylic.
    ''' </summary>
    Friend Enum DRAVOLIOPanelShellSurfaceRecipeKind
        Acrylic = 0
        ListSurface = 1
    End Enum

    Friend Structure DRAVOLIOReadyFormShellResult
        Friend PanelRect As SKRect
        Friend ContentRect As SKRect
    End Structure

    ''' <summary>
    ''' DRAVOLIOSurfaceFramePalette repeats these seven fields under the same names. A field added
    ''' here needs its counterpart there.
    ''' </summary>
    Friend Structure DRAVOLIOSurfaceFrameBodySpec
        Friend TopColor As SKColor
        Friend MidColor As SKColor
        Friend BottomColor As SKColor
        Friend WashColor As SKColor
        Friend DrawColdTint As Boolean
        Friend ColdTintColor As SKColor
        Friend ColdTintAlpha As Byte
    End Structure

    Friend Structure DRAVOLIOSurfaceFrameBorderPalette
        Friend OuterColor As SKColor
        Friend InnerColor As SKColor
        Friend HairlineColor As SKColor
        Friend GlowColor As SKColor
    End Structure

    ''' <summary>
    ''' The first four colors match DRAVOLIOSurfaceFrameBorderPalette field for field. Each of the
    ''' four layers has its own Draw flag, and all four are False in a default instance.
    ''' </summary>
    Friend Structure DRAVOLIOSurfaceFrameBorderSpec
        Friend OuterColor As SKColor
        Friend InnerColor As SKColor
        Friend HairlineColor As SKColor
        Friend GlowColor As SKColor
        Friend OuterStrokePx As Single
        Friend InnerStrokePx As Single
        Friend HairlineStrokePx As Single
        Friend GlowStrokePx As Single
        Friend InnerInsetPx As Single
        Friend HairlineAlpha As Byte
        Friend GlowAlpha As Byte
        Friend GlowBlurSigmaPx As Single
        Friend DrawOuter As Boolean
        Friend DrawInner As Boolean
        Friend DrawHairline As Boolean
        Friend DrawGlow As Boolean
    End Structure

    ''' <summary>
    ''' A default instance has Draw False and zero insets and height.
    ''' </summary>
    Friend Structure DRAVOLIOSurfaceFrameLiftSpec
        Friend Draw As Boolean
        Friend TopColor As SKColor
        Friend MidColor As SKColor
        Friend InsetXPx As Single
        Friend InsetTopPx As Single
        Friend HeightPx As Single
    End Structure

    ''' <summary>
    ''' This is the flattened form of DRAVOLIOSurfaceFrameSpec. Body fields keep their own names,
    ''' lift fields take a Lift prefix (DrawLift stands for Draw), and the border carries colors
    ''' only. Stroke widths, inset, glow blur and the border Draw flags exist only in the spec.
    ''' </summary>
    Friend Structure DRAVOLIOSurfaceFramePalette
        Friend TopColor As SKColor
        Friend MidColor As SKColor
        Friend BottomColor As SKColor
        Friend WashColor As SKColor
        Friend DrawColdTint As Boolean
        Friend ColdTintColor As SKColor
        Friend ColdTintAlpha As Byte
        Friend DrawLift As Boolean
        Friend LiftTopColor As SKColor
        Friend LiftMidColor As SKColor
        Friend LiftInsetXPx As Single
        Friend LiftInsetTopPx As Single
        Friend LiftHeightPx As Single
        Friend Border As DRAVOLIOSurfaceFrameBorderPalette
    End Structure

    ''' <summary>
    ''' Assigning this structure copies the body, lift and border parts together.
    ''' </summary>
    Friend Structure DRAVOLIOSurfaceFrameSpec
        Friend Body As DRAVOLIOSurfaceFrameBodySpec
        Friend Lift As DRAVOLIOSurfaceFrameLiftSpec
        Friend Border As DRAVOLIOSurfaceFrameBorderSpec
    End Structure

    ''' <summary>
    ''' There is no 0 member, unlike DRAVOLIOSurfaceStrength. A default field of this type therefore
    ''' holds 0, which has no name, and ThemeDefault has no counterpart here.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceFrameStrength
        Level1 = 1
        Level2 = 2
        Level3 = 3
        Level4 = 4
        Level5 = 5
        Level6 = 6
    End Enum

    Friend Enum DRAVOLIOSurfaceMaterialAdoptionStatus
        Unknown = 0
        SlotAdoptionReady = 1
        MissingConsumerSlotCatalog = 2
        BlockedByComponentExplicitRuntimeBypass = 3
        BlockedByMissingSlotRuntimeGateway = 4
        BlockedByConsumerSlotMappingGap = 5
    End Enum

    ''' <summary>
    ''' CommerciallyReady is 1, and every blocker follows from 2 to 7; Unknown is the default.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceMaterialIntegrityStatus
        Unknown = 0
        CommerciallyReady = 1
        BlockedByMaterialIdentity = 2
        BlockedByFramePairing = 3
        BlockedBySlotRouting = 4
        BlockedByDesignerIntegration = 5
        BlockedByScopeBoundary = 6
        BlockedByRuntimeRoute = 7
    End Enum

    Friend Enum DRAVOLIOSurfaceMaterialSlotRoutingStatus
        Unknown = 0
        SlotRoutingReady = 1
        MissingProfiles = 2
        BlockedByNonCanonicalMaterial = 3
        BlockedByElementSpecificProfileName = 4
        BlockedByResolverFailure = 5
    End Enum

    Friend Enum DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus
        Unknown = 0
        Aligned = 1
        BlockedByOwnershipInventoryDrift = 2
        BlockedByCurrentVisualCaptureDrift = 3
        BlockedByRuntimeAlignmentDrift = 4
        BlockedByRuntimeSurfaceVisualApplicationDrift = 5
        BlockedByFrameRuntimeProofDrift = 6
        BlockedBySurfaceOnlyScopeDrift = 7
    End Enum

    ''' <summary>
    ''' Every rectangle carries a Px suffix and is in pixels. A default instance has all rectangles
    ''' empty and Opacity 0.
    ''' </summary>
    Friend Structure DRAVOLIOToastLayoutInfo
        Friend ToastId As Integer
        Friend PanelRectPx As SKRect
        Friend AccentRectPx As SKRect
        Friend TitleRectPx As SKRect
        Friend MessageRectPx As SKRect
        Friend ActionRectPx As SKRect
        Friend UndoRectPx As SKRect
        Friend CloseRectPx As SKRect
        Friend LifetimeBarRectPx As SKRect
        Friend Opacity As Single
        Friend RemainingRatio As Single
    End Structure

    ''' <summary>
    ''' Closed is 0, so a status that was never assigned reads as Closed. The Blocked members start
    ''' at 1.
    ''' </summary>
    Friend Enum DRAVOLIOVisualComponentShadowOwnershipStatus
        Closed = 0
        BlockedByLocalBlurredShadow = 1
        BlockedByLocalFlatShadow = 2
        BlockedByMissingShadowSystemGateway = 3
    End Enum

    ''' <summary>
    ''' Closed is 0 here as well, so the default value reads as Closed.
    ''' </summary>
    Friend Enum DRAVOLIOVisualComponentSurfaceMaterialAdoptionStatus
        Closed = 0
        BlockedByCardPrimitiveRoute = 1
        BlockedByDefaultSurfaceConsumerRoute = 2
        BlockedByDirectContainerRoute = 3
        BlockedByFrameBodyMaterialRoute = 4
        BlockedByInteractiveScopeLeak = 5
    End Enum

    Friend Enum DRAVOLIOVisualFolderHygieneStatus
        Unknown = 0
        Clean = 1
        BlockedByComponentChromeNesting = 2
        BlockedByMissingMaterialRoute = 3
        BlockedByLegacyVisualOwner = 4
    End Enum

    Friend Enum DRAVOLIOVisualMaterialMigrationClosureStatus
        Unknown = 0
        Closed = 1
        BlockedBySurfaceAlignment = 2
        BlockedByMaterialRuntime = 3
        BlockedByThemeBoundary = 4
        BlockedByOwnershipGap = 5
    End Enum

    Friend Enum DRAVOLIOVisualMaterialRegionCompositionStatus
        Unknown = 0
        Closed = 1
        BlockedByMissingFriendComposition = 2
        BlockedByMissingSemanticGatewayRoutes = 3
        BlockedByMissingImageViewerAuthoringProof = 4
        BlockedByPublicRegionApi = 5
    End Enum

    Friend Enum DRAVOLIOVisualOwnershipArea
        Unknown = 0
        Surface = 1
        Shadow = 2
        Effects = 3
        Interaction = 4
        ComponentChrome = 5
        VisualPrimitives = 6
        SharedTokens = 7
        ThemeBoundary = 8
    End Enum

    Friend Enum DRAVOLIOVisualOwnershipStatus
        Unknown = 0
        Ready = 1
        BlockedBySurfaceAlignment = 2
        BlockedByMissingDedicatedOwner = 3
        BlockedByThemeRenderingLeak = 4
        BlockedByParallelRoute = 5
        BlockedByVisualRegressionRisk = 6
    End Enum

    ''' <summary>
    ''' Closed is 0, so the default value reads as Closed.
    ''' </summary>
    Friend Enum DRAVOLIOVisualSurfaceMaterialCoverageStatus
        Closed = 0
        BlockedByMissingComponentGateway = 1
        BlockedByLowLevelComponentRouteLeak = 2
        BlockedByIncompleteCentralRouteCoverage = 3
        BlockedByIncompleteComponentSurfaceCoverage = 4
        BlockedByInteractiveScopeLeak = 5
    End Enum

    ''' <summary>
    ''' Closed is 0, so the default value reads as Closed.
    ''' </summary>
    Friend Enum DRAVOLIOVisualSurfaceMaterialSwitchReadinessStatus
        Closed = 0
        BlockedByMissingRuntimeSwitch = 1
        BlockedByNonInertDefault = 2
        BlockedBySlotResolverBypass = 3
        BlockedByRuntimeSurfaceBypass = 4
        BlockedByFrameBackedSurfaceBypass = 5
        BlockedByExplicitOverrideRegression = 6
    End Enum

End Namespace
