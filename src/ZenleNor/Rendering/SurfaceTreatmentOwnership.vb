' Holds the data and rules for surface treatment ownership: a request type for a consumer's
' material and frame choice, a report that summarizes an inventory, and a builder that produces
' that inventory. The request cleans its inputs once in its constructor and is read-only
' afterwards. The builder walks
' DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentOwnershipConsumers(), maps each kind to a fixed
' inventory entry, and passes those entries with the registered material profiles to the report
' constructor. The report computes every count and flag once, in that constructor, from its own
' copies of the arrays. Later properties depend on earlier ones, so the assignment order in the
' constructor must be kept.
Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Immutable request naming the consumer, the wanted material and frame keys, a frame strength,
    ''' and whether the material or frame is an explicit override; the constructor decides which
    ''' override flags actually survive.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentResolutionRequest

        Friend Sub New(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                       ByVal requestedMaterialKey As String,
                       ByVal requestedFrameKey As String,
                       ByVal requestedFrameStrength As DRAVOLIOSurfaceFrameStrength,
                       ByVal hasExplicitMaterialOverride As Boolean,
                       ByVal hasExplicitFrameOverride As Boolean)
            _ConsumerKind = consumerKind
            ' A null, empty or all-whitespace material key becomes "auto"; other keys are trimmed,
            ' so "  glass " is stored as "glass".
            _RequestedMaterialKey = Normalize(requestedMaterialKey, "auto")
            ' The frame key falls back to an empty string, which the override check below treats
            ' as "no frame requested".
            _RequestedFrameKey = Normalize(requestedFrameKey, String.Empty)
            ' A strength cast from an integer outside the enum's defined values is replaced by
            ' Level3, the same default CreateDefault uses.
            _RequestedFrameStrength = NormalizeStrength(requestedFrameStrength)
            ' The material override flag is kept only when the caller asked for it and the cleaned
            ' key is not "auto" in any casing; CreateMaterialOverride(kind, " Auto ", s) yields
            ' HasExplicitMaterialOverride = False.
            _HasExplicitMaterialOverride = hasExplicitMaterialOverride AndAlso Not IsAutoMaterial(_RequestedMaterialKey)
            ' The frame override needs a non-empty trimmed key, so a frameKey of "   " clears this
            ' flag while the material flag may still be True.
            _HasExplicitFrameOverride = hasExplicitFrameOverride AndAlso _RequestedFrameKey.Length > 0
        End Sub

        ''' <summary>
        ''' Backing fields are assigned only in the constructor, so a request never changes after
        ''' creation.
        ''' </summary>
        Private ReadOnly _ConsumerKind As DRAVOLIOSurfaceTreatmentConsumerKind
        Private ReadOnly _RequestedMaterialKey As String
        Private ReadOnly _RequestedFrameKey As String
        Private ReadOnly _RequestedFrameStrength As DRAVOLIOSurfaceFrameStrength
        Private ReadOnly _HasExplicitMaterialOverride As Boolean
        Private ReadOnly _HasExplicitFrameOverride As Boolean

        Friend ReadOnly Property ConsumerKind As DRAVOLIOSurfaceTreatmentConsumerKind
            Get
                Return _ConsumerKind
            End Get
        End Property

        Friend ReadOnly Property RequestedMaterialKey As String
            Get
                Return _RequestedMaterialKey
            End Get
        End Property

        Friend ReadOnly Property RequestedFrameKey As String
            Get
                Return _RequestedFrameKey
            End Get
        End Property

        Friend ReadOnly Property RequestedFrameStrength As DRAVOLIOSurfaceFrameStrength
            Get
                Return _RequestedFrameStrength
            End Get
        End Property

        Friend ReadOnly Property HasExplicitMaterialOverride As Boolean
            Get
                Return _HasExplicitMaterialOverride
            End Get
        End Property

        Friend ReadOnly Property HasExplicitFrameOverride As Boolean
            Get
                Return _HasExplicitFrameOverride
            End Get
        End Property

        ''' <summary>
        ''' Shorthand for a default request at strength Level3.
        ''' </summary>
        Friend Shared Function CreateDefault(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As DRAVOLIOSurfaceTreatmentResolutionRequest
            Return CreateDefault(consumerKind, DRAVOLIOSurfaceFrameStrength.Level3)
        End Function

        Friend Shared Function CreateDefault(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind, ByVal frameStrength As DRAVOLIOSurfaceFrameStrength) As DRAVOLIOSurfaceTreatmentResolutionRequest
            ' Default request: "auto" material, no frame key, no override flags, so both override
            ' properties read False.
            Return New DRAVOLIOSurfaceTreatmentResolutionRequest(consumerKind, "auto", String.Empty, frameStrength, False, False)
        End Function

        Friend Shared Function CreateMaterialOverride(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                      ByVal materialKey As String,
                                                      ByVal frameStrength As DRAVOLIOSurfaceFrameStrength) As DRAVOLIOSurfaceTreatmentResolutionRequest
            ' Asks for a material override only; the constructor still drops the flag when
            ' materialKey is blank or "auto".
            Return New DRAVOLIOSurfaceTreatmentResolutionRequest(consumerKind, materialKey, String.Empty, frameStrength, True, False)
        End Function

        Friend Shared Function CreateMaterialAndFrameOverride(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                              ByVal materialKey As String,
                                                              ByVal frameKey As String,
                                                              ByVal frameStrength As DRAVOLIOSurfaceFrameStrength) As DRAVOLIOSurfaceTreatmentResolutionRequest
            ' Asks for both overrides; each flag is kept on its own, depending on whether its key
            ' survives cleaning.
            Return New DRAVOLIOSurfaceTreatmentResolutionRequest(consumerKind, materialKey, frameKey, frameStrength, True, True)
        End Function

        ''' <summary>
        ''' Null-safe trim; returns the fallback only when nothing is left after trimming.
        ''' </summary>
        Private Shared Function Normalize(ByVal value As String, ByVal fallback As String) As String
            Dim normalized As String = If(value, String.Empty).Trim()
            Return If(normalized.Length = 0, fallback, normalized)
        End Function

        ''' <summary>
        ''' True for null, blank or any casing of "auto", because blank keys are first turned into
        ''' "auto" before the case-insensitive compare.
        ''' </summary>
        Private Shared Function IsAutoMaterial(ByVal materialKey As String) As Boolean
            Return String.Equals(Normalize(materialKey, "auto"), "auto", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Enum.IsDefined checks for an exact declared value, so any other value falls back to
        ''' Level3.
        ''' </summary>
        Private Shared Function NormalizeStrength(ByVal value As DRAVOLIOSurfaceFrameStrength) As DRAVOLIOSurfaceFrameStrength
            Return If([Enum].IsDefined(GetType(DRAVOLIOSurfaceFrameStrength), value), value, DRAVOLIOSurfaceFrameStrength.Level3)
        End Function

    End Class

    ''' <summary>
    ''' Read-only snapshot of an ownership inventory and its material profiles, with counts and a
    ''' completeness flag worked out once at construction.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentOwnershipReport

        ''' <summary>
        ''' May hold Nothing elements; the count loops skip them, but
        ''' ExcludesInteractiveControlConsumersFromEntries returns False on one, and that also makes
        ''' the inventory incomplete.
        ''' </summary>
        Private ReadOnly _entries As DRAVOLIOSurfaceTreatmentInventoryEntry()
        Private ReadOnly _materialProfiles As DRAVOLIOSurfaceTreatmentMaterialProfile()

        ''' <summary>
        ''' Get-only auto-properties like this one are set through their backing fields (such as
        ''' _Name) in the constructor, so they are fixed once the report exists.
        ''' </summary>
        Friend ReadOnly Property Name As String

        Friend ReadOnly Property ExistingMaterialRegistryName As String

        Friend ReadOnly Property OfficialFrameOwnerName As String

        Friend ReadOnly Property EntryCount As Integer

        Friend ReadOnly Property SurfaceVisualOwnedCount As Integer

        Friend ReadOnly Property LegacyPainterSurfaceCount As Integer

        Friend ReadOnly Property CapturedMaterialRequiredCount As Integer

        Friend ReadOnly Property FramePairingRequiredCount As Integer

        Friend ReadOnly Property IdentityPreservingMaterialCount As Integer

        Friend ReadOnly Property CompatibilityAliasCount As Integer

        Friend ReadOnly Property HasParallelSurfaceTreatmentSystemBlocker As Boolean

        Friend ReadOnly Property HasCompleteOwnershipInventory As Boolean

        Friend ReadOnly Property ExcludesInteractiveControlConsumers As Boolean

        Friend Sub New(ByVal name As String,
                       ByVal entries As DRAVOLIOSurfaceTreatmentInventoryEntry(),
                       ByVal materialProfiles As DRAVOLIOSurfaceTreatmentMaterialProfile())
            ' A blank or null name gets a generic inventory title.
            Me._Name = Normalize(name, "Surface Treatment Ownership Inventory")
            ' A null array becomes an empty one so every loop below can run; all counts are then
            ' zero.
            _entries = If(entries, New DRAVOLIOSurfaceTreatmentInventoryEntry() {})
            _materialProfiles = If(materialProfiles, New DRAVOLIOSurfaceTreatmentMaterialProfile() {})
            ' The registry and frame owner names are fixed text, not taken from any input.
            _ExistingMaterialRegistryName = "DRAVOLIOSurfaceMaterialRegistry"
            _OfficialFrameOwnerName = "VisualSurfaceFrame"
            ' Counts array slots, Nothing elements included, so it can be larger than the sum of
            ' the per-status counts.
            _EntryCount = _entries.Length
            _SurfaceVisualOwnedCount = CountEntries(DRAVOLIOSurfaceTreatmentOwnershipStatus.SurfaceVisualOwned)
            ' Two statuses are added together here; a Case Else entry from the builder
            ' (DocumentedLegacyPainterSurface) is counted in this total.
            _LegacyPainterSurfaceCount = CountEntries(DRAVOLIOSurfaceTreatmentOwnershipStatus.DocumentedLegacyPainterSurface) +
                                         CountEntries(DRAVOLIOSurfaceTreatmentOwnershipStatus.CurrentVisualCaptureRequired)
            _CapturedMaterialRequiredCount = CountCapturedEntries()
            _FramePairingRequiredCount = CountFramePairingEntries()
            _IdentityPreservingMaterialCount = CountIdentityPreservingProfiles()
            _CompatibilityAliasCount = CountCompatibilityAliasProfiles()
            ' One BlockedByParallelPath entry is enough to set the blocker.
            _HasParallelSurfaceTreatmentSystemBlocker = CountEntries(DRAVOLIOSurfaceTreatmentOwnershipStatus.BlockedByParallelPath) > 0
            ' Must be assigned before the completeness line, which reads this property and
            ' HasParallelSurfaceTreatmentSystemBlocker; moved later, it would still hold its
            ' default False there.
            _ExcludesInteractiveControlConsumers = ExcludesInteractiveControlConsumersFromEntries()
            ' All five checks must pass. With a catalog count of 4: four entries, all
            ' SurfaceVisualOwned, gives True; one Nothing entry keeps EntryCount at 4 but owned
            ' count at 3, so False; one kind listed twice and another missing passes both counts
            ' but fails ContainsAllCatalogConsumers.
            _HasCompleteOwnershipInventory = EntryCount = DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentOwnershipConsumerCount AndAlso
                                             SurfaceVisualOwnedCount = DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentOwnershipConsumerCount AndAlso
                                             ContainsAllCatalogConsumers() AndAlso
                                             ExcludesInteractiveControlConsumers AndAlso
                                             Not HasParallelSurfaceTreatmentSystemBlocker
        End Sub

        ''' <summary>
        ''' Returns True for an empty array; returns False at the first Nothing entry or the first
        ''' kind the catalog does not report as excluded.
        ''' </summary>
        Private Function ExcludesInteractiveControlConsumersFromEntries() As Boolean
            For Each entry As DRAVOLIOSurfaceTreatmentInventoryEntry In _entries
                If entry Is Nothing Then Return False
                If Not DRAVOLIOSurfaceTreatmentConsumerCatalog.ExcludesInteractiveControlConsumer(entry.ConsumerKind) Then Return False
            Next

            Return True
        End Function

        Friend ReadOnly Property Entries As DRAVOLIOSurfaceTreatmentInventoryEntry()
            Get
                ' Array.Clone makes a shallow copy: callers can rearrange or replace slots in
                ' their copy without touching the report, but the entry objects themselves are
                ' shared.
                Return DirectCast(_entries.Clone(), DRAVOLIOSurfaceTreatmentInventoryEntry())
            End Get
        End Property

        Friend ReadOnly Property MaterialProfiles As DRAVOLIOSurfaceTreatmentMaterialProfile()
            Get
                ' Same shallow copy as Entries, for the profile array.
                Return DirectCast(_materialProfiles.Clone(), DRAVOLIOSurfaceTreatmentMaterialProfile())
            End Get
        End Property

        ''' <summary>
        ''' Linear scan that ignores Nothing entries; True once any entry has the kind.
        ''' </summary>
        Friend Function ContainsConsumerKind(ByVal kind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            For Each entry As DRAVOLIOSurfaceTreatmentInventoryEntry In _entries
                If entry IsNot Nothing AndAlso entry.ConsumerKind = kind Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Each catalog kind needs at least one matching entry, and extra copies of a kind do not
        ''' make up for a missing one. An empty catalog gives True.
        ''' </summary>
        Private Function ContainsAllCatalogConsumers() As Boolean
            For Each kind As DRAVOLIOSurfaceTreatmentConsumerKind In DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentOwnershipConsumers()
                If Not ContainsConsumerKind(kind) Then Return False
            Next

            Return True
        End Function

        ''' <summary>
        ''' Counts non-Nothing entries whose Status equals the given value exactly.
        ''' </summary>
        Private Function CountEntries(ByVal status As DRAVOLIOSurfaceTreatmentOwnershipStatus) As Integer
            Dim count As Integer = 0
            For Each entry As DRAVOLIOSurfaceTreatmentInventoryEntry In _entries
                If entry IsNot Nothing AndAlso entry.Status = status Then count += 1
            Next
            Return count
        End Function

        ''' <summary>
        ''' Counts entries that need captured material; for builder-made reports this is 0, since
        ''' every NewEntry call passes False for that flag.
        ''' </summary>
        Private Function CountCapturedEntries() As Integer
            Dim count As Integer = 0
            For Each entry As DRAVOLIOSurfaceTreatmentInventoryEntry In _entries
                If entry IsNot Nothing AndAlso entry.RequiresCapturedMaterial Then count += 1
            Next
            Return count
        End Function

        ''' <summary>
        ''' Counts entries that need material and frame pairing; in the builder every named case
        ''' passes True and only Case Else passes False.
        ''' </summary>
        Private Function CountFramePairingEntries() As Integer
            Dim count As Integer = 0
            For Each entry As DRAVOLIOSurfaceTreatmentInventoryEntry In _entries
                If entry IsNot Nothing AndAlso entry.RequiresMaterialFramePairing Then count += 1
            Next
            Return count
        End Function

        ''' <summary>
        ''' Counts profiles whose ThemeInfluenceMode is IdentityPreserving, skipping Nothing
        ''' profiles.
        ''' </summary>
        Private Function CountIdentityPreservingProfiles() As Integer
            Dim count As Integer = 0
            For Each profile As DRAVOLIOSurfaceTreatmentMaterialProfile In _materialProfiles
                If profile IsNot Nothing AndAlso profile.ThemeInfluenceMode = DRAVOLIOSurfaceTreatmentThemeInfluenceMode.IdentityPreserving Then count += 1
            Next
            Return count
        End Function

        ''' <summary>
        ''' Counts profiles flagged as compatibility aliases, skipping Nothing profiles.
        ''' </summary>
        Private Function CountCompatibilityAliasProfiles() As Integer
            Dim count As Integer = 0
            For Each profile As DRAVOLIOSurfaceTreatmentMaterialProfile In _materialProfiles
                If profile IsNot Nothing AndAlso profile.IsCompatibilityAlias Then count += 1
            Next
            Return count
        End Function

        ''' <summary>
        ''' Same trim-and-fallback as the request's Normalize; changes to one should be made to
        ''' both.
        ''' </summary>
        Private Shared Function Normalize(ByVal value As String, ByVal fallback As String) As String
            Dim normalized As String = If(value, String.Empty).Trim()
            Return If(normalized.Length = 0, fallback, normalized)
        End Function

    End Class

    ''' <summary>
    ''' Shared-only factory; the private constructor means it is never instantiated.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentOwnershipInventoryBuilder

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Makes one entry per kind, in the order the catalog yields them, so a kind listed twice
        ''' in the catalog yields two entries.
        ''' </summary>
        Friend Shared Function BuildCurrentSurfaceTreatmentInventory() As DRAVOLIOSurfaceTreatmentOwnershipReport
            Dim entries As New List(Of DRAVOLIOSurfaceTreatmentInventoryEntry)()
            For Each kind As DRAVOLIOSurfaceTreatmentConsumerKind In DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentOwnershipConsumers()
                entries.Add(BuildInventoryEntry(kind))
            Next

            ' An explicit title is passed, so the report's default name is not used; the profile
            ' array comes straight from the profile catalog.
            Return New DRAVOLIOSurfaceTreatmentOwnershipReport("Surface Treatment Ownership Inventory & Governance",
                                                          entries.ToArray(),
                                                          DRAVOLIOSurfaceTreatmentMaterialProfileCatalog.RegisteredProfiles())
        End Function

        ''' <summary>
        ''' Maps each consumer kind to a fixed set of descriptive strings and flags. NewEntry
        ''' arguments are positional, so the order of the three Boolean literals decides which
        ''' report counts they feed.
        ''' </summary>
        Private Shared Function BuildInventoryEntry(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As DRAVOLIOSurfaceTreatmentInventoryEntry
            Select Case consumerKind
                ' This case and ApplicationChromeSurface are the only ones whose default material
                ' key is "surface.material.platform-default" rather than "auto".
                Case DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface
                    Return NewEntry(consumerKind,
                                    "PanelShell / PanelShellDialog / MessageBox / FilePicker / FileExplorer",
                                    "Dialog",
                                    "DRAVOLIOSurfaceVisualStyleIds.PlatformDialogFrame -> DRAVOLIOSurfaceMaterialRegistry",
                                    "DRAVOLIOSurfaceVisualStyleIds.PlatformDialogFrame -> DRAVOLIOSurfaceFrameIds.PlatformDefault",
                                    "DRAVOLIOSurfaceFrameStrength.Level1-Level6 through VisualSurfaceFrame",
                                    "surface.material.platform-default",
                                    "platform.default",
                                    DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound,
                                    DRAVOLIOSurfaceTreatmentOwnershipStatus.SurfaceVisualOwned,
                                    True,
                                    False,
                                    True,
                                    "This is the current canonical complete surface style and must remain visually unchanged.")

                ' Same keys, theme mode and flags as the panel shell entry; only the descriptions
                ' differ.
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface
                    Return NewEntry(consumerKind,
                                    "Application startup shell / ready form surface",
                                    "Shell",
                                    "DRAVOLIOSurfaceVisualStyleIds.PlatformDialogFrame or PlatformDefault material through startup shell rendering",
                                    "DRAVOLIOSurfaceFrameIds.PlatformDefault",
                                    "VisualSurfaceFrame strength levels where the shell consumes reusable frames",
                                    "surface.material.platform-default",
                                    "platform.default",
                                    DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound,
                                    DRAVOLIOSurfaceTreatmentOwnershipStatus.SurfaceVisualOwned,
                                    True,
                                    False,
                                    True,
                                    "Application shell consumers are already close to the official style path.")

                ' Uses ThemeTinted, so it does not add to the report's IdentityPreserving profile
                ' count, which looks only at material profiles anyway.
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface
                    Return NewEntry(consumerKind,
                                    "ProgressBar / OperationProgressBox container surface",
                                    "Control",
                                    "ContainerSurfaceMaterialKey resolved through DRAVOLIOSurfaceMaterialRegistry",
                                    "Progress-specific container chrome; not yet a material-paired frame profile",
                                    "DRAVOLIOSurfaceStrength and component-local progress state",
                                    "auto",
                                    "platform.default",
                                    DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted,
                                    DRAVOLIOSurfaceTreatmentOwnershipStatus.SurfaceVisualOwned,
                                    True,
                                    False,
                                    True,
                                    "Progress already accepts a material key, but frame pairing still needs formal treatment governance.")

                ' ThemeBound, like the shell and TopBar entries; the other named surface kinds use
                ' ThemeTinted.
                Case DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface
                    Return NewEntry(consumerKind,
                                    "Application background / form surface",
                                    "Background",
                                    "DRAVOLIOBackground default painter; explicit material route uses VisualSurface runtime surface visual application",
                                    "No frame for background surface",
                                    "Surface strength only; frame repaint is not applicable",
                                    "auto",
                                    "platform.default",
                                    DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound,
                                    DRAVOLIOSurfaceTreatmentOwnershipStatus.SurfaceVisualOwned,
                                    True,
                                    False,
                                    True,
                                    "Auto keeps the current background painter; explicit material-key selection is routed through the official material registry.")

                ' Status SurfaceVisualOwned, as in every named case, so each adds to
                ' SurfaceVisualOwnedCount.
                Case DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface
                    Return NewEntry(consumerKind,
                                    "Card / elevated content surfaces",
                                    "Panel",
                                    "CardPainter default path; explicit material route uses VisualSurface runtime surface visual application",
                                    "Premium elevated shadow is preserved; explicit material changes the surface fill only",
                                    "Elevation/appearance profiles are preserved for Auto",
                                    "auto",
                                    "platform.default",
                                    DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted,
                                    DRAVOLIOSurfaceTreatmentOwnershipStatus.SurfaceVisualOwned,
                                    True,
                                    False,
                                    True,
                                    "Card Auto preserves the existing elevated look; explicit material keys route through the official runtime material helper.")

                ' Flags match the other named cases: consumes the visual surface, no captured
                ' material, needs frame pairing.
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface
                    Return NewEntry(consumerKind,
                                    "Toast panel surface",
                                    "Toast",
                                    "DRAVOLIOSurfaceFramePainter by default; explicit material route uses VisualSurface runtime surface visual application",
                                    "Toast overlay frame remains owned by existing toast renderer; explicit material changes the surface fill only",
                                    "Toast-specific overlay/elevation role is preserved for Auto",
                                    "auto",
                                    "platform.default",
                                    DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted,
                                    DRAVOLIOSurfaceTreatmentOwnershipStatus.SurfaceVisualOwned,
                                    True,
                                    False,
                                    True,
                                    "Toast Auto keeps the existing overlay panel; explicit material keys use the official resolver while text, accent, lifetime, and close/action behavior stay unchanged.")

                ' Tooltip entry; its notes text records that hit testing and timing are out of
                ' scope for material keys.
                Case DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface
                    Return NewEntry(consumerKind,
                                    "Tooltip surface",
                                    "Tooltip",
                                    "TooltipRenderer default drawing; explicit material route uses VisualSurface runtime surface visual application",
                                    "Tooltip-local arrow/border chrome remains local; explicit material changes the panel surface fill only",
                                    "Tooltip-specific lightweight overlay drawing is preserved for Auto",
                                    "auto",
                                    "platform.default",
                                    DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted,
                                    DRAVOLIOSurfaceTreatmentOwnershipStatus.SurfaceVisualOwned,
                                    True,
                                    False,
                                    True,
                                    "Tooltip Auto keeps the existing direct drawing; explicit material keys do not change hit testing, timing, or FloatRuntime ownership.")

                ' TopBar entry, ThemeBound, with the same "auto" and "platform.default" defaults
                ' as most cases.
                Case DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface
                    Return NewEntry(consumerKind,
                                    "TopBar chrome surface",
                                    "TopBar",
                                    "TopBarPainter default acrylic bar; explicit material route uses VisualSurface runtime surface visual application",
                                    "TopBar shadow and chrome overlays remain in the existing painter",
                                    "Application chrome strength policy; Auto preserves current bar rendering",
                                    "auto",
                                    "platform.default",
                                    DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound,
                                    DRAVOLIOSurfaceTreatmentOwnershipStatus.SurfaceVisualOwned,
                                    True,
                                    False,
                                    True,
                                    "TopBar Auto keeps the current premium acrylic bar; explicit material keys only replace the surface fill through the official runtime helper.")

                ' Toolbar entry; ThemeTinted with the standard flag pattern.
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface
                    Return NewEntry(consumerKind,
                                    "Toolbar strip surface",
                                    "Toolbar",
                                    "Toolbar layout container; explicit material route uses VisualSurface runtime surface visual application",
                                    "No separate Toolbar frame route in this pass",
                                    "Application chrome strength policy; Auto preserves the current transparent/layout-only toolbar behavior",
                                    "auto",
                                    "platform.default",
                                    DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted,
                                    DRAVOLIOSurfaceTreatmentOwnershipStatus.SurfaceVisualOwned,
                                    True,
                                    False,
                                    True,
                                    "Toolbar Auto remains visually unchanged; explicit material keys draw an owned toolbar strip surface before item layout.")

                ' GroupBox entry; its architecture role name "Panel" is the same as the card
                ' entry's.
                Case DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface
                    Return NewEntry(consumerKind,
                                    "GroupBox container surface",
                                    "Panel",
                                    "DRAVOLIOGroupBox renderer default path; explicit material route uses VisualSurface runtime surface visual application",
                                    "Existing DRAVOLIOGroupBox frame/border recipe remains owned by DRAVOLIOGroupBox renderer",
                                    "DRAVOLIOGroupBox border strength remains the public container frame-strength gateway",
                                    "auto",
                                    "platform.default",
                                    DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted,
                                    DRAVOLIOSurfaceTreatmentOwnershipStatus.SurfaceVisualOwned,
                                    True,
                                    False,
                                    True,
                                    "GroupBox Auto preserves the current container visual; explicit material keys change the container surface fill only and do not affect child controls.")

                ' Any kind without its own case gets a catalog display name,
                ' DocumentedLegacyPainterSurface status and all three flags False; if the catalog
                ' yields such a kind, the owned count falls short and the report is marked
                ' incomplete.
                Case Else
                    Return NewEntry(consumerKind,
                                    DRAVOLIOSurfaceTreatmentConsumerCatalog.ConsumerDisplayName(consumerKind),
                                    "Surface",
                                    "Not part of the current ownership catalog.",
                                    "Not part of the current ownership catalog.",
                                    "Not part of the current ownership catalog.",
                                    "auto",
                                    "platform.default",
                                    DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound,
                                    DRAVOLIOSurfaceTreatmentOwnershipStatus.DocumentedLegacyPainterSurface,
                                    False,
                                    False,
                                    False,
                                    "This consumer is not emitted by DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentOwnershipConsumers().")
            End Select
        End Function

        ''' <summary>
        ''' Thin adapter that keeps the case blocks short; it forwards every argument in order and
        ''' adds one fixed value the callers cannot set.
        ''' </summary>
        Private Shared Function NewEntry(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                         ByVal consumerName As String,
                                         ByVal architectureMaterialRoleName As String,
                                         ByVal currentMaterialSource As String,
                                         ByVal currentFrameSource As String,
                                         ByVal currentFrameStrengthSource As String,
                                         ByVal defaultMaterialKey As String,
                                         ByVal defaultFrameKey As String,
                                         ByVal themeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode,
                                         ByVal status As DRAVOLIOSurfaceTreatmentOwnershipStatus,
                                         ByVal consumesVisualSurface As Boolean,
                                         ByVal requiresCapturedMaterial As Boolean,
                                         ByVal requiresMaterialFramePairing As Boolean,
                                         ByVal notes As String) As DRAVOLIOSurfaceTreatmentInventoryEntry
            ' The fourteenth constructor argument is always True for entries built here, whatever
            ' the consumer kind.
            Return New DRAVOLIOSurfaceTreatmentInventoryEntry(
                consumerKind,
                consumerName,
                architectureMaterialRoleName,
                currentMaterialSource,
                currentFrameSource,
                currentFrameStrengthSource,
                defaultMaterialKey,
                defaultFrameKey,
                themeInfluenceMode,
                status,
                consumesVisualSurface,
                requiresCapturedMaterial,
                requiresMaterialFramePairing,
                True,
                notes)
        End Function

    End Class

End Namespace
