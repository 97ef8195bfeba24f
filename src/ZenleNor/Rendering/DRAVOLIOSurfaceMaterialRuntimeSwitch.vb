' Decides which surface material and slot profile apply when a caller asks for a material
' implicitly, as opposed to naming a concrete one. The runtime switch keeps a per-thread
' selection. A stack of disposable scopes wins first, then an ambient selection, then a shared
' default of the platform-default profile with the "auto" material. Every selection built through
' CreateSelection is normalized so that a concrete material forces the platform-default profile,
' which means a runtime material and a runtime profile are never active together. The slot
' resolver asks the switch for the effective profile, then for any active material, and otherwise
' uses that profile's slot assignment. It passes the chosen material and frame to the treatment
' resolver and packages the outcome as a route.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic

Namespace ZenleNor.Rendering
Friend NotInheritable Class DRAVOLIOSurfaceMaterialRuntimeSwitch
    ''' <summary>
    ''' Profile id that means "no profile switch": IsProfileActive treats it as inactive, and
    ''' CreateSelection falls back to it whenever a profile is blank, unknown or displaced by a
    ''' concrete material.
    ''' </summary>
    Private Const PlatformDefaultProfileId As String = "surface.material-profile.platform-default"
    Private Const PlatformDefaultMaterialKey As String = "surface.material.platform-default"
    ''' <summary>
    ''' "auto" serves both as a material key and as an accepted spelling of a default profile id, so
    ''' it is checked in the profile helpers as well as the material helpers.
    ''' </summary>
    Private Const AutoMaterialKey As String = "auto"

    ''' <summary>
    ''' Each thread has its own stack, and it starts as Nothing on every thread, so BeginScope
    ''' creates it lazily. A lease must therefore be disposed on the thread that began its scope.
    ''' </summary>
    <ThreadStatic>
    Private Shared _scopedSelections As Stack(Of RuntimeSelection)

    ''' <summary>
    ''' Per-thread fallback used only while no scope is open; SelectProfile and SelectMaterial
    ''' overwrite it, and Reset clears it without touching open scopes.
    ''' </summary>
    <ThreadStatic>
    Private Shared _ambientSelection As RuntimeSelection

    ''' <summary>
    ''' Shared last-resort selection used when a thread has neither scopes nor an ambient selection;
    ''' it is never modified.
    ''' </summary>
    Private Shared ReadOnly _defaultSelection As New RuntimeSelection(
        PlatformDefaultProfileId,
        AutoMaterialKey)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' True when the current selection carries either a non-default profile or a concrete material.
    ''' </summary>
    Friend Shared ReadOnly Property IsActive As Boolean
        Get
            Dim selection As RuntimeSelection = CurrentSelection()
            Return IsProfileActive(selection.ProfileId) OrElse IsMaterialActive(selection.MaterialKey)
        End Get
    End Property

    Friend Shared ReadOnly Property ActiveProfileId As String
        Get
            Return CurrentSelection().ProfileId
        End Get
    End Property

    Friend Shared ReadOnly Property ActiveMaterialKey As String
        Get
            Return CurrentSelection().MaterialKey
        End Get
    End Property

    ''' <summary>
    ''' A material scope always pairs the key with the platform-default profile.
    ''' </summary>
    Friend Shared Function BeginMaterialScope(materialKey As String) As IDisposable
        Return BeginScope(PlatformDefaultProfileId, materialKey)
    End Function

    Friend Shared Function BeginProfileScope(profileId As String) As IDisposable
        Return BeginScope(profileId, AutoMaterialKey)
    End Function

    ''' <summary>
    ''' Normalizes the request, pushes it as the innermost scope and returns a lease whose Dispose
    ''' removes exactly this selection, so nested scopes restore the outer one when they end.
    ''' </summary>
    Friend Shared Function BeginScope(profileId As String, materialKey As String) As IDisposable
        Dim selection As RuntimeSelection = CreateSelection(profileId, materialKey)
        If _scopedSelections Is Nothing Then
            _scopedSelections = New Stack(Of RuntimeSelection)()
        End If
        _scopedSelections.Push(selection)
        Return New ScopeLease(selection)
    End Function

    ''' <summary>
    ''' Only the ambient selection is cleared; scopes that are still open keep winning until their
    ''' leases are disposed.
    ''' </summary>
    Friend Shared Sub Reset()
        _ambientSelection = Nothing
    End Sub

    Friend Shared Sub SelectProfile(profileId As String)
        _ambientSelection = CreateSelection(profileId, AutoMaterialKey)
    End Sub

    Friend Shared Sub SelectMaterial(materialKey As String)
        _ambientSelection = CreateSelection(PlatformDefaultProfileId, materialKey)
    End Sub

    ''' <summary>
    ''' Returns the requested profile, canonicalized and defaulted, unless all four conditions hold:
    ''' the request is implicit, no runtime material is active, a runtime profile is active, and the
    ''' requested profile is itself a default. For example, a requested "" under an active profile
    ''' "P" yields "P", while a requested "Q" still yields "Q".
    ''' </summary>
    Friend Shared Function ResolveProfileForImplicit(
            requestedProfileId As String,
            requestedMaterialKey As String,
            hasExplicitMaterialOverride As Boolean) As String
        Dim normalizedRequestedProfileId As String = DRAVOLIOSurfaceMaterialSlotProfileRegistry.Canonicalize(requestedProfileId)
        If normalizedRequestedProfileId.Length = 0 Then normalizedRequestedProfileId = PlatformDefaultProfileId
        If Not IsImplicitSwitchTarget(requestedMaterialKey, hasExplicitMaterialOverride) Then
            Return normalizedRequestedProfileId
        End If

        Dim selection As RuntimeSelection = CurrentSelection()
        ' An active runtime material takes precedence, so the runtime profile is not applied on
        ' top of it.
        If IsMaterialActive(selection.MaterialKey) Then
            Return normalizedRequestedProfileId
        End If
        If Not IsProfileActive(selection.ProfileId) Then
            Return normalizedRequestedProfileId
        End If
        If Not IsSwitchableDefaultProfileId(normalizedRequestedProfileId) Then
            Return normalizedRequestedProfileId
        End If

        Return selection.ProfileId
    End Function

    ''' <summary>
    ''' Both outputs are cleared first, so callers see empty strings whenever the result is False.
    ''' </summary>
    Friend Shared Function TryResolveActiveMaterialForImplicit(
            requestedMaterialKey As String,
            hasExplicitMaterialOverride As Boolean,
            ByRef resolvedMaterialKey As String,
            ByRef resolvedFrameKey As String) As Boolean
        resolvedMaterialKey = String.Empty
        resolvedFrameKey = String.Empty

        If Not IsImplicitSwitchTarget(requestedMaterialKey, hasExplicitMaterialOverride) Then
            Return False
        End If

        Dim selection As RuntimeSelection = CurrentSelection()
        If Not IsMaterialActive(selection.MaterialKey) Then
            Return False
        End If

        resolvedMaterialKey = selection.MaterialKey
        ' The frame comes from the material definition's default frame, and "platform.default" is
        ' used when the definition is missing or its frame is blank.
        Dim definition As DRAVOLIOSurfaceMaterialDefinition = DRAVOLIOSurfaceMaterialRegistry.ResolveDefinition(resolvedMaterialKey)
        If definition IsNot Nothing Then
            resolvedFrameKey = definition.DefaultFrameKey
        End If
        If String.IsNullOrWhiteSpace(resolvedFrameKey) Then
            resolvedFrameKey = "platform.default"
        End If

        Return resolvedMaterialKey.Length > 0
    End Function

    ''' <summary>
    ''' activeProfileId starts as the platform default and is only replaced once the profile path is
    ''' known to apply. If the profile then fails to resolve, the method returns False while
    ''' activeProfileId still holds the selection's id.
    ''' </summary>
    Friend Shared Function TryResolveActiveProfileAssignmentForImplicit(
            requestedMaterialKey As String,
            hasExplicitMaterialOverride As Boolean,
            slot As DRAVOLIOSurfaceSlot,
            ByRef assignment As DRAVOLIOSurfaceMaterialSlotAssignment,
            ByRef activeProfileId As String) As Boolean
        assignment = Nothing
        activeProfileId = PlatformDefaultProfileId

        If Not IsImplicitSwitchTarget(requestedMaterialKey, hasExplicitMaterialOverride) Then
            Return False
        End If

        Dim selection As RuntimeSelection = CurrentSelection()
        ' A runtime material shadows the profile, which mirrors the precedence used in
        ' ResolveProfileForImplicit.
        If IsMaterialActive(selection.MaterialKey) Then
            Return False
        End If
        If Not IsProfileActive(selection.ProfileId) Then
            Return False
        End If

        activeProfileId = selection.ProfileId
        Dim profile As DRAVOLIOSurfaceMaterialSlotProfile = DRAVOLIOSurfaceMaterialSlotProfileRegistry.Resolve(activeProfileId)
        If profile Is Nothing Then
            Return False
        End If

        ' Unknown slots fall back to Root, the same rule ResolveSlot applies.
        Dim normalizedSlot As DRAVOLIOSurfaceSlot = DRAVOLIOSurfaceSlotCatalog.Normalize(slot)
        If normalizedSlot = DRAVOLIOSurfaceSlot.Unknown Then normalizedSlot = DRAVOLIOSurfaceSlot.Root
        Return profile.TryGetAssignment(normalizedSlot, assignment)
    End Function

    ''' <summary>
    ''' Precedence is the active runtime material first, then the active profile's assignment for
    ''' the slot, then the requested key normalized for resolution.
    ''' </summary>
    Friend Shared Function ResolveRuntimeMaterialKey(
            consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
            requestedMaterialKey As String,
            hasExplicitMaterialOverride As Boolean,
            Optional slot As DRAVOLIOSurfaceSlot = DRAVOLIOSurfaceSlot.Root) As String
        Dim materialKey As String = String.Empty
        Dim frameKey As String = String.Empty
        If TryResolveActiveMaterialForImplicit(requestedMaterialKey, hasExplicitMaterialOverride, materialKey, frameKey) Then
            Return materialKey
        End If

        Dim assignment As DRAVOLIOSurfaceMaterialSlotAssignment = Nothing
        Dim activeProfileId As String = String.Empty
        If TryResolveActiveProfileAssignmentForImplicit(requestedMaterialKey, hasExplicitMaterialOverride, slot, assignment, activeProfileId) AndAlso Not assignment Is Nothing Then
            Return assignment.MaterialKey
        End If

        Return DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForResolution(requestedMaterialKey)
    End Function

    ''' <summary>
    ''' A default key (empty, "auto" or the platform-default material) is always switchable, even
    ''' when the override flag is set. Any other key is switchable only without the flag. For
    ''' example, "wood" with the flag set gives False, "wood" without it gives True, and "auto" with
    ''' the flag set gives True.
    ''' </summary>
    Friend Shared Function IsImplicitSwitchTarget(materialKey As String, hasExplicitMaterialOverride As Boolean) As Boolean
        If IsSwitchableDefaultMaterialKey(DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialKey)) Then
            Return True
        End If
        If Not hasExplicitMaterialOverride Then
            Return True
        End If
        Return False
    End Function

    Friend Shared Function IsSwitchableDefaultMaterialKey(materialKey As String) As Boolean
        Dim normalized As String = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialKey)
        ' The comparisons are case-insensitive and run on the storage-normalized key, so casing
        ' variants of the defaults also count as default.
        Return normalized.Length = 0 OrElse
            String.Equals(normalized, AutoMaterialKey, StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(normalized, PlatformDefaultMaterialKey, StringComparison.OrdinalIgnoreCase)
    End Function

    Friend Shared Function IsSwitchableDefaultProfileId(profileId As String) As Boolean
        Dim normalized As String = DRAVOLIOSurfaceMaterialSlotProfileRegistry.Canonicalize(profileId)
        ' Here "auto" is accepted as a profile id alongside blank and the platform-default id.
        Return normalized.Length = 0 OrElse
            String.Equals(normalized, AutoMaterialKey, StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(normalized, PlatformDefaultProfileId, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Priority runs innermost open scope, then ambient selection, then shared default. For
    ''' example, an ambient profile "P" with a material scope "wood" open reports "wood" and the
    ''' platform-default profile until the lease is disposed.
    ''' </summary>
    Private Shared Function CurrentSelection() As RuntimeSelection
        If Not _scopedSelections Is Nothing AndAlso _scopedSelections.Count > 0 Then
            Return _scopedSelections.Peek()
        End If
        If Not _ambientSelection Is Nothing Then
            Return _ambientSelection
        End If
        Return _defaultSelection
    End Function

    ''' <summary>
    ''' Blank inputs become defaults, and a material or profile that its registry does not know is
    ''' downgraded to a default rather than rejected. For example, ("P", "wood") with "wood"
    ''' registered yields (platform-default, "wood"), while an unregistered "wood" yields ("P",
    ''' "auto") if "P" resolves.
    ''' </summary>
    Private Shared Function CreateSelection(profileId As String, materialKey As String) As RuntimeSelection
        ' The material key is storage-normalized before registry canonicalization, so stored
        ' selections compare consistently with IsMaterialActive.
        Dim normalizedMaterialKey As String = DRAVOLIOSurfaceMaterialRegistry.Canonicalize(DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialKey))
        Dim normalizedProfileId As String = DRAVOLIOSurfaceMaterialSlotProfileRegistry.Canonicalize(profileId)

        If String.IsNullOrWhiteSpace(normalizedMaterialKey) Then
            normalizedMaterialKey = AutoMaterialKey
        End If
        If String.IsNullOrWhiteSpace(normalizedProfileId) Then
            normalizedProfileId = PlatformDefaultProfileId
        End If

        If Not IsSwitchableDefaultMaterialKey(normalizedMaterialKey) AndAlso Not DRAVOLIOSurfaceMaterialRegistry.Contains(normalizedMaterialKey) Then
            normalizedMaterialKey = AutoMaterialKey
        End If

        Dim resolvedProfile As DRAVOLIOSurfaceMaterialSlotProfile = Nothing
        ' Only whether the profile resolves matters here; the resolved object itself is discarded.
        If Not IsSwitchableDefaultProfileId(normalizedProfileId) AndAlso Not DRAVOLIOSurfaceMaterialSlotProfileRegistry.TryResolve(normalizedProfileId, resolvedProfile) Then
            normalizedProfileId = PlatformDefaultProfileId
        End If

        ' A concrete material always wins over a profile, which keeps the two runtime switches
        ' mutually exclusive.
        If Not IsSwitchableDefaultMaterialKey(normalizedMaterialKey) Then
            normalizedProfileId = PlatformDefaultProfileId
        End If

        Return New RuntimeSelection(normalizedProfileId, normalizedMaterialKey)
    End Function

    ''' <summary>
    ''' Inactive means blank, the platform-default id or "auto" after canonicalization; anything
    ''' else counts as a real profile switch.
    ''' </summary>
    Private Shared Function IsProfileActive(profileId As String) As Boolean
        Dim normalized As String = DRAVOLIOSurfaceMaterialSlotProfileRegistry.Canonicalize(profileId)
        Return normalized.Length > 0 AndAlso
            Not String.Equals(normalized, PlatformDefaultProfileId, StringComparison.OrdinalIgnoreCase) AndAlso
            Not String.Equals(normalized, AutoMaterialKey, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Inactive means blank, "auto" or the platform-default material after storage normalization.
    ''' </summary>
    Private Shared Function IsMaterialActive(materialKey As String) As Boolean
        Dim normalized As String = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialKey)
        Return normalized.Length > 0 AndAlso
            Not String.Equals(normalized, AutoMaterialKey, StringComparison.OrdinalIgnoreCase) AndAlso
            Not String.Equals(normalized, PlatformDefaultMaterialKey, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Immutable pair in which Nothing is stored as an empty string. Leases find their entry by
    ''' reference, so two selections with equal values remain distinct stack entries.
    ''' </summary>
    Private NotInheritable Class RuntimeSelection
        Private _ProfileId As String
        Private _MaterialKey As String

        Friend Sub New(profileId As String, materialKey As String)
            _ProfileId = If(profileId Is Nothing, String.Empty, profileId)
            _MaterialKey = If(materialKey Is Nothing, String.Empty, materialKey)
        End Sub

        Friend ReadOnly Property ProfileId As String
            Get
                Return _ProfileId
            End Get
        End Property

        Friend ReadOnly Property MaterialKey As String
            Get
                Return _MaterialKey
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Handle returned by BeginScope; disposing it removes its own selection from the current
    ''' thread's stack.
    ''' </summary>
    Private NotInheritable Class ScopeLease
        Implements IDisposable

        Private ReadOnly _selection As RuntimeSelection
        Private _disposed As Boolean

        Friend Sub New(selection As RuntimeSelection)
            _selection = selection
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Repeated Dispose calls do nothing after the first.
            If _disposed Then Return
            _disposed = True
            ' An empty or never-created stack, as on a thread that opened no scopes, leaves
            ' nothing to remove.
            If _scopedSelections Is Nothing OrElse _scopedSelections.Count = 0 Then Return

            ' Fast path for properly nested disposal, where this lease's selection is on top.
            If ReferenceEquals(_scopedSelections.Peek(), _selection) Then
                _scopedSelections.Pop()
                Return
            End If

            ' Out-of-order disposal: entries above this selection are popped aside, the selection
            ' itself is dropped, and the others are pushed back in their original order. For
            ' example, with a stack A, B, C and C on top, disposing B's lease leaves A, C. If the
            ' selection is not found, every entry is restored unchanged.
            Dim removed As New Stack(Of RuntimeSelection)()
            Do While _scopedSelections.Count > 0
                Dim candidate As RuntimeSelection = _scopedSelections.Pop()
                If ReferenceEquals(candidate, _selection) Then Exit Do
                removed.Push(candidate)
            Loop

            Do While removed.Count > 0
                _scopedSelections.Push(removed.Pop())
            Loop
        End Sub
    End Class
End Class

''' <summary>
''' Turns a consumer kind, slot and optional material or profile into a material slot route,
''' applying the runtime switch only to implicit requests.
''' </summary>
Friend NotInheritable Class DRAVOLIOSurfaceMaterialSlotResolver
    Private Const PlatformDefaultProfileId As String = "surface.material-profile.platform-default"
    Private Const AutoMaterialKey As String = "auto"

    Private Sub New()
    End Sub

    Friend Shared Function ResolveSlot(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                       slot As DRAVOLIOSurfaceSlot,
                                       Optional materialKey As String = Nothing,
                                       Optional profileId As String = Nothing,
                                       Optional fallbackRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Unknown,
                                       Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As DRAVOLIOSurfaceMaterialSlotRoute
        ' Unknown slots are routed as Root.
        Dim normalizedSlot As DRAVOLIOSurfaceSlot = DRAVOLIOSurfaceSlotCatalog.Normalize(slot)
        If normalizedSlot = DRAVOLIOSurfaceSlot.Unknown Then normalizedSlot = DRAVOLIOSurfaceSlot.Root

        Dim explicitProfileResolved As Boolean = False
        Dim resolvedProfile As DRAVOLIOSurfaceMaterialSlotProfile = Nothing
        ' Only a key that the normalizer considers explicit and that is not a default counts as an
        ' override, so "auto" or a blank key stays implicit.
        Dim explicitMaterialOverride As Boolean = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.IsExplicitMaterial(materialKey) AndAlso
                                                  Not DRAVOLIOSurfaceMaterialRuntimeSwitch.IsSwitchableDefaultMaterialKey(materialKey)
        ' The requested profile may be replaced here by the runtime profile when the request is
        ' implicit and no runtime material is active.
        Dim normalizedProfileId As String = DRAVOLIOSurfaceMaterialRuntimeSwitch.ResolveProfileForImplicit(
            NormalizeProfileId(profileId),
            materialKey,
            explicitMaterialOverride)
        ' An explicit lookup is attempted only for non-default ids, and its success later feeds
        ' the route's unresolved-profile flag.
        If Not String.Equals(normalizedProfileId, PlatformDefaultProfileId, StringComparison.OrdinalIgnoreCase) Then
            explicitProfileResolved = DRAVOLIOSurfaceMaterialSlotProfileRegistry.TryResolve(normalizedProfileId, resolvedProfile)
        End If
        If resolvedProfile Is Nothing Then
            resolvedProfile = DRAVOLIOSurfaceMaterialSlotProfileRegistry.Resolve(normalizedProfileId)
        End If

        Dim assignment As DRAVOLIOSurfaceMaterialSlotAssignment = Nothing
        Dim inherited As Boolean = False
        Dim activeMaterialKey As String = String.Empty
        Dim activeFrameKey As String = String.Empty
        Dim hasActiveMaterial As Boolean =
            DRAVOLIOSurfaceMaterialRuntimeSwitch.TryResolveActiveMaterialForImplicit(
                materialKey,
                explicitMaterialOverride,
                activeMaterialKey,
                activeFrameKey)

        ' A profile assignment is used only when no explicit or runtime material applies. The
        ' assignment is marked inherited when it belongs to a different slot than the one
        ' requested.
        If Not explicitMaterialOverride AndAlso Not hasActiveMaterial Then
            Dim profileAssignment As DRAVOLIOSurfaceMaterialSlotAssignment = Nothing
            If Not resolvedProfile Is Nothing AndAlso resolvedProfile.TryGetAssignment(normalizedSlot, profileAssignment) Then
                assignment = profileAssignment
                inherited = profileAssignment.Slot <> normalizedSlot
            End If
        End If

        ' Material precedence: explicit override, then runtime material, then profile assignment,
        ' then the platform-default material.
        Dim resolvedMaterialKey As String =
            If(explicitMaterialOverride,
                DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialKey),
                If(hasActiveMaterial,
                    activeMaterialKey,
                    If(assignment Is Nothing, "surface.material.platform-default", assignment.MaterialKey)))
        ' An explicit material carries no frame key, which sends it down the material-only path
        ' below.
        Dim resolvedFrameKey As String =
            If(explicitMaterialOverride,
                String.Empty,
                If(hasActiveMaterial,
                    activeFrameKey,
                    If(assignment Is Nothing, String.Empty, assignment.FrameKey)))
        ' The assignment's frame strength and surface strength level are used only when the
        ' assignment drove the material; otherwise the caller's frame strength and a level of 4
        ' apply.
        Dim resolvedFrameStrength As DRAVOLIOSurfaceFrameStrength =
            If(assignment Is Nothing OrElse explicitMaterialOverride OrElse hasActiveMaterial,
                frameStrength,
                assignment.FrameStrength)
        Dim surfaceStrengthLevel As Integer =
            If(assignment Is Nothing OrElse explicitMaterialOverride OrElse hasActiveMaterial,
                4,
                assignment.SurfaceStrengthLevel)
        Dim roleKey As DRAVOLIOSurfaceRole =
            DRAVOLIOSurfaceSlotCatalog.ResolveRole(normalizedSlot, fallbackRole)

        ' A non-empty frame key selects the material-and-frame override; otherwise only the
        ' material is overridden.
        Dim resolution As DRAVOLIOSurfaceTreatmentResolution =
            If(resolvedFrameKey.Length > 0,
               DRAVOLIOSurfaceTreatmentResolver.ResolveMaterialAndFrameOverride(consumerKind, resolvedMaterialKey, resolvedFrameKey, resolvedFrameStrength),
               DRAVOLIOSurfaceTreatmentResolver.ResolveMaterialOverride(consumerKind, resolvedMaterialKey, resolvedFrameStrength))
        ' Without a resolution, the route keeps the raw material and falls back to
        ' "platform.default" when no frame key is set.
        Dim routeMaterialKey As String =
            If(resolution Is Nothing, resolvedMaterialKey, resolution.ResolvedMaterialKey)
        Dim routeFrameKey As String =
            If(resolution Is Nothing,
               If(resolvedFrameKey.Length = 0, "platform.default", resolvedFrameKey),
               resolution.ResolvedFrameKey)

        Return New DRAVOLIOSurfaceMaterialSlotRoute(
            If(resolvedProfile Is Nothing, PlatformDefaultProfileId, resolvedProfile.Id),
            normalizedSlot,
            roleKey,
            routeMaterialKey,
            routeFrameKey,
            resolvedFrameStrength,
            surfaceStrengthLevel,
            resolution,
            Not explicitProfileResolved AndAlso Not String.Equals(normalizedProfileId, PlatformDefaultProfileId, StringComparison.OrdinalIgnoreCase),
            inherited)
    End Function

    Friend Shared Function ResolveProfileSlot(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                              profileId As String,
                                              slot As DRAVOLIOSurfaceSlot,
                                              Optional fallbackRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Unknown) As DRAVOLIOSurfaceMaterialSlotRoute
        ' Passing "auto" keeps the request implicit, so an active runtime material still overrides
        ' the profile's assignment.
        Return ResolveSlot(consumerKind, slot, AutoMaterialKey, profileId, fallbackRole, DRAVOLIOSurfaceFrameStrength.Level3)
    End Function

    Friend Shared Function ResolveMaterialKey(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                              materialKey As String,
                                              Optional slot As DRAVOLIOSurfaceSlot = DRAVOLIOSurfaceSlot.Root,
                                              Optional fallbackRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Unknown,
                                              Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3) As DRAVOLIOSurfaceMaterialSlotRoute
        ' Passing the platform-default profile means that an implicit material key here picks up
        ' any active runtime profile.
        Return ResolveSlot(consumerKind, slot, materialKey, PlatformDefaultProfileId, fallbackRole, frameStrength)
    End Function

    Private Shared Function NormalizeProfileId(value As String) As String
        Dim normalized As String = If(value, String.Empty).Trim()
        ' Null, blank and "auto" all collapse to the platform-default profile before
        ' ResolveProfileForImplicit sees the id.
        If normalized.Length = 0 OrElse String.Equals(normalized, AutoMaterialKey, StringComparison.OrdinalIgnoreCase) Then
            Return PlatformDefaultProfileId
        End If
        Return DRAVOLIOSurfaceMaterialSlotProfileRegistry.Canonicalize(normalized)
    End Function
End Class
End Namespace
