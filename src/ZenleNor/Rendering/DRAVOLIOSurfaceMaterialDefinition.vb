' Three immutable types describe surface materials and how they are assigned to surface slots. A
' material definition validates that its id matches the IMASSurfaceMaterial it wraps, fills
' defaults for blank or None inputs, and can be turned into a treatment material profile. A slot
' assignment normalizes one slot's material key, frame key, frame strength and strength level. A
' slot profile keeps at most one assignment per slot and answers lookups with a fixed fallback
' from the requested slot to Root, then to Body.
Imports System.Collections.Generic
Imports System.Linq

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Each piece of input is either rejected or defaulted in the constructor, so every property
    ''' holds a usable value afterwards.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialDefinition

        ''' <summary>
        ''' Holds roles without None and without duplicates, in first-seen order; it is exposed only
        ''' through a cloned copy.
        ''' </summary>
        Private ReadOnly _recommendedRoles As DRAVOLIOSurfaceRole()

        Friend Sub New(
            id As String,
            displayName As String,
            material As IMASSurfaceMaterial,
            category As DRAVOLIOSurfaceMaterialCategory,
            materialVariant As DRAVOLIOSurfaceMaterialVariant,
            defaultFrameKey As String,
            themeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode,
            isPublicSelectable As Boolean,
            preservesMaterialIdentity As Boolean,
            recommendedRoles As IEnumerable(Of DRAVOLIOSurfaceRole),
            notes As String)

            ' This check must come first because the next checks read material.Id.
            If material Is Nothing Then
                Throw New ArgumentNullException("material")
            End If

            Dim normalizedId = Normalize(id)
            If normalizedId.Length = 0 Then
                Throw New ArgumentException("Material Id is required.", "id")
            End If

            ' The comparison trims both ids and ignores case, so " Surface.Material.Soft-Mist "
            ' matches "surface.material.soft-mist"; Id then keeps the caller's casing, trimmed.
            If Not String.Equals(normalizedId, Normalize(material.Id), StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Material definition Id must match the material instance Id.", "id")
            End If

            Me.Id = normalizedId
            Me.DisplayName = If(Normalize(displayName).Length = 0, normalizedId, Normalize(displayName))
            Me.Material = material
            Me.Category = category
            ' None becomes Adaptive, so MaterialVariant is never None, and IsNativeVariant is true
            ' only when the caller passed Native.
            Me.MaterialVariant = If(materialVariant = DRAVOLIOSurfaceMaterialVariant.None, DRAVOLIOSurfaceMaterialVariant.Adaptive, materialVariant)
            Me.DefaultFrameKey = NormalizeWithFallback(defaultFrameKey, "platform.default")
            ' None becomes ThemeBound, so ThemeInfluenceMode is never None.
            Me.ThemeInfluenceMode = If(themeInfluenceMode = DRAVOLIOSurfaceTreatmentThemeInfluenceMode.None, DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound, themeInfluenceMode)
            Me.IsPublicSelectable = isPublicSelectable
            Me.PreservesMaterialIdentity = preservesMaterialIdentity
            ' A null note is stored as an empty string, never Nothing.
            Me.Notes = Normalize(notes)
            Me._recommendedRoles = NormalizeRoles(recommendedRoles)
        End Sub

        Friend ReadOnly Property Id As String

        Friend ReadOnly Property DisplayName As String

        Friend ReadOnly Property Material As IMASSurfaceMaterial

        Friend ReadOnly Property Category As DRAVOLIOSurfaceMaterialCategory

        Friend ReadOnly Property MaterialVariant As DRAVOLIOSurfaceMaterialVariant

        Friend ReadOnly Property DefaultFrameKey As String

        Friend ReadOnly Property ThemeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode

        Friend ReadOnly Property IsPublicSelectable As Boolean

        Friend ReadOnly Property PreservesMaterialIdentity As Boolean

        Friend ReadOnly Property Notes As String

        Friend ReadOnly Property IsNativeVariant As Boolean
            Get
                Return MaterialVariant = DRAVOLIOSurfaceMaterialVariant.Native
            End Get
        End Property

        Friend ReadOnly Property RecommendedRoles As DRAVOLIOSurfaceRole()
            Get
                ' Each read returns a new copy, so a caller that changes the returned array cannot
                ' alter this definition.
                Return DirectCast(_recommendedRoles.Clone(), DRAVOLIOSurfaceRole())
            End Get
        End Property

        ''' <summary>
        ''' The profile is built from the already-normalized properties; the fourth argument is
        ''' always False, whatever the definition holds.
        ''' </summary>
        Friend Function ToTreatmentProfile() As DRAVOLIOSurfaceTreatmentMaterialProfile
            Return New DRAVOLIOSurfaceTreatmentMaterialProfile(
                Id,
                DefaultFrameKey,
                ThemeInfluenceMode,
                False,
                PreservesMaterialIdentity,
                Notes)
        End Function

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        Private Shared Function NormalizeWithFallback(value As String, fallback As String) As String
            Dim normalized = Normalize(value)
            Return If(normalized.Length = 0, fallback, normalized)
        End Function

        ''' <summary>
        ''' A null sequence yields an empty array. Otherwise {Body, None, Body, Root} becomes {Body,
        ''' Root}: None is dropped and only the first occurrence of each role is kept.
        ''' </summary>
        Private Shared Function NormalizeRoles(roles As IEnumerable(Of DRAVOLIOSurfaceRole)) As DRAVOLIOSurfaceRole()
            If roles Is Nothing Then
                Return New DRAVOLIOSurfaceRole() {}
            End If

            Dim result As New List(Of DRAVOLIOSurfaceRole)()
            For Each role In roles
                If role <> DRAVOLIOSurfaceRole.None AndAlso Not result.Contains(role) Then
                    result.Add(role)
                End If
            Next

            Return result.ToArray()
        End Function

    End Class

#Region "Advanced Public Materialization"

    ''' <summary>
    ''' The constructor coerces every input into range rather than throwing, so any assignment that
    ''' gets built has a valid strength and level.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialSlotAssignment

        Friend Sub New(
            slot As DRAVOLIOSurfaceSlot,
            materialKey As String,
            Optional frameKey As String = Nothing,
            Optional frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level3,
            Optional surfaceStrengthLevel As Integer = 4)

            ' The slot goes through the catalog's normalization, so the profile below keys its
            ' dictionary on normalized slots.
            Me.Slot = DRAVOLIOSurfaceSlotCatalog.Normalize(slot)
            Me.MaterialKey = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialKey)
            ' A blank frame key becomes empty, which makes HasExplicitFrame false.
            Me.FrameKey = Normalize(frameKey)
            ' An undefined enum value, such as one cast from an out-of-range integer, falls back
            ' to Level3, the same as the parameter default.
            Me.FrameStrength = NormalizeFrameStrength(frameStrength)
            ' Levels are clamped to 1..6, so 0 becomes 1, 9 becomes 6, and the default 4 is kept.
            Me.SurfaceStrengthLevel = ClampLevel(surfaceStrengthLevel)
        End Sub

        Friend ReadOnly Property Slot As DRAVOLIOSurfaceSlot

        Friend ReadOnly Property MaterialKey As String

        Friend ReadOnly Property FrameKey As String

        Friend ReadOnly Property FrameStrength As DRAVOLIOSurfaceFrameStrength

        Friend ReadOnly Property SurfaceStrengthLevel As Integer

        Friend ReadOnly Property HasExplicitFrame As Boolean
            Get
                Return FrameKey.Length > 0
            End Get
        End Property

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        Private Shared Function NormalizeFrameStrength(value As DRAVOLIOSurfaceFrameStrength) As DRAVOLIOSurfaceFrameStrength
            If [Enum].IsDefined(GetType(DRAVOLIOSurfaceFrameStrength), value) Then Return value
            Return DRAVOLIOSurfaceFrameStrength.Level3
        End Function

        ''' <summary>
        ''' Values below 1 and above 6 go to the nearest bound, and values in range pass through
        ''' unchanged.
        ''' </summary>
        Private Shared Function ClampLevel(value As Integer) As Integer
            If value < 1 Then Return 1
            If value > 6 Then Return 6
            Return value
        End Function

    End Class

    Friend NotInheritable Class DRAVOLIOSurfaceMaterialSlotProfile

        ''' <summary>
        ''' Keyed by slot, so the profile can hold only one assignment for each slot.
        ''' </summary>
        Private ReadOnly _assignments As New Dictionary(Of DRAVOLIOSurfaceSlot, DRAVOLIOSurfaceMaterialSlotAssignment)

        Friend Sub New(
            id As String,
            displayName As String,
            assignments As IEnumerable(Of DRAVOLIOSurfaceMaterialSlotAssignment),
            Optional notes As String = Nothing)

            ' A blank id falls back to the platform-default profile id, and a blank display name
            ' falls back to the resulting Id.
            Me.Id = NormalizeWithFallback(id, DRAVOLIOSurfaceMaterialProfileIds.PlatformDefault)
            Me.DisplayName = NormalizeWithFallback(displayName, Me.Id)
            Me.Notes = Normalize(notes)

            If assignments IsNot Nothing Then
                For Each assignment In assignments
                    ' Null entries and entries whose slot is None are dropped silently and are not
                    ' counted.
                    If assignment Is Nothing Then Continue For
                    If assignment.Slot = DRAVOLIOSurfaceSlot.None Then Continue For
                    ' Indexer assignment replaces any earlier entry, so when two assignments share
                    ' a slot, the later one wins.
                    Me._assignments(assignment.Slot) = assignment
                Next
            End If
        End Sub

        Friend ReadOnly Property Id As String

        Friend ReadOnly Property DisplayName As String

        Friend ReadOnly Property Notes As String

        ''' <summary>
        ''' Tries the normalized slot, then Root, then Body. If only Body is assigned, asking for
        ''' Root skips the Root fallback and returns the Body assignment. The assignment returned
        ''' may therefore belong to another slot; compare its Slot with the request to tell.
        ''' </summary>
        Friend Function TryGetAssignment(slot As DRAVOLIOSurfaceSlot, ByRef assignment As DRAVOLIOSurfaceMaterialSlotAssignment) As Boolean
            Dim normalizedSlot = DRAVOLIOSurfaceSlotCatalog.Normalize(slot)
            If normalizedSlot <> DRAVOLIOSurfaceSlot.None AndAlso _assignments.TryGetValue(normalizedSlot, assignment) Then
                Return True
            End If
            ' The guard avoids a second Root lookup when Root was requested and has already
            ' missed.
            If normalizedSlot <> DRAVOLIOSurfaceSlot.Root AndAlso _assignments.TryGetValue(DRAVOLIOSurfaceSlot.Root, assignment) Then
                Return True
            End If
            If normalizedSlot <> DRAVOLIOSurfaceSlot.Body AndAlso _assignments.TryGetValue(DRAVOLIOSurfaceSlot.Body, assignment) Then
                Return True
            End If

            ' The ByRef result is reset so that a caller never sees a stale value after a miss.
            assignment = Nothing
            Return False
        End Function

        Friend Function Assignments() As DRAVOLIOSurfaceMaterialSlotAssignment()
            Dim result As New List(Of DRAVOLIOSurfaceMaterialSlotAssignment)()
            ' The order follows Dictionary enumeration, which is not specified, so callers should
            ' not rely on insertion order.
            For Each item In _assignments.Values
                If item Is Nothing Then Continue For
                result.Add(item)
            Next
            Return result.ToArray()
        End Function

        ''' <summary>
        ''' Counts distinct slots kept after filtering, which can be fewer than the assignments
        ''' passed in.
        ''' </summary>
        Friend ReadOnly Property AssignmentCount As Integer
            Get
                Return _assignments.Count
            End Get
        End Property

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        Private Shared Function NormalizeWithFallback(value As String, fallback As String) As String
            Dim normalized = Normalize(value)
            Return If(normalized.Length = 0, fallback, normalized)
        End Function

    End Class

#End Region

End Namespace
