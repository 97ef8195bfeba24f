' The registry turns profile ids, loose spellings and compatibility aliases into a fixed set of
' surface material profiles, each giving individual surface slots a material key, frame key, frame
' strength and an integer level. Every Friend entry point takes the one shared lock and lazily
' seeds the six built-in profiles and their aliases before doing anything else, so callers need no
' setup call. Lookups canonicalize first: blank or "auto" becomes the platform default id, then a
' punctuation-insensitive keyword table is tried, then the alias table, and any other text is kept
' as typed. DRAVOLIOSurfaceMaterialSlotRoute is a read-only record whose constructor replaces
' blank, undefined or out-of-range inputs with fixed defaults, and whose IsRuntimeReady checks its
' treatment resolution.
Namespace ZenleNor.Rendering
    ''' <summary>
    ''' Static registry whose profile and alias tables are read and written only while holding
    ''' _Sync.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialSlotProfileRegistry
        ''' <summary>
        ''' The private constructor stops instantiation, since all state and members are Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Set to True only as the last step of seeding; it is read and written only inside
        ''' SyncLock _Sync, because every caller of EnsureDefaultsNoLock holds that lock.
        ''' </summary>
        Private Shared _Initialized As Boolean
        Private Shared ReadOnly _Sync As New Object()
        ''' <summary>
        ''' Keyed by each profile's Id exactly as supplied, compared case-insensitively, so a second
        ''' profile with the same Id replaces the first.
        ''' </summary>
        Private Shared ReadOnly _Profiles As New Dictionary(Of String, DRAVOLIOSurfaceMaterialSlotProfile)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Maps a trimmed alias to a trimmed canonical id, both case-insensitive; it is filled only
        ''' during seeding.
        ''' </summary>
        Private Shared ReadOnly _Aliases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Defaults are seeded before the store, so a caller's profile that reuses a built-in Id
        ''' replaces it for good instead of being overwritten by later seeding. The Id is stored as
        ''' given, not canonicalized, but lookups canonicalize first: a profile registered as
        ''' "glass" is kept, yet Resolve("glass") still returns the premium-glass profile.
        ''' </summary>
        Friend Shared Sub Register(profile As DRAVOLIOSurfaceMaterialSlotProfile)
            If profile Is Nothing Then Throw New ArgumentNullException(NameOf(profile))

            SyncLock _Sync
                EnsureDefaultsNoLock()
                _Profiles(profile.Id) = profile
            End SyncLock
        End Sub

        ''' <summary>
        ''' Always returns a profile, because unmatched ids fall back to the platform default, which
        ''' seeding guarantees exists. For example, " Premium_Glass " trims and collapses to
        ''' "premiumglass" and returns the premium-glass profile, while "unknown" passes through
        ''' canonicalization unchanged, misses the table and gets the platform default.
        ''' </summary>
        Friend Shared Function Resolve(profileId As String) As DRAVOLIOSurfaceMaterialSlotProfile
            SyncLock _Sync
                EnsureDefaultsNoLock()

                Dim normalizedProfileId As String = CanonicalizeNoLock(profileId)
                Dim profile As DRAVOLIOSurfaceMaterialSlotProfile = Nothing
                If _Profiles.TryGetValue(normalizedProfileId, profile) Then Return profile

                ' Null values never reach the table, since Register throws on Nothing and
                ' AddProfileNoLock skips it, so this fallback cannot yield Nothing.
                Return _Profiles("surface.material-profile.platform-default")
            End SyncLock
        End Function

        ''' <summary>
        ''' Uses the same canonicalization as Resolve but without the default fallback. Blank input
        ''' and "auto" still map to the platform default id, so they return True.
        ''' </summary>
        Friend Shared Function TryResolve(profileId As String, ByRef profile As DRAVOLIOSurfaceMaterialSlotProfile) As Boolean
            SyncLock _Sync
                EnsureDefaultsNoLock()

                Dim normalizedProfileId As String = CanonicalizeNoLock(profileId)
                If _Profiles.TryGetValue(normalizedProfileId, profile) Then Return True

                profile = Nothing
                Return False
            End SyncLock
        End Function

        ''' <summary>
        ''' Copies the values into a new array while still holding the lock, so callers can
        ''' enumerate the result without racing with Register. Order follows dictionary enumeration.
        ''' </summary>
        Friend Shared Function RegisteredProfiles() As DRAVOLIOSurfaceMaterialSlotProfile()
            SyncLock _Sync
                EnsureDefaultsNoLock()
                Dim results As New List(Of DRAVOLIOSurfaceMaterialSlotProfile)()
                For Each profile As DRAVOLIOSurfaceMaterialSlotProfile In _Profiles.Values
                    If profile IsNot Nothing Then results.Add(profile)
                Next
                Return results.ToArray()
            End SyncLock
        End Function

        ''' <summary>
        ''' Locked wrapper, so outside callers see the same canonical form that Resolve and
        ''' TryResolve look up.
        ''' </summary>
        Friend Shared Function Canonicalize(profileId As String) As String
            SyncLock _Sync
                EnsureDefaultsNoLock()
                Return CanonicalizeNoLock(profileId)
            End SyncLock
        End Function

        ''' <summary>
        ''' Checks only the alias table, using the trimmed input and no keyword collapsing.
        ''' "material-profile.default" returns True, while "glass", "auto", blank input and the
        ''' canonical ids themselves return False.
        ''' </summary>
        Friend Shared Function IsCompatibilityAlias(profileId As String) As Boolean
            SyncLock _Sync
                EnsureDefaultsNoLock()

                Dim normalized As String = Normalize(profileId)
                If normalized.Length = 0 Then Return False
                Return _Aliases.ContainsKey(normalized)
            End SyncLock
        End Function

        ''' <summary>
        ''' Resolution order is blank or "auto", then keywords, then aliases, then the trimmed input
        ''' unchanged. The caller must hold _Sync because the alias table is read here. A
        ''' pass-through value keeps its original casing, which still matches because _Profiles
        ''' ignores case.
        ''' </summary>
        Private Shared Function CanonicalizeNoLock(profileId As String) As String
            Dim normalized As String = Normalize(profileId)
            If normalized.Length = 0 OrElse String.Equals(normalized, "auto", StringComparison.OrdinalIgnoreCase) Then
                Return "surface.material-profile.platform-default"
            End If

            ' Underscores, hyphens, dots and spaces are removed and the rest lower-cased, so "Warm
            ' Paper", "warm_paper" and "WARM-PAPER" all become "warmpaper".
            Dim key As String = normalized.Replace("_", String.Empty).Replace("-", String.Empty).Replace(".", String.Empty).Replace(" ", String.Empty).ToLowerInvariant()
            Select Case key
                ' Each list also holds the collapsed forms of the full canonical id and its
                ' "material-profile." alias. A canonical id like
                ' "surface.material-profile.premium-glass" therefore resolves here, before the
                ' alias table is consulted.
                Case "default", "platform", "platformdefault", "materialprofiledefault", "surfacematerialprofileplatformdefault"
                    Return "surface.material-profile.platform-default"
                Case "glass", "premiumglass", "glassy", "glassypremium", "materialprofilepremiumglass", "surfacematerialprofilepremiumglass"
                    Return "surface.material-profile.premium-glass"
                Case "crystal", "nativecrystal", "crystalnative", "crystalice", "crystalicenative", "identitycrystal", "materialprofilecrystalnative", "surfacematerialprofilecrystalnative"
                    Return "surface.material-profile.crystal-native"
                Case "paper", "warmpaper", "nativepaper", "warmpapernative", "identitypaper", "materialprofilewarmpapernative", "surfacematerialprofilewarmpapernative"
                    Return "surface.material-profile.warm-paper-native"
                Case "graphite", "metal", "graphitechrome", "metalchrome", "materialprofilegraphitechrome", "surfacematerialprofilegraphitechrome"
                    Return "surface.material-profile.graphite-chrome"
                Case "media", "mediasurface", "mediachrome", "mediastage", "materialprofilemediasurface", "surfacematerialprofilemediasurface"
                    Return "surface.material-profile.media-surface"
            End Select

            ' Reached only when no keyword matched; the input is trimmed but not collapsed, so an
            ' alias must match apart from case and outer spaces.
            Dim [alias] As String = Nothing
            If _Aliases.TryGetValue(normalized, [alias]) Then Return [alias]
            Return normalized
        End Function

        ''' <summary>
        ''' Turns Nothing into an empty string and trims it, so callers can test Length without a
        ''' null check.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' The caller must hold _Sync. The flag is set only after every add succeeds, so if a
        ''' factory throws, the next call repeats seeding, and indexer assignment overwrites the
        ''' profiles already added instead of throwing on duplicates.
        ''' </summary>
        Private Shared Sub EnsureDefaultsNoLock()
            If _Initialized Then Return

            AddProfileNoLock(CreatePlatformDefaultProfile())
            AddProfileNoLock(CreatePremiumGlassProfile())
            AddProfileNoLock(CreateCrystalNativeProfile())
            AddProfileNoLock(CreateWarmPaperNativeProfile())
            AddProfileNoLock(CreateGraphiteChromeProfile())
            AddProfileNoLock(CreateMediaSurfaceProfile())
            AddAliasNoLock("material-profile.default", "surface.material-profile.platform-default")
            AddAliasNoLock("material-profile.premium-glass", "surface.material-profile.premium-glass")
            AddAliasNoLock("material-profile.crystal-native", "surface.material-profile.crystal-native")
            AddAliasNoLock("material-profile.warm-paper-native", "surface.material-profile.warm-paper-native")
            AddAliasNoLock("material-profile.graphite-chrome", "surface.material-profile.graphite-chrome")
            AddAliasNoLock("material-profile.media-surface", "surface.material-profile.media-surface")
            _Initialized = True
        End Sub

        ''' <summary>
        ''' Indexer assignment replaces any existing entry with the same Id instead of throwing.
        ''' </summary>
        Private Shared Sub AddProfileNoLock(profile As DRAVOLIOSurfaceMaterialSlotProfile)
            If profile Is Nothing Then Return
            _Profiles(profile.Id) = profile
        End Sub

        ''' <summary>
        ''' Blank aliases and aliases equal to their target, ignoring case, are dropped, so the
        ''' table never maps an id to itself.
        ''' </summary>
        Private Shared Sub AddAliasNoLock(aliasId As String, canonicalId As String)
            Dim normalizedAlias As String = Normalize(aliasId)
            Dim normalizedCanonical As String = Normalize(canonicalId)
            If normalizedAlias.Length = 0 OrElse normalizedCanonical.Length = 0 OrElse String.Equals(normalizedAlias, normalizedCanonical, StringComparison.OrdinalIgnoreCase) Then Return
            _Aliases(normalizedAlias) = normalizedCanonical
        End Sub

        ''' <summary>
        ''' Only Root, Header, Body and Footer get assignments, all with the same platform material
        ''' and frame at Level3 with 4.
        ''' </summary>
        Private Shared Function CreatePlatformDefaultProfile() As DRAVOLIOSurfaceMaterialSlotProfile
            Return New DRAVOLIOSurfaceMaterialSlotProfile(
                "surface.material-profile.platform-default",
                "Platform Default",
                New DRAVOLIOSurfaceMaterialSlotAssignment() {
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Root, "surface.material.platform-default", "platform.default", DRAVOLIOSurfaceFrameStrength.Level3, 4),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Header, "surface.material.platform-default", "platform.default", DRAVOLIOSurfaceFrameStrength.Level3, 4),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Body, "surface.material.platform-default", "platform.default", DRAVOLIOSurfaceFrameStrength.Level3, 4),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Footer, "surface.material.platform-default", "platform.default", DRAVOLIOSurfaceFrameStrength.Level3, 4)
                },
                "Default profile that preserves current visuals when no material personality is selected.")
        End Function

        ''' <summary>
        ''' Six slots: Body keeps the platform material, Root and Footer use soft mist at Level3
        ''' with 4, and Header, Toolbar and Overlay use Level4 with 5.
        ''' </summary>
        Private Shared Function CreatePremiumGlassProfile() As DRAVOLIOSurfaceMaterialSlotProfile
            Return New DRAVOLIOSurfaceMaterialSlotProfile(
                "surface.material-profile.premium-glass",
                "Premium Glass",
                New DRAVOLIOSurfaceMaterialSlotAssignment() {
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Root, "surface.material.soft-mist", "frame.soft-mist", DRAVOLIOSurfaceFrameStrength.Level3, 4),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Header, "surface.material.frosted-glass", "frame.frosted-glass", DRAVOLIOSurfaceFrameStrength.Level4, 5),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Toolbar, "surface.material.crystal-ice", "frame.crystal-ice", DRAVOLIOSurfaceFrameStrength.Level4, 5),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Body, "surface.material.platform-default", "platform.default", DRAVOLIOSurfaceFrameStrength.Level3, 4),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Overlay, "surface.material.frosted-glass", "frame.frosted-glass", DRAVOLIOSurfaceFrameStrength.Level4, 5),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Footer, "surface.material.soft-mist", "frame.soft-mist", DRAVOLIOSurfaceFrameStrength.Level3, 4)
                },
                "Reusable glass distribution for premium surfaces with a soft body and stronger chrome.")
        End Function

        ''' <summary>
        ''' Every slot uses the native crystal-ice material and frame. Strength rises from Body
        ''' (Level3, 4) through Root, Header and Toolbar (Level4, 5) to Overlay (Level5, 6).
        ''' </summary>
        Private Shared Function CreateCrystalNativeProfile() As DRAVOLIOSurfaceMaterialSlotProfile
            Return New DRAVOLIOSurfaceMaterialSlotProfile(
                "surface.material-profile.crystal-native",
                "Crystal Native",
                New DRAVOLIOSurfaceMaterialSlotAssignment() {
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Root, "surface.material.crystal-ice.native", "frame.crystal-ice", DRAVOLIOSurfaceFrameStrength.Level4, 5),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Header, "surface.material.crystal-ice.native", "frame.crystal-ice", DRAVOLIOSurfaceFrameStrength.Level4, 5),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Toolbar, "surface.material.crystal-ice.native", "frame.crystal-ice", DRAVOLIOSurfaceFrameStrength.Level4, 5),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Body, "surface.material.crystal-ice.native", "frame.crystal-ice", DRAVOLIOSurfaceFrameStrength.Level3, 4),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Overlay, "surface.material.crystal-ice.native", "frame.crystal-ice", DRAVOLIOSurfaceFrameStrength.Level5, 6)
                },
                "Identity-preserving Crystal Ice profile for testing or seeding a future crystal-driven theme.")
        End Function

        ''' <summary>
        ''' Every slot uses native warm paper. Body and Viewport are one step lighter (Level2, 3)
        ''' than Root, Header and Footer (Level3, 4).
        ''' </summary>
        Private Shared Function CreateWarmPaperNativeProfile() As DRAVOLIOSurfaceMaterialSlotProfile
            Return New DRAVOLIOSurfaceMaterialSlotProfile(
                "surface.material-profile.warm-paper-native",
                "Warm Paper Native",
                New DRAVOLIOSurfaceMaterialSlotAssignment() {
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Root, "surface.material.warm-paper.native", "frame.warm-paper", DRAVOLIOSurfaceFrameStrength.Level3, 4),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Header, "surface.material.warm-paper.native", "frame.warm-paper", DRAVOLIOSurfaceFrameStrength.Level3, 4),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Body, "surface.material.warm-paper.native", "frame.warm-paper", DRAVOLIOSurfaceFrameStrength.Level2, 3),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Footer, "surface.material.warm-paper.native", "frame.warm-paper", DRAVOLIOSurfaceFrameStrength.Level3, 4),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Viewport, "surface.material.warm-paper.native", "frame.warm-paper", DRAVOLIOSurfaceFrameStrength.Level2, 3)
                },
                "Identity-preserving warm paper distribution for readable, paper-led surfaces.")
        End Function

        ''' <summary>
        ''' Graphite metal on Header, Toolbar and Chrome at Level4 with 5, soft mist on Body, and
        ''' the platform material on Root.
        ''' </summary>
        Private Shared Function CreateGraphiteChromeProfile() As DRAVOLIOSurfaceMaterialSlotProfile
            Return New DRAVOLIOSurfaceMaterialSlotProfile(
                "surface.material-profile.graphite-chrome",
                "Graphite Chrome",
                New DRAVOLIOSurfaceMaterialSlotAssignment() {
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Root, "surface.material.platform-default", "platform.default", DRAVOLIOSurfaceFrameStrength.Level3, 4),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Header, "surface.material.graphite-metal", "frame.graphite-metal", DRAVOLIOSurfaceFrameStrength.Level4, 5),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Toolbar, "surface.material.graphite-metal", "frame.graphite-metal", DRAVOLIOSurfaceFrameStrength.Level4, 5),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Chrome, "surface.material.graphite-metal", "frame.graphite-metal", DRAVOLIOSurfaceFrameStrength.Level4, 5),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Body, "surface.material.soft-mist", "frame.soft-mist", DRAVOLIOSurfaceFrameStrength.Level3, 4)
                },
                "Graphite-led chrome distribution while keeping body surfaces calm and readable.")
        End Function

        ''' <summary>
        ''' Unlike the other built-ins, the integer here does not track frame strength one step
        ''' above it: Toolbar pairs Level1 with 3, Viewport Level1 with 2, and Overlay Level3 with
        ''' 3. Materials on Toolbar, Footer and Overlay differ from their frame keys.
        ''' </summary>
        Private Shared Function CreateMediaSurfaceProfile() As DRAVOLIOSurfaceMaterialSlotProfile
            Return New DRAVOLIOSurfaceMaterialSlotProfile(
                "surface.material-profile.media-surface",
                "Media Surface",
                New DRAVOLIOSurfaceMaterialSlotAssignment() {
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Root, "surface.material.platform-default", "platform.default", DRAVOLIOSurfaceFrameStrength.Level3, 4),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Toolbar, "surface.material.media-command-rail", "frame.soft-mist", DRAVOLIOSurfaceFrameStrength.Level1, 3),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Footer, "surface.material.media-footer-chrome", "frame.soft-mist", DRAVOLIOSurfaceFrameStrength.Level2, 3),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Viewport, "surface.material.frosted-glass", "frame.frosted-glass", DRAVOLIOSurfaceFrameStrength.Level1, 2),
                    New DRAVOLIOSurfaceMaterialSlotAssignment(DRAVOLIOSurfaceSlot.Overlay, "surface.material.media-toolbar-glass", "frame.frosted-glass", DRAVOLIOSurfaceFrameStrength.Level3, 3)
                },
                "Media distribution: PlatformDefault PanelShell root, dedicated command rail, integrated FrostedGlass media stage, calm footer rail, and floating toolbar glass overlays.")
        End Function
    End Class

    ''' <summary>
    ''' Read-only record of one slot's resolved material, frame and treatment; every property is set
    ''' once in the constructor.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialSlotRoute
        ''' <summary>
        ''' Blank or null strings fall back to the platform default ids, and the slot goes through
        ''' DRAVOLIOSurfaceSlotCatalog.Normalize. Role, treatmentResolution and both fallback flags
        ''' are stored unchanged, so TreatmentResolution may be Nothing.
        ''' </summary>
        Friend Sub New(profileId As String, slot As DRAVOLIOSurfaceSlot, role As DRAVOLIOSurfaceRole, materialKey As String, frameKey As String, frameStrength As DRAVOLIOSurfaceFrameStrength, surfaceStrengthLevel As Integer, treatmentResolution As DRAVOLIOSurfaceTreatmentResolution, usedProfileFallback As Boolean, usedSlotFallback As Boolean)
            Me._ProfileId = Normalize(profileId, "surface.material-profile.platform-default")
            Me._Slot = DRAVOLIOSurfaceSlotCatalog.Normalize(slot)
            Me._Role = role
            Me._MaterialKey = Normalize(materialKey, "surface.material.platform-default")
            Me._FrameKey = Normalize(frameKey, "platform.default")
            Me._FrameStrength = NormalizeFrameStrength(frameStrength)
            Me._SurfaceStrengthLevel = ClampLevel(surfaceStrengthLevel)
            Me._TreatmentResolution = treatmentResolution
            Me._UsedProfileFallback = usedProfileFallback
            Me._UsedSlotFallback = usedSlotFallback
        End Sub

        Friend ReadOnly Property ProfileId As String
        Friend ReadOnly Property Slot As DRAVOLIOSurfaceSlot
        Friend ReadOnly Property Role As DRAVOLIOSurfaceRole
        Friend ReadOnly Property MaterialKey As String
        Friend ReadOnly Property FrameKey As String
        Friend ReadOnly Property FrameStrength As DRAVOLIOSurfaceFrameStrength
        Friend ReadOnly Property SurfaceStrengthLevel As Integer
        Friend ReadOnly Property TreatmentResolution As DRAVOLIOSurfaceTreatmentResolution
        Friend ReadOnly Property UsedProfileFallback As Boolean
        Friend ReadOnly Property UsedSlotFallback As Boolean

        ''' <summary>
        ''' False when there is no treatment resolution. Otherwise it is True when any one of three
        ''' conditions holds: runtime compatibility, readiness for runtime consumption, or a status
        ''' of ResolvedWithMaterialFallback. A material fallback therefore still counts as ready.
        ''' </summary>
        Friend ReadOnly Property IsRuntimeReady As Boolean
            Get
                Return TreatmentResolution IsNot Nothing AndAlso
                       (TreatmentResolution.IsCompatibleForCurrentRuntime OrElse
                        TreatmentResolution.IsReadyForCurrentRuntimeConsumption OrElse
                        TreatmentResolution.CompatibilityStatus = DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedWithMaterialFallback)
            End Get
        End Property

        ''' <summary>
        ''' Same trim-or-empty rule as the registry's Normalize, but blank input returns the
        ''' caller's fallback instead of an empty string.
        ''' </summary>
        Private Shared Function Normalize(value As String, fallback As String) As String
            Dim normalized As String = If(value, String.Empty).Trim()
            Return If(normalized.Length = 0, fallback, normalized)
        End Function

        Private Shared Function NormalizeFrameStrength(value As DRAVOLIOSurfaceFrameStrength) As DRAVOLIOSurfaceFrameStrength
            ' Values outside the declared members, such as CType(99,
            ' DRAVOLIOSurfaceFrameStrength), become Level3. A value that combines defined members
            ' is undefined unless the enum declares it.
            If [Enum].IsDefined(GetType(DRAVOLIOSurfaceFrameStrength), value) Then Return value
            Return DRAVOLIOSurfaceFrameStrength.Level3
        End Function

        ''' <summary>
        ''' Keeps the level within 1 to 6, for example 0 becomes 1, 9 becomes 6, and 4 stays 4.
        ''' </summary>
        Private Shared Function ClampLevel(value As Integer) As Integer
            If value < 1 Then Return 1
            If value > 6 Then Return 6
            Return value
        End Function
    End Class
End Namespace
