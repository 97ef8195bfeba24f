' Holds a process-wide table of surface material definitions keyed by id, plus a table of
' compatibility aliases that map to canonical ids; both tables ignore case. Every entry point
' takes the same lock and first seeds the built-in definitions and aliases through
' EnsureDefaultsNoLock, so no startup call is needed. Lookups pass the key through the resolution
' normalizer, trim it, map an alias to its canonical id and then read the definition table; a
' blank key maps to the platform-default id. Registration runs the seeding before it writes, so a
' registered definition, even one that replaces a built-in id, is never overwritten by the seeding
' later.
Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialRegistry
        ''' <summary>
        ''' One lock covers both dictionaries and the initialized flag; every NoLock helper assumes
        ''' the caller already holds it.
        ''' </summary>
        Private Shared ReadOnly _sync As Object = New Object()
        ''' <summary>
        ''' Ids compare ordinally without case, so "Surface.Material.Soft-Mist" and
        ''' "surface.material.soft-mist" reach the same entry.
        ''' </summary>
        Private Shared ReadOnly _definitions As New Dictionary(Of String, DRAVOLIOSurfaceMaterialDefinition)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Maps a trimmed alias to a canonical id in a single hop; the canonical value is not
        ''' looked up again as an alias.
        ''' </summary>
        Private Shared ReadOnly _aliases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Set only at the end of a successful seeding, and read or written only under the lock.
        ''' </summary>
        Private Shared _initialized As Boolean = False

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Wraps a bare material in a definition that uses its Id as both id and display name, with
        ''' Unknown category and the platform-default frame key.
        ''' </summary>
        Friend Shared Sub Register(material As IMASSurfaceMaterial)
            If material Is Nothing Then
                Throw New ArgumentNullException(NameOf(material))
            End If

            ' Null, empty and whitespace-only ids are rejected before anything is stored.
            If String.IsNullOrWhiteSpace(material.Id) Then
                Throw New ArgumentException("Material Id is required.", NameOf(material))
            End If

            RegisterDefinition(New DRAVOLIOSurfaceMaterialDefinition(
                material.Id,
                material.Id,
                material,
                DRAVOLIOSurfaceMaterialCategory.Unknown,
                DRAVOLIOSurfaceMaterialVariant.Adaptive,
                "platform.default",
                DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound,
                False,
                False,
                Nothing,
                "Runtime material registration without catalog metadata."))
        End Sub

        ''' <summary>
        ''' Seeds the defaults before writing, so a definition with a built-in id replaces that
        ''' built-in for good. With a repeated id, the last write wins.
        ''' </summary>
        Friend Shared Sub RegisterDefinition(definition As DRAVOLIOSurfaceMaterialDefinition)
            If definition Is Nothing Then
                Throw New ArgumentNullException(NameOf(definition))
            End If

            SyncLock _sync
                EnsureDefaultsNoLock()
                _definitions(definition.Id) = definition
            End SyncLock
        End Sub

        ''' <summary>
        ''' Tries three sources in order: a matched definition, then the caller's fallback, then the
        ''' platform-default material. A key that becomes blank after trimming canonicalizes to the
        ''' platform-default id and matches, so the fallback is not used for it. The
        ''' platform-default id is seeded and never removed, so the last indexer read finds an
        ''' entry.
        ''' </summary>
        Friend Shared Function Resolve(materialKey As String, Optional fallback As IMASSurfaceMaterial = Nothing) As IMASSurfaceMaterial
            SyncLock _sync
                EnsureDefaultsNoLock()

                Dim definition As DRAVOLIOSurfaceMaterialDefinition = Nothing
                If TryResolveDefinitionNoLock(materialKey, definition) Then
                    Return definition.Material
                End If

                If fallback IsNot Nothing Then
                    Return fallback
                End If

                Return _definitions("surface.material.platform-default").Material
            End SyncLock
        End Function

        ''' <summary>
        ''' On a miss it sets material to Nothing and returns False; unlike Resolve, it takes no
        ''' fallback and substitutes no default.
        ''' </summary>
        Friend Shared Function TryResolve(materialKey As String, ByRef material As IMASSurfaceMaterial) As Boolean
            SyncLock _sync
                EnsureDefaultsNoLock()

                Dim definition As DRAVOLIOSurfaceMaterialDefinition = Nothing
                If TryResolveDefinitionNoLock(materialKey, definition) Then
                    material = definition.Material
                    Return True
                End If

                material = Nothing
                Return False
            End SyncLock
        End Function

        ''' <summary>
        ''' Like Resolve without a fallback parameter: a miss returns the platform-default
        ''' definition instead of Nothing.
        ''' </summary>
        Friend Shared Function ResolveDefinition(materialKey As String) As DRAVOLIOSurfaceMaterialDefinition
            SyncLock _sync
                EnsureDefaultsNoLock()

                Dim definition As DRAVOLIOSurfaceMaterialDefinition = Nothing
                If TryResolveDefinitionNoLock(materialKey, definition) Then
                    Return definition
                End If

                Return _definitions("surface.material.platform-default")
            End SyncLock
        End Function

        Friend Shared Function TryResolveDefinition(materialKey As String, ByRef definition As DRAVOLIOSurfaceMaterialDefinition) As Boolean
            SyncLock _sync
                EnsureDefaultsNoLock()
                Return TryResolveDefinitionNoLock(materialKey, definition)
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns True for canonical ids, for alias keys that map to a stored id, and for keys
        ''' that trim to blank, since those resolve to the platform default.
        ''' </summary>
        Friend Shared Function Contains(materialKey As String) As Boolean
            SyncLock _sync
                EnsureDefaultsNoLock()

                Dim definition As DRAVOLIOSurfaceMaterialDefinition = Nothing
                Return TryResolveDefinitionNoLock(materialKey, definition)
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns a new array, so registrations made later do not change it. Its order follows
        ''' dictionary enumeration.
        ''' </summary>
        Friend Shared Function RegisteredDefinitions() As DRAVOLIOSurfaceMaterialDefinition()
            SyncLock _sync
                EnsureDefaultsNoLock()

                Dim result As New List(Of DRAVOLIOSurfaceMaterialDefinition)()
                For Each definition In _definitions.Values
                    If definition IsNot Nothing Then
                        result.Add(definition)
                    End If
                Next

                Return result.ToArray()
            End SyncLock
        End Function

        ''' <summary>
        ''' Same snapshot as RegisteredDefinitions, keeping only definitions flagged
        ''' IsPublicSelectable.
        ''' </summary>
        Friend Shared Function RegisteredPublicDefinitions() As DRAVOLIOSurfaceMaterialDefinition()
            SyncLock _sync
                EnsureDefaultsNoLock()

                Dim result As New List(Of DRAVOLIOSurfaceMaterialDefinition)()
                For Each definition In _definitions.Values
                    If definition IsNot Nothing AndAlso definition.IsPublicSelectable Then
                        result.Add(definition)
                    End If
                Next

                Return result.ToArray()
            End SyncLock
        End Function

        ''' <summary>
        ''' Checks only trimmed alias keys and skips the resolution normalizer. A canonical id
        ''' returns False, because AddAliasNoLock never stores an alias that equals its target.
        ''' </summary>
        Friend Shared Function IsCompatibilityAlias(materialKey As String) As Boolean
            SyncLock _sync
                EnsureDefaultsNoLock()

                Dim key = NormalizeAliasKey(materialKey)
                If key.Length = 0 Then
                    Return False
                End If

                Return _aliases.ContainsKey(key)
            End SyncLock
        End Function

        ''' <summary>
        ''' Applies only trimming and the alias map, not the resolution normalizer, so its result
        ''' can differ from the key that TryResolveDefinitionNoLock actually looks up.
        ''' </summary>
        Friend Shared Function Canonicalize(materialKey As String) As String
            SyncLock _sync
                EnsureDefaultsNoLock()
                Return CanonicalizeNoLock(materialKey)
            End SyncLock
        End Function

        ''' <summary>
        ''' The resolution normalizer runs first, then the alias step. For example, if normalization
        ''' leaves " Material.Soft-Mist " as is, trimming gives "Material.Soft-Mist", and the
        ''' case-insensitive alias lookup maps it to "surface.material.soft-mist".
        ''' </summary>
        Private Shared Function TryResolveDefinitionNoLock(materialKey As String, ByRef definition As DRAVOLIOSurfaceMaterialDefinition) As Boolean
            Dim key = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForResolution(materialKey)
            key = CanonicalizeNoLock(key)

            If _definitions.TryGetValue(key, definition) Then
                Return True
            End If

            definition = Nothing
            Return False
        End Function

        ''' <summary>
        ''' A blank key becomes the platform-default id; an alias becomes its canonical id; any
        ''' other key comes back trimmed, with its case unchanged.
        ''' </summary>
        Private Shared Function CanonicalizeNoLock(materialKey As String) As String
            Dim key = NormalizeAliasKey(materialKey)
            If key.Length = 0 Then
                Return "surface.material.platform-default"
            End If

            Dim canonical As String = Nothing
            If _aliases.TryGetValue(key, canonical) Then
                Return canonical
            End If

            Return key
        End Function

        ''' <summary>
        ''' Turns Nothing into an empty string before trimming, so callers can check the length
        ''' without a null test; the case is left to the dictionaries' comparer.
        ''' </summary>
        Private Shared Function NormalizeAliasKey(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' The flag is set last. If a material constructor throws partway through, the flag stays
        ''' False and the next call retries the whole seeding, which is harmless because the indexer
        ''' writes overwrite by id.
        ''' </summary>
        Private Shared Sub EnsureDefaultsNoLock()
            If _initialized Then
                Return
            End If

            ' Resolve and ResolveDefinition index this id directly, so it must be seeded before
            ' any lookup.
            AddDefinitionNoLock(New DRAVOLIOSurfaceMaterialDefinition(
                "surface.material.platform-default",
                "Platform Default",
                New ZenleNorDefaultSurfaceMaterial(),
                DRAVOLIOSurfaceMaterialCategory.Platform,
                DRAVOLIOSurfaceMaterialVariant.Adaptive,
                "platform.default",
                DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound,
                True,
                False,
                {DRAVOLIOSurfaceRole.PanelShell, DRAVOLIOSurfaceRole.Dialog, DRAVOLIOSurfaceRole.Card, DRAVOLIOSurfaceRole.Control},
                "Default ZenleNor surface material; strongly follows ThemeSystem and preserves current default visuals."))

            AddDefinitionNoLock(New DRAVOLIOSurfaceMaterialDefinition(
                "surface.material.soft-mist",
                "Soft Mist",
                New DRAVOLIOSoftMistSurfaceMaterial(),
                DRAVOLIOSurfaceMaterialCategory.Mist,
                DRAVOLIOSurfaceMaterialVariant.Adaptive,
                "frame.soft-mist",
                DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted,
                True,
                True,
                {DRAVOLIOSurfaceRole.Card, DRAVOLIOSurfaceRole.PanelShell, DRAVOLIOSurfaceRole.Control},
                "Theme-tinted soft mist material that keeps its mist identity."))

            AddDefinitionNoLock(New DRAVOLIOSurfaceMaterialDefinition(
                "surface.material.frosted-glass",
                "Frosted Glass",
                New DRAVOLIOFrostedGlassSurfaceMaterial(),
                DRAVOLIOSurfaceMaterialCategory.Glass,
                DRAVOLIOSurfaceMaterialVariant.Adaptive,
                "frame.frosted-glass",
                DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted,
                True,
                True,
                {DRAVOLIOSurfaceRole.Popup, DRAVOLIOSurfaceRole.DropDown, DRAVOLIOSurfaceRole.ApplicationChrome, DRAVOLIOSurfaceRole.Card},
                "Theme-harmonized glass material; it does not become a plain theme fill."))

            AddDefinitionNoLock(New DRAVOLIOSurfaceMaterialDefinition(
                "surface.material.crystal-ice",
                "Crystal Ice",
                New DRAVOLIOCrystalIceSurfaceMaterial(),
                DRAVOLIOSurfaceMaterialCategory.Crystal,
                DRAVOLIOSurfaceMaterialVariant.Adaptive,
                "frame.crystal-ice",
                DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted,
                True,
                True,
                {DRAVOLIOSurfaceRole.Popup, DRAVOLIOSurfaceRole.ApplicationChrome, DRAVOLIOSurfaceRole.Card},
                "Theme-tinted crystal material for surfaces that should harmonize with the active theme."))

            ' The native variant shares the Crystal category and the frame.crystal-ice key with
            ' the adaptive entry. It differs in the Native variant and the IdentityPreserving
            ' mode, and its material draws a fixed palette.
            AddDefinitionNoLock(New DRAVOLIOSurfaceMaterialDefinition(
                "surface.material.crystal-ice.native",
                "Crystal Ice Native",
                New DRAVOLIOCrystalIceNativeSurfaceMaterial(),
                DRAVOLIOSurfaceMaterialCategory.Crystal,
                DRAVOLIOSurfaceMaterialVariant.Native,
                "frame.crystal-ice",
                DRAVOLIOSurfaceTreatmentThemeInfluenceMode.IdentityPreserving,
                True,
                True,
                {DRAVOLIOSurfaceRole.Popup, DRAVOLIOSurfaceRole.ApplicationChrome, DRAVOLIOSurfaceRole.Card},
                "Native CrystalIce variant; preserves its own palette and is suitable as a future theme seed."))

            AddDefinitionNoLock(New DRAVOLIOSurfaceMaterialDefinition(
                "surface.material.warm-paper",
                "Warm Paper",
                New DRAVOLIOWarmPaperSurfaceMaterial(),
                DRAVOLIOSurfaceMaterialCategory.Paper,
                DRAVOLIOSurfaceMaterialVariant.Adaptive,
                "frame.warm-paper",
                DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted,
                True,
                True,
                {DRAVOLIOSurfaceRole.Dialog, DRAVOLIOSurfaceRole.Card, DRAVOLIOSurfaceRole.Control},
                "Theme-tinted warm paper material for readable calm surfaces."))

            AddDefinitionNoLock(New DRAVOLIOSurfaceMaterialDefinition(
                "surface.material.warm-paper.native",
                "Warm Paper Native",
                New DRAVOLIOWarmPaperNativeSurfaceMaterial(),
                DRAVOLIOSurfaceMaterialCategory.Paper,
                DRAVOLIOSurfaceMaterialVariant.Native,
                "frame.warm-paper",
                DRAVOLIOSurfaceTreatmentThemeInfluenceMode.IdentityPreserving,
                True,
                True,
                {DRAVOLIOSurfaceRole.Dialog, DRAVOLIOSurfaceRole.Card, DRAVOLIOSurfaceRole.Control},
                "Native WarmPaper variant; preserves its own warm paper palette and can seed a future theme."))

            AddDefinitionNoLock(New DRAVOLIOSurfaceMaterialDefinition(
                "surface.material.graphite-metal",
                "Graphite Metal",
                New DRAVOLIOGraphiteMetalSurfaceMaterial(),
                DRAVOLIOSurfaceMaterialCategory.Metal,
                DRAVOLIOSurfaceMaterialVariant.Adaptive,
                "frame.graphite-metal",
                DRAVOLIOSurfaceTreatmentThemeInfluenceMode.IdentityPreserving,
                True,
                True,
                {DRAVOLIOSurfaceRole.ApplicationChrome, DRAVOLIOSurfaceRole.PanelShell, DRAVOLIOSurfaceRole.Card},
                "Graphite metal material; theme use is limited and compatibility-driven."))

            AddDefinitionNoLock(New DRAVOLIOSurfaceMaterialDefinition(
                "surface.material.media-shell",
                "Media Shell",
                New DRAVOLIOMediaShellSurfaceMaterial(),
                DRAVOLIOSurfaceMaterialCategory.Media,
                DRAVOLIOSurfaceMaterialVariant.Adaptive,
                "frame.soft-mist",
                DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted,
                True,
                True,
                {DRAVOLIOSurfaceRole.Card, DRAVOLIOSurfaceRole.PanelShell, DRAVOLIOSurfaceRole.Control},
                "Theme-tinted media shell material for image, video, and document display surfaces."))

            AddDefinitionNoLock(New DRAVOLIOSurfaceMaterialDefinition(
                "surface.material.media-chrome",
                "Media Chrome",
                New DRAVOLIOMediaChromeSurfaceMaterial(),
                DRAVOLIOSurfaceMaterialCategory.Media,
                DRAVOLIOSurfaceMaterialVariant.Adaptive,
                "frame.soft-mist",
                DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted,
                True,
                True,
                {DRAVOLIOSurfaceRole.ApplicationChrome, DRAVOLIOSurfaceRole.Popup, DRAVOLIOSurfaceRole.Card},
                "Theme-tinted media header and floating command rail for image, video, and document surfaces."))

            AddDefinitionNoLock(New DRAVOLIOSurfaceMaterialDefinition(
                "surface.material.media-toolbar-glass",
                "Media Toolbar Glass",
                New DRAVOLIOMediaToolbarGlassSurfaceMaterial(),
                DRAVOLIOSurfaceMaterialCategory.Media,
                DRAVOLIOSurfaceMaterialVariant.Adaptive,
                "frame.frosted-glass",
                DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted,
                True,
                True,
                {DRAVOLIOSurfaceRole.ApplicationChrome, DRAVOLIOSurfaceRole.Popup},
                "Semi-transparent media toolbar glass, authored at about 70 percent opacity for pinned and floating command rails."))

            AddDefinitionNoLock(New DRAVOLIOSurfaceMaterialDefinition(
                "surface.material.media-command-rail",
                "Media Command Rail",
                New DRAVOLIOMediaCommandRailSurfaceMaterial(),
                DRAVOLIOSurfaceMaterialCategory.Media,
                DRAVOLIOSurfaceMaterialVariant.Adaptive,
                "frame.soft-mist",
                DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted,
                True,
                True,
                {DRAVOLIOSurfaceRole.ApplicationChrome},
                "Dedicated satin media toolbar rail for pinned viewer command surfaces; distinct from general glass and platform chrome materials."))

            AddDefinitionNoLock(New DRAVOLIOSurfaceMaterialDefinition(
                "surface.material.media-footer-chrome",
                "Media Footer Chrome",
                New DRAVOLIOMediaFooterChromeSurfaceMaterial(),
                DRAVOLIOSurfaceMaterialCategory.Media,
                DRAVOLIOSurfaceMaterialVariant.Adaptive,
                "frame.soft-mist",
                DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted,
                True,
                True,
                {DRAVOLIOSurfaceRole.ApplicationChrome, DRAVOLIOSurfaceRole.Card},
                "Theme-tinted grounded footer rail for media metadata and zoom state."))

            AddDefinitionNoLock(New DRAVOLIOSurfaceMaterialDefinition(
                "surface.material.media-stage",
                "Media Stage",
                New DRAVOLIOMediaStageSurfaceMaterial(),
                DRAVOLIOSurfaceMaterialCategory.Media,
                DRAVOLIOSurfaceMaterialVariant.Adaptive,
                "platform.default",
                DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted,
                True,
                True,
                {DRAVOLIOSurfaceRole.Control, DRAVOLIOSurfaceRole.Card},
                "Theme-tinted neutral media stage material behind bitmap and document render surfaces."))

            ' Aliases are seeded after the definitions and are trimmed and case-insensitive. The
            ' two unthemed aliases point to the native ids, not to the adaptive ones.
            AddAliasNoLock("platform.default", "surface.material.platform-default")
            AddAliasNoLock("material.soft-mist", "surface.material.soft-mist")
            AddAliasNoLock("material.frosted-glass", "surface.material.frosted-glass")
            AddAliasNoLock("material.crystal-ice", "surface.material.crystal-ice")
            AddAliasNoLock("material.warm-paper", "surface.material.warm-paper")
            AddAliasNoLock("material.graphite-metal", "surface.material.graphite-metal")
            AddAliasNoLock("material.unthemed-crystal-ice", "surface.material.crystal-ice.native")
            AddAliasNoLock("material.unthemed-warm-paper", "surface.material.warm-paper.native")

            _initialized = True
        End Sub

        ''' <summary>
        ''' Nothing is skipped; an existing id is overwritten rather than raising a duplicate-key
        ''' error.
        ''' </summary>
        Private Shared Sub AddDefinitionNoLock(definition As DRAVOLIOSurfaceMaterialDefinition)
            If definition Is Nothing Then
                Return
            End If

            _definitions(definition.Id) = definition
        End Sub

        ''' <summary>
        ''' Blank keys or targets are dropped, and a repeated alias key replaces its earlier target.
        ''' </summary>
        Private Shared Sub AddAliasNoLock(aliasKey As String, canonicalKey As String)
            Dim key = NormalizeAliasKey(aliasKey)
            Dim canonical = NormalizeAliasKey(canonicalKey)
            If key.Length = 0 OrElse canonical.Length = 0 Then
                Return
            End If

            ' An alias that equals its target is skipped, so IsCompatibilityAlias never reports a
            ' canonical id as an alias.
            If String.Equals(key, canonical, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If

            _aliases(key) = canonical
        End Sub
    End Class
End Namespace
