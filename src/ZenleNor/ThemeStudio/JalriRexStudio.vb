' Collects every registered theme together with the surface catalog lists and contrast checks into
' one snapshot, then checks that snapshot against minimum counts and produces a readiness report.
' The path runs from the JalriRexStudio facade to the readiness gate, which calls the snapshot
' builder. The gate adds one finding for each rule that fails, and the report stores the counts
' and derives ReadyForFoundation from them. None of these classes has instance fields, so every
' call rebuilds everything from the theme manager and the catalog. DRAVOLIOSurfaceDesigner only
' forwards to the same catalog methods that feed the snapshot.
Option Strict On
Option Explicit On
Imports ZenleNor.Theming

Namespace ZenleNor.ThemeStudio
''' <summary>
''' Has only shared members; the private constructor prevents instances.
''' </summary>
Friend NotInheritable Class JalriRexStudioSnapshotBuilder

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Gathers all data fresh on every call. A Nothing entry from the theme list is skipped, so it
    ''' adds neither an entry nor any contrast checks. If CurrentCore is Nothing, no entry is marked
    ''' current and the current id is empty, which the gate then reports as InvalidCurrentTheme.
    ''' </summary>
    Friend Shared Function Build() As JalriRexStudioSnapshot
        ' Runs before CurrentCore and GetAllThemesCore are read, so both reads come after this
        ' call.
        ThemeManager.EnsureInitializedCore()

        Dim currentTheme As IMASAppTheme = ThemeManager.CurrentCore
        Dim themeEntries As New List(Of JalriRexStudioThemeEntry)()
        Dim contrastChecks As New List(Of JalriRexStudioContrastCheck)()

        For Each theme In ThemeManager.GetAllThemesCore()
            If theme Is Nothing Then Continue For

            ' IsCurrent is decided by reference identity, not by Id. An equal but separate
            ' instance is not current, and if the list holds the current instance twice, two
            ' entries are current and the gate's exactly-one check fails.
            themeEntries.Add(New JalriRexStudioThemeEntry(
                theme.Id,
                theme.DisplayName,
                theme.Version,
                ReferenceEquals(theme, currentTheme),
                CountFoundationGroups(theme),
                CountFamilyGroups(theme)))

            ' Checks from all themes are merged into one flat list, so the gate's minimum is a
            ' total and not a per-theme count. For example, three themes need at least nine checks
            ' overall, even if one theme supplies all of them.
            contrastChecks.AddRange(JalriRexStudioContrastAnalyzer.Analyze(theme))
        Next

        ' The leading argument is the contract version. The gate reports an error for any other value.
        Return New JalriRexStudioSnapshot(
            JalriRexStudioContractVersion.Current,
            If(currentTheme Is Nothing, String.Empty, currentTheme.Id),
            themeEntries,
            DRAVOLIOSurfaceDesignerCatalog.CreateMaterialEntries(),
            DRAVOLIOSurfaceDesignerCatalog.CreateMaterialProfileEntries(),
            DRAVOLIOSurfaceDesignerCatalog.CreateSlotEntries(),
            DRAVOLIOSurfaceDesignerCatalog.CreateRoleEntries(),
            DRAVOLIOSurfaceDesignerCatalog.CreateVisualStyleEntries(),
            contrastChecks)
    End Function

    ''' <summary>
    ''' Returns how many of the seven foundation groups are non-Nothing, so the result is 0 to 7; a
    ''' Nothing theme gives 0. Foundation(theme) is called again for each group.
    ''' </summary>
    Private Shared Function CountFoundationGroups(theme As IMASAppTheme) As Integer
        If theme Is Nothing Then Return 0

        Dim count As Integer = 0
        If DRAVOLIOAppThemeContracts.Foundation(theme).Brand IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Foundation(theme).Neutrals IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Foundation(theme).Semantics IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Foundation(theme).TextColors IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Foundation(theme).Surface IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Foundation(theme).Background IsNot Nothing Then count += 1
        Return count
    End Function

    ''' <summary>
    ''' Same pattern over the twenty-one control family groups, so the result ranges from 0 to 21.
    ''' </summary>
    Private Shared Function CountFamilyGroups(theme As IMASAppTheme) As Integer
        If theme Is Nothing Then Return 0

        Dim count As Integer = 0
        If DRAVOLIOAppThemeContracts.Families(theme).SelectorItem IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Families(theme).SegmentedControl IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Families(theme).List IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Families(theme).Input IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Families(theme).Tile IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Families(theme).Buttons IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Families(theme).Cards IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Families(theme).Menu IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Families(theme).Scroll IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Families(theme).TopBar IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Families(theme).Progress IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Families(theme).Toast IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Families(theme).Tooltip IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Families(theme).CheckBox IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Families(theme).RadioButton IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Families(theme).ToggleSwitch IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Families(theme).ColorPicker IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Families(theme).Tabs IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Families(theme).PanelShell IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Families(theme).FrameSurface IsNot Nothing Then count += 1
        If DRAVOLIOAppThemeContracts.Families(theme).GroupBox IsNot Nothing Then count += 1
        Return count
    End Function

End Class

''' <summary>
''' Nothing for code or message becomes an empty string, and surrounding whitespace is trimmed.
''' </summary>
Friend NotInheritable Class JalriRexStudioReadinessFinding

    Friend Sub New(code As String,
                   message As String,
                   severity As JalriRexStudioReadinessSeverity)
        Me.Code = (If(code, String.Empty)).Trim()
        Me.Message = (If(message, String.Empty)).Trim()
        Me.Severity = severity
    End Sub

    Friend ReadOnly Property Code As String

    Friend ReadOnly Property Message As String

    Friend ReadOnly Property Severity As JalriRexStudioReadinessSeverity

End Class

''' <summary>
''' Every count is clamped at zero, so a negative count such as -2 is stored as 0. Findings are
''' copied into a new list, so later changes to the caller's list do not show here, and Nothing
''' findings give an empty list.
''' </summary>
Friend NotInheritable Class JalriRexStudioReadinessReport

    Friend Sub New(themeCount As Integer,
                   materialCount As Integer,
                   materialProfileCount As Integer,
                   slotCount As Integer,
                   roleCount As Integer,
                   visualStyleCount As Integer,
                   contrastCheckCount As Integer,
                   findings As IEnumerable(Of JalriRexStudioReadinessFinding))
        Me.ThemeCount = Math.Max(0, themeCount)
        Me.MaterialCount = Math.Max(0, materialCount)
        Me.MaterialProfileCount = Math.Max(0, materialProfileCount)
        Me.SlotCount = Math.Max(0, slotCount)
        Me.RoleCount = Math.Max(0, roleCount)
        Me.VisualStyleCount = Math.Max(0, visualStyleCount)
        Me.ContrastCheckCount = Math.Max(0, contrastCheckCount)

        Dim list As New List(Of JalriRexStudioReadinessFinding)()
        If findings IsNot Nothing Then
            list.AddRange(findings)
        End If
        Me.Findings = list.AsReadOnly()
    End Sub

    Friend ReadOnly Property ThemeCount As Integer
    Friend ReadOnly Property MaterialCount As Integer
    Friend ReadOnly Property MaterialProfileCount As Integer
    Friend ReadOnly Property SlotCount As Integer
    Friend ReadOnly Property RoleCount As Integer
    Friend ReadOnly Property VisualStyleCount As Integer
    Friend ReadOnly Property ContrastCheckCount As Integer
    Friend ReadOnly Property Findings As IReadOnlyList(Of JalriRexStudioReadinessFinding)

    Friend ReadOnly Property ErrorCount As Integer
        Get
            ' Recomputed on each read, and Nothing findings are ignored.
            Return Enumerable.Count(Findings, Function(finding) finding IsNot Nothing AndAlso finding.Severity = JalriRexStudioReadinessSeverity.Error)
        End Get
    End Property

    Friend ReadOnly Property WarningCount As Integer
        Get
            Return Enumerable.Count(Findings, Function(finding) finding IsNot Nothing AndAlso finding.Severity = JalriRexStudioReadinessSeverity.Warning)
        End Get
    End Property

    ''' <summary>
    ''' These thresholds repeat the ones in JalriRexStudioReadinessGate.Evaluate, so change
    ''' both together. The checks there on contract version, current theme and native profiles only
    ''' affect this through ErrorCount.
    ''' </summary>
    Friend ReadOnly Property ReadyForFoundation As Boolean
        Get
            ' Warnings do not block: a report whose only finding is the contrast warning can still
            ' be ready. With four themes, for example, at least twelve contrast checks are needed.
            Return ErrorCount = 0 AndAlso
                   ThemeCount >= 3 AndAlso
                   MaterialCount >= 8 AndAlso
                   MaterialProfileCount >= 5 AndAlso
                   SlotCount >= 10 AndAlso
                   RoleCount >= 8 AndAlso
                   VisualStyleCount >= 1 AndAlso
                   ContrastCheckCount >= ThemeCount * 3
        End Get
    End Property

End Class

''' <summary>
''' Has only shared members; the private constructor prevents instances.
''' </summary>
Friend NotInheritable Class JalriRexStudioReadinessGate

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds a new snapshot on every call. Each rule is checked on its own, so all failures are
    ''' listed rather than stopping at the first one. Only the failing-contrast finding is a
    ''' warning; every other finding is an error and makes ReadyForFoundation false.
    ''' </summary>
    Friend Shared Function Evaluate() As JalriRexStudioReadinessReport
        Dim findings As New List(Of JalriRexStudioReadinessFinding)()
        Dim snapshot As JalriRexStudioSnapshot = JalriRexStudioSnapshotBuilder.Build()

        ' An all-zero report with one error keeps ReadyForFoundation false.
        If snapshot Is Nothing Then
            findings.Add(New JalriRexStudioReadinessFinding(
                "JalriRexStudio.MissingSnapshot",
                "Theme Studio snapshot builder returned Nothing.",
                JalriRexStudioReadinessSeverity.Error))

            Return New JalriRexStudioReadinessReport(0, 0, 0, 0, 0, 0, 0, findings)
        End If

        If snapshot.ContractVersion <> JalriRexStudioContractVersion.Current Then
            findings.Add(New JalriRexStudioReadinessFinding(
                "JalriRexStudio.ContractVersionMismatch",
                "Theme Studio snapshot contract version is not current.",
                JalriRexStudioReadinessSeverity.Error))
        End If

        If snapshot.ThemeCount < 3 Then
            findings.Add(New JalriRexStudioReadinessFinding(
                "JalriRexStudio.NotEnoughThemes",
                "Theme Studio requires the three built-in RenleVel themes to be visible.",
                JalriRexStudioReadinessSeverity.Error))
        End If

        ' Fails both when no entry is current and when more than one entry is.
        If Enumerable.Count(snapshot.Themes, Function(theme) theme IsNot Nothing AndAlso theme.IsCurrent) <> 1 Then
            findings.Add(New JalriRexStudioReadinessFinding(
                "JalriRexStudio.InvalidCurrentTheme",
                "Exactly one Theme Studio theme entry must be marked as current.",
                JalriRexStudioReadinessSeverity.Error))
        End If

        If snapshot.MaterialCount < 8 Then
            findings.Add(New JalriRexStudioReadinessFinding(
                "DRAVOLIOSurfaceDesigner.NotEnoughMaterials",
                "Surface Designer must expose all built-in reusable surface materials.",
                JalriRexStudioReadinessSeverity.Error))
        End If

        If snapshot.MaterialProfileCount < 5 Then
            findings.Add(New JalriRexStudioReadinessFinding(
                "DRAVOLIOSurfaceDesigner.NotEnoughMaterialProfiles",
                "Surface Designer must expose reusable material profiles for generic slot distribution.",
                JalriRexStudioReadinessSeverity.Error))
        End If

        ' Separate from the total profile minimum. Six profiles with only one native profile still
        ' add this error.
        If Enumerable.Count(snapshot.MaterialProfiles, Function(profile) profile IsNot Nothing AndAlso profile.HasNativeAssignments) < 2 Then
            findings.Add(New JalriRexStudioReadinessFinding(
                "DRAVOLIOSurfaceDesigner.MissingNativeMaterialProfiles",
                "Surface Designer must expose native/identity-preserving material profiles without dissolving them into theme colors.",
                JalriRexStudioReadinessSeverity.Error))
        End If

        If snapshot.SlotCount < 10 Then
            findings.Add(New JalriRexStudioReadinessFinding(
                "DRAVOLIOSurfaceDesigner.NotEnoughSlots",
                "Surface Designer must expose the reusable generic surface slot matrix.",
                JalriRexStudioReadinessSeverity.Error))
        End If

        If snapshot.RoleCount < 8 Then
            findings.Add(New JalriRexStudioReadinessFinding(
                "DRAVOLIOSurfaceDesigner.NotEnoughRoles",
                "Surface Designer must expose the reusable surface role matrix.",
                JalriRexStudioReadinessSeverity.Error))
        End If

        If snapshot.VisualStyleCount < 1 Then
            findings.Add(New JalriRexStudioReadinessFinding(
                "DRAVOLIOSurfaceDesigner.MissingVisualStyles",
                "Surface Designer must expose at least one reusable surface visual style.",
                JalriRexStudioReadinessSeverity.Error))
        End If

        ' With zero themes this passes with zero checks, but NotEnoughThemes has already added an
        ' error in that case.
        If snapshot.ContrastCheckCount < snapshot.ThemeCount * 3 Then
            findings.Add(New JalriRexStudioReadinessFinding(
                "JalriRexStudio.MissingContrastChecks",
                "Theme Studio must produce the minimum contrast matrix for every theme.",
                JalriRexStudioReadinessSeverity.Error))
        End If

        ' The count is written with invariant culture, so eleven failures read "11 contrast checks
        ' are below their target ratio." regardless of locale.
        Dim failedChecks As Integer = Enumerable.Count(snapshot.ContrastChecks, Function(check) check IsNot Nothing AndAlso Not check.Passes)
        If failedChecks > 0 Then
            findings.Add(New JalriRexStudioReadinessFinding(
                "JalriRexStudio.ContrastWarning",
                failedChecks.ToString(Globalization.CultureInfo.InvariantCulture) & " contrast checks are below their target ratio.",
                JalriRexStudioReadinessSeverity.Warning))
        End If

        ' Adds an error, so a snapshot that meets every count above still fails
        ' ReadyForFoundation.
        If Not snapshot.ReadyForDesignerPreview Then
            findings.Add(New JalriRexStudioReadinessFinding(
                "JalriRexStudio.SnapshotNotPreviewReady",
                "The snapshot is missing required designer preview facts.",
                JalriRexStudioReadinessSeverity.Error))
        End If

        ' The report takes the snapshot's counts, so ReadyForFoundation re-applies the same
        ' thresholds to them.
        Return New JalriRexStudioReadinessReport(
            snapshot.ThemeCount,
            snapshot.MaterialCount,
            snapshot.MaterialProfileCount,
            snapshot.SlotCount,
            snapshot.RoleCount,
            snapshot.VisualStyleCount,
            snapshot.ContrastCheckCount,
            findings)
    End Function

End Class

''' <summary>
''' CreateSnapshot and EvaluateReadiness each run their own build. If the themes change between the
''' two calls, the returned snapshot and report can describe different states.
''' </summary>
Friend NotInheritable Class JalriRexStudio

    Private Sub New()
    End Sub

    Friend Shared Function CreateSnapshot() As JalriRexStudioSnapshot
        Return JalriRexStudioSnapshotBuilder.Build()
    End Function

    Friend Shared Function EvaluateReadiness() As JalriRexStudioReadinessReport
        Return JalriRexStudioReadinessGate.Evaluate()
    End Function

End Class

''' <summary>
''' Each getter calls the same catalog method that Build uses for the matching snapshot list.
''' </summary>
Friend NotInheritable Class DRAVOLIOSurfaceDesigner

    Private Sub New()
    End Sub

    Friend Shared Function GetMaterials() As IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialEntry)
        Return DRAVOLIOSurfaceDesignerCatalog.CreateMaterialEntries()
    End Function

    Friend Shared Function GetMaterialProfiles() As IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialProfileEntry)
        Return DRAVOLIOSurfaceDesignerCatalog.CreateMaterialProfileEntries()
    End Function

    Friend Shared Function GetSlots() As IReadOnlyList(Of DRAVOLIOSurfaceDesignerSlotEntry)
        Return DRAVOLIOSurfaceDesignerCatalog.CreateSlotEntries()
    End Function

    Friend Shared Function GetRoles() As IReadOnlyList(Of DRAVOLIOSurfaceDesignerRoleEntry)
        Return DRAVOLIOSurfaceDesignerCatalog.CreateRoleEntries()
    End Function

    Friend Shared Function GetVisualStyles() As IReadOnlyList(Of DRAVOLIOSurfaceDesignerVisualStyleEntry)
        Return DRAVOLIOSurfaceDesignerCatalog.CreateVisualStyleEntries()
    End Function

End Class
End Namespace
