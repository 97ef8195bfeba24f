' Builds a plan that pairs each registered material profile with its recommended surface frame,
' then judges whether that plan is ready to serve as a low-risk pairing proof. The planner walks
' the material profile catalog in order. For each profile it checks the frame key against the
' frame id registry, picks a status and a note, and wraps the result in a read-only entry. The
' report holds those entries and works out counts and all-entries checks on each read. Its
' readiness property combines all of those checks, so changing any one of them changes the overall
' verdict.
Namespace ZenleNor.Rendering
    ''' <summary>
    ''' One material/frame pairing whose values are fixed at construction; keys and notes are
    ''' trimmed here, so later comparisons never see Nothing or surrounding spaces.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentFramePairingEntry
        Friend Sub New(materialKey As String,
                       recommendedFrameKey As String,
                       themeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode,
                       status As DRAVOLIOSurfaceTreatmentFramePairingStatus,
                       isCompatibilityAlias As Boolean,
                       preservesMaterialIdentity As Boolean,
                       usesOfficialSurfaceFrame As Boolean,
                       keepsSingleFrameStrengthModel As Boolean,
                       defersRuntimeFrameRepaint As Boolean,
                       notes As String)
            ' A blank or Nothing key falls back to the platform default material; for example, "
            ' " is stored as "surface.material.platform-default".
            _MaterialKey = Normalize(materialKey, "surface.material.platform-default")
            ' The fallback is the same literal the report tests in
            ' MaterialSpecificFramePairingCount, so a blank frame key counts as a platform default
            ' pairing, not a material-specific one.
            _RecommendedFrameKey = Normalize(recommendedFrameKey, "platform.default")
            ' Default is stored as ThemeBound, so readers of this entry never see Default even
            ' when the profile carried it.
            _ThemeInfluenceMode = If(themeInfluenceMode = DRAVOLIOSurfaceTreatmentThemeInfluenceMode.Default, DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound, themeInfluenceMode)
            ' Status is kept as given and is not checked against the boolean flags;
            ' IsPlannedPairing reads both.
            _Status = status
            _IsCompatibilityAlias = isCompatibilityAlias
            _PreservesMaterialIdentity = preservesMaterialIdentity
            _UsesOfficialSurfaceFrame = usesOfficialSurfaceFrame
            _KeepsSingleFrameStrengthModel = keepsSingleFrameStrengthModel
            _DefersRuntimeFrameRepaint = defersRuntimeFrameRepaint
            ' Blank notes become an empty string rather than Nothing.
            _Notes = Normalize(notes, String.Empty)
        End Sub

        Private ReadOnly _MaterialKey As String
        Friend ReadOnly Property MaterialKey As String
            Get
                Return _MaterialKey
            End Get
        End Property

        Private ReadOnly _RecommendedFrameKey As String
        Friend ReadOnly Property RecommendedFrameKey As String
            Get
                Return _RecommendedFrameKey
            End Get
        End Property

        Private ReadOnly _ThemeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode
        Friend ReadOnly Property ThemeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode
            Get
                Return _ThemeInfluenceMode
            End Get
        End Property

        Private ReadOnly _Status As DRAVOLIOSurfaceTreatmentFramePairingStatus
        Friend ReadOnly Property Status As DRAVOLIOSurfaceTreatmentFramePairingStatus
            Get
                Return _Status
            End Get
        End Property

        Private ReadOnly _IsCompatibilityAlias As Boolean
        Friend ReadOnly Property IsCompatibilityAlias As Boolean
            Get
                Return _IsCompatibilityAlias
            End Get
        End Property

        Private ReadOnly _PreservesMaterialIdentity As Boolean
        Friend ReadOnly Property PreservesMaterialIdentity As Boolean
            Get
                Return _PreservesMaterialIdentity
            End Get
        End Property

        Private ReadOnly _UsesOfficialSurfaceFrame As Boolean
        Friend ReadOnly Property UsesOfficialSurfaceFrame As Boolean
            Get
                Return _UsesOfficialSurfaceFrame
            End Get
        End Property

        Private ReadOnly _KeepsSingleFrameStrengthModel As Boolean
        Friend ReadOnly Property KeepsSingleFrameStrengthModel As Boolean
            Get
                Return _KeepsSingleFrameStrengthModel
            End Get
        End Property

        Private ReadOnly _DefersRuntimeFrameRepaint As Boolean
        Friend ReadOnly Property DefersRuntimeFrameRepaint As Boolean
            Get
                Return _DefersRuntimeFrameRepaint
            End Get
        End Property

        Private ReadOnly _Notes As String
        Friend ReadOnly Property Notes As String
            Get
                Return _Notes
            End Get
        End Property

        ''' <summary>
        ''' A pairing is planned only when all three flags hold and the status is neither blocked
        ''' value. A CompatibilityAliasUsesCanonicalFrame status still counts as planned here.
        ''' </summary>
        Friend ReadOnly Property IsPlannedPairing As Boolean
            Get
                Return UsesOfficialSurfaceFrame AndAlso
                       KeepsSingleFrameStrengthModel AndAlso
                       DefersRuntimeFrameRepaint AndAlso
                       Status <> DRAVOLIOSurfaceTreatmentFramePairingStatus.BlockedByMissingSurfaceFrameId AndAlso
                       Status <> DRAVOLIOSurfaceTreatmentFramePairingStatus.BlockedByParallelFrameSystem
            End Get
        End Property

        ''' <summary>
        ''' Treats Nothing as empty and trims whitespace. It returns the fallback only when nothing
        ''' is left, so "  x " becomes "x".
        ''' </summary>
        Private Shared Function Normalize(value As String, fallback As String) As String
            Dim trimmed As String = If(value, String.Empty).Trim()
            If trimmed.Length = 0 Then
                Return fallback
            End If

            Return trimmed
        End Function
    End Class

    ''' <summary>
    ''' Aggregates pairing entries. Every count and check rescans the array on each read, and most
    ''' of them skip Nothing slots.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentFramePairingReport
        Private ReadOnly _entries As DRAVOLIOSurfaceTreatmentFramePairingEntry()

        Friend Sub New(name As String, entries As DRAVOLIOSurfaceTreatmentFramePairingEntry())
            _Name = Normalize(name, "Surface Treatment Low-Risk Material/Frame Pairing Plan")
            ' Nothing becomes an empty array. A passed array is stored without copying, so every
            ' property reads whatever that array holds at the time.
            _entries = If(entries, New DRAVOLIOSurfaceTreatmentFramePairingEntry() {})
        End Sub

        Private ReadOnly _Name As String
        Friend ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Friend ReadOnly Property Entries As DRAVOLIOSurfaceTreatmentFramePairingEntry()
            Get
                ' Returns a shallow copy, so callers can't reorder or replace the slots of the
                ' internal array; the entries themselves are shared.
                Return CType(_entries.Clone(), DRAVOLIOSurfaceTreatmentFramePairingEntry())
            End Get
        End Property

        Friend ReadOnly Property EntryCount As Integer
            Get
                ' This counts Nothing slots too, so it can be larger than the number of real
                ' entries; PlannedPairingCount = EntryCount then fails in the readiness check.
                Return _entries.Length
            End Get
        End Property

        Friend ReadOnly Property PlannedPairingCount As Integer
            Get
                Dim count As Integer = 0
                For Each entry As DRAVOLIOSurfaceTreatmentFramePairingEntry In _entries
                    If entry IsNot Nothing AndAlso entry.IsPlannedPairing Then
                        count += 1
                    End If
                Next

                Return count
            End Get
        End Property

        ''' <summary>
        ''' Counts planned, non-alias pairings whose frame key isn't platform.default, compared
        ''' ignoring case. For example, a planned entry with "Platform.Default" is left out.
        ''' </summary>
        Friend ReadOnly Property MaterialSpecificFramePairingCount As Integer
            Get
                Dim count As Integer = 0
                For Each entry As DRAVOLIOSurfaceTreatmentFramePairingEntry In _entries
                    If entry IsNot Nothing AndAlso
                       entry.IsPlannedPairing AndAlso
                       Not String.Equals(entry.RecommendedFrameKey, "platform.default", StringComparison.OrdinalIgnoreCase) AndAlso
                       Not entry.IsCompatibilityAlias Then
                        count += 1
                    End If
                Next

                Return count
            End Get
        End Property

        Friend ReadOnly Property CompatibilityAliasCount As Integer
            Get
                Dim count As Integer = 0
                For Each entry As DRAVOLIOSurfaceTreatmentFramePairingEntry In _entries
                    If entry IsNot Nothing AndAlso entry.IsCompatibilityAlias Then
                        count += 1
                    End If
                Next

                Return count
            End Get
        End Property

        Friend ReadOnly Property IdentityPreservingPairingCount As Integer
            Get
                Dim count As Integer = 0
                For Each entry As DRAVOLIOSurfaceTreatmentFramePairingEntry In _entries
                    If entry IsNot Nothing AndAlso entry.PreservesMaterialIdentity Then
                        count += 1
                    End If
                Next

                Return count
            End Get
        End Property

        ''' <summary>
        ''' Nothing slots are skipped, and an empty array yields False through the EntryCount guard
        ''' rather than a vacuous True.
        ''' </summary>
        Friend ReadOnly Property HasOfficialSurfaceFrameOnly As Boolean
            Get
                For Each entry As DRAVOLIOSurfaceTreatmentFramePairingEntry In _entries
                    If entry IsNot Nothing AndAlso Not entry.UsesOfficialSurfaceFrame Then
                        Return False
                    End If
                Next

                Return EntryCount > 0
            End Get
        End Property

        Friend ReadOnly Property HasSingleFrameStrengthModel As Boolean
            Get
                For Each entry As DRAVOLIOSurfaceTreatmentFramePairingEntry In _entries
                    If entry IsNot Nothing AndAlso Not entry.KeepsSingleFrameStrengthModel Then
                        Return False
                    End If
                Next

                ' Beyond the per-entry flag, this also needs HasLevel1ThroughLevel6Evidence, which
                ' depends only on the strength enum.
                Return EntryCount > 0 AndAlso HasLevel1ThroughLevel6Evidence()
            End Get
        End Property

        ''' <summary>
        ''' Same shape as the other all-entries checks: the first entry with the flag off returns
        ''' False, and an empty array returns False.
        ''' </summary>
        Friend ReadOnly Property DefersRuntimeFrameRepaintForAllPairings As Boolean
            Get
                For Each entry As DRAVOLIOSurfaceTreatmentFramePairingEntry In _entries
                    If entry IsNot Nothing AndAlso Not entry.DefersRuntimeFrameRepaint Then
                        Return False
                    End If
                Next

                Return EntryCount > 0
            End Get
        End Property

        Friend ReadOnly Property HasNoParallelFrameSystemBlocker As Boolean
            Get
                Return Not ContainsStatus(DRAVOLIOSurfaceTreatmentFramePairingStatus.BlockedByParallelFrameSystem)
            End Get
        End Property

        ''' <summary>
        ''' Every condition must hold. For example, 8 entries that are all planned, with at least 5
        ''' material-specific and 5 identity-preserving, no alias, and all three all-entries checks
        ''' passing, is ready. A single alias entry blocks readiness even though aliases can count
        ''' as planned.
        ''' </summary>
        Friend ReadOnly Property ReadyForLowRiskFramePairingProof As Boolean
            Get
                Return EntryCount >= 8 AndAlso
                       PlannedPairingCount = EntryCount AndAlso
                       MaterialSpecificFramePairingCount >= 5 AndAlso
                       CompatibilityAliasCount = 0 AndAlso
                       IdentityPreservingPairingCount >= 5 AndAlso
                       HasOfficialSurfaceFrameOnly AndAlso
                       HasSingleFrameStrengthModel AndAlso
                       DefersRuntimeFrameRepaintForAllPairings AndAlso
                       HasNoParallelFrameSystemBlocker
            End Get
        End Property

        ''' <summary>
        ''' Linear scan that stops at the first entry with the given status.
        ''' </summary>
        Friend Function ContainsStatus(status As DRAVOLIOSurfaceTreatmentFramePairingStatus) As Boolean
            For Each entry As DRAVOLIOSurfaceTreatmentFramePairingEntry In _entries
                If entry IsNot Nothing AndAlso entry.Status = status Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Both keys are compared ignoring case against the stored, trimmed keys. The arguments
        ''' themselves are not trimmed, so " x" doesn't match a stored "x".
        ''' </summary>
        Friend Function ContainsPairing(materialKey As String, frameKey As String) As Boolean
            For Each entry As DRAVOLIOSurfaceTreatmentFramePairingEntry In _entries
                If entry IsNot Nothing AndAlso
                   String.Equals(entry.MaterialKey, materialKey, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(entry.RecommendedFrameKey, frameKey, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Confirms that each of the six strength members is a declared value of the enum. The
        ''' result depends on the enum type alone, not on any entry.
        ''' </summary>
        Private Function HasLevel1ThroughLevel6Evidence() As Boolean
            Dim levels() As DRAVOLIOSurfaceFrameStrength =
                {
                    DRAVOLIOSurfaceFrameStrength.Level1,
                    DRAVOLIOSurfaceFrameStrength.Level2,
                    DRAVOLIOSurfaceFrameStrength.Level3,
                    DRAVOLIOSurfaceFrameStrength.Level4,
                    DRAVOLIOSurfaceFrameStrength.Level5,
                    DRAVOLIOSurfaceFrameStrength.Level6
                }

            For Each level As DRAVOLIOSurfaceFrameStrength In levels
                If Not [Enum].IsDefined(GetType(DRAVOLIOSurfaceFrameStrength), level) Then
                    Return False
                End If
            Next

            Return levels.Length = 6
        End Function

        Private Shared Function Normalize(value As String, fallback As String) As String
            Dim trimmed As String = If(value, String.Empty).Trim()
            If trimmed.Length = 0 Then
                Return fallback
            End If

            Return trimmed
        End Function
    End Class

    ''' <summary>
    ''' Static-only builder; the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentFramePairingPlanner
        Private Sub New()
        End Sub

        ''' <summary>
        ''' One entry per non-Nothing catalog profile, kept in catalog order; Nothing profiles are
        ''' dropped, not reported as blocked.
        ''' </summary>
        Friend Shared Function BuildLowRiskMaterialFramePairingPlan() As DRAVOLIOSurfaceTreatmentFramePairingReport
            Dim entries As New List(Of DRAVOLIOSurfaceTreatmentFramePairingEntry)()
            For Each profile As DRAVOLIOSurfaceTreatmentMaterialProfile In DRAVOLIOSurfaceTreatmentMaterialProfileCatalog.RegisteredProfiles()
                If profile IsNot Nothing Then
                    entries.Add(BuildEntry(profile))
                End If
            Next

            Return New DRAVOLIOSurfaceTreatmentFramePairingReport(
                "Surface Treatment Low-Risk Material/Frame Pairing Plan",
                entries.ToArray())
        End Function

        Private Shared Function BuildEntry(profile As DRAVOLIOSurfaceTreatmentMaterialProfile) As DRAVOLIOSurfaceTreatmentFramePairingEntry
            ' Computed once and used three times: for the status, for the note, and as the
            ' UsesOfficialSurfaceFrame flag. An unknown frame therefore makes the entry unplanned
            ' on two counts.
            Dim frameKnown As Boolean = DRAVOLIOSurfaceFrameIds.IsKnownFrameKey(profile.RecommendedFrameKey)
            Dim status As DRAVOLIOSurfaceTreatmentFramePairingStatus = DetermineStatus(profile, frameKnown)

            ' The two literal True arguments set KeepsSingleFrameStrengthModel and
            ' DefersRuntimeFrameRepaint for every entry, so only frameKnown and the status decide
            ' IsPlannedPairing for planner-built entries.
            Return New DRAVOLIOSurfaceTreatmentFramePairingEntry(
                profile.MaterialKey,
                profile.RecommendedFrameKey,
                profile.ThemeInfluenceMode,
                status,
                profile.IsCompatibilityAlias,
                profile.PreservesMaterialIdentity,
                frameKnown,
                True,
                True,
                BuildNotes(profile, frameKnown))
        End Function

        ''' <summary>
        ''' Checks run in a fixed order: a missing frame first, then alias, then theme mode. For
        ''' example, an alias profile with an unknown frame gets BlockedByMissingSurfaceFrameId.
        ''' </summary>
        Private Shared Function DetermineStatus(profile As DRAVOLIOSurfaceTreatmentMaterialProfile,
                                                frameKnown As Boolean) As DRAVOLIOSurfaceTreatmentFramePairingStatus
            If profile Is Nothing OrElse Not frameKnown Then
                Return DRAVOLIOSurfaceTreatmentFramePairingStatus.BlockedByMissingSurfaceFrameId
            End If

            If profile.IsCompatibilityAlias Then
                Return DRAVOLIOSurfaceTreatmentFramePairingStatus.CompatibilityAliasUsesCanonicalFrame
            End If

            ' Reads the profile's raw mode before the entry maps Default to ThemeBound. A Default
            ' profile therefore gets the platform-default status, while its entry records
            ' ThemeBound.
            Select Case profile.ThemeInfluenceMode
                Case DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted
                    Return DRAVOLIOSurfaceTreatmentFramePairingStatus.PlannedThemeTintedMaterialFramePairing
                Case DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeHarmonized,
                     DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound
                    Return DRAVOLIOSurfaceTreatmentFramePairingStatus.PlannedIdentityPreservingMaterialFramePairing
                Case Else
                    Return DRAVOLIOSurfaceTreatmentFramePairingStatus.PlannedPlatformDefaultFramePairing
            End Select
        End Function

        ''' <summary>
        ''' Follows the same check order as DetermineStatus, adding a platform-default branch that
        ''' the status logic doesn't have.
        ''' </summary>
        Private Shared Function BuildNotes(profile As DRAVOLIOSurfaceTreatmentMaterialProfile,
                                           frameKnown As Boolean) As String
            If profile Is Nothing Then
                Return "Missing profile; pairing is blocked."
            End If

            If Not frameKnown Then
                Return "Recommended frame key is not declared by the existing VisualSurfaceFrame registry."
            End If

            If profile.IsCompatibilityAlias Then
                Return "Compatibility alias uses the canonical material frame instead of duplicating a native frame identity."
            End If

            ' Compared ignoring case, the same way the report tests for material-specific
            ' pairings.
            If String.Equals(profile.RecommendedFrameKey, "platform.default", StringComparison.OrdinalIgnoreCase) Then
                Return "Platform default keeps the current premium platform frame; no repaint is introduced."
            End If

            Return "Material-specific frame id is planned inside VisualSurfaceFrame; Level1-Level6 remains the single strength model and runtime frame repaint remains deferred."
        End Function
    End Class
End Namespace
