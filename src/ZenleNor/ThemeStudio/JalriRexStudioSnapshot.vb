' Gathers everything the designer preview needs into one immutable object: a contract version, the
' current theme id, and read-only lists of themes, materials, material profiles, slots, roles,
' visual styles and contrast checks. The constructor copies each incoming sequence into a private
' list once. The count properties and ReadyForDesignerPreview read only those copies.
' ReadyForDesignerPreview is the single gate that decides whether the data is complete enough to
' preview, combining minimum counts with per-entry tests for non-empty names and keys.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic

Namespace ZenleNor.ThemeStudio

    Friend NotInheritable Class JalriRexStudioSnapshot

        ''' <summary>
        ''' Stored exactly as passed. Only ReadyForDesignerPreview compares it against
        ''' JalriRexStudioContractVersion.Current.
        ''' </summary>
        Private _ContractVersion As Integer
        ''' <summary>
        ''' Holds the trimmed id, with Nothing turned into empty text, so readiness compares theme
        ''' ids against a value without surrounding spaces.
        ''' </summary>
        Private _CurrentThemeId As String
        ''' <summary>
        ''' Each list field is set once in the constructor to a read-only wrapper over a private
        ''' List. The snapshot's collections cannot grow or shrink afterwards, even if the caller's
        ''' source sequence changes.
        ''' </summary>
        Private _Themes As System.Collections.Generic.IReadOnlyList(Of JalriRexStudioThemeEntry)
        Private _Materials As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialEntry)
        Private _MaterialProfiles As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialProfileEntry)
        Private _Slots As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOSurfaceDesignerSlotEntry)
        Private _Roles As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOSurfaceDesignerRoleEntry)
        Private _VisualStyles As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOSurfaceDesignerVisualStyleEntry)
        Private _ContrastChecks As System.Collections.Generic.IReadOnlyList(Of JalriRexStudioContrastCheck)

        ''' <summary>
        ''' Any Nothing sequence becomes an empty list. Each sequence is enumerated exactly once
        ''' here, so a lazy query runs at construction time and not on later reads.
        ''' </summary>
        Friend Sub New(contractVersion As Integer,
                       currentThemeId As String,
                       themes As System.Collections.Generic.IEnumerable(Of JalriRexStudioThemeEntry),
                       materials As System.Collections.Generic.IEnumerable(Of DRAVOLIOSurfaceDesignerMaterialEntry),
                       materialProfiles As System.Collections.Generic.IEnumerable(Of DRAVOLIOSurfaceDesignerMaterialProfileEntry),
                       slots As System.Collections.Generic.IEnumerable(Of DRAVOLIOSurfaceDesignerSlotEntry),
                       roles As System.Collections.Generic.IEnumerable(Of DRAVOLIOSurfaceDesignerRoleEntry),
                       visualStyles As System.Collections.Generic.IEnumerable(Of DRAVOLIOSurfaceDesignerVisualStyleEntry),
                       contrastChecks As System.Collections.Generic.IEnumerable(Of JalriRexStudioContrastCheck))
            Me._ContractVersion = contractVersion
            Me._CurrentThemeId = Normalize(currentThemeId)
            Me._Themes = CopyThemes(themes)
            Me._Materials = CopyMaterials(materials)
            Me._MaterialProfiles = CopyMaterialProfiles(materialProfiles)
            Me._Slots = CopySlots(slots)
            Me._Roles = CopyRoles(roles)
            Me._VisualStyles = CopyVisualStyles(visualStyles)
            Me._ContrastChecks = CopyContrastChecks(contrastChecks)
        End Sub

        Friend ReadOnly Property ContractVersion As Integer
            Get
                Return Me._ContractVersion
            End Get
        End Property

        Friend ReadOnly Property CurrentThemeId As String
            Get
                Return Me._CurrentThemeId
            End Get
        End Property

        Friend ReadOnly Property Themes As System.Collections.Generic.IReadOnlyList(Of JalriRexStudioThemeEntry)
            Get
                Return Me._Themes
            End Get
        End Property

        Friend ReadOnly Property Materials As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialEntry)
            Get
                Return Me._Materials
            End Get
        End Property

        Friend ReadOnly Property MaterialProfiles As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialProfileEntry)
            Get
                Return Me._MaterialProfiles
            End Get
        End Property

        Friend ReadOnly Property Slots As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOSurfaceDesignerSlotEntry)
            Get
                Return Me._Slots
            End Get
        End Property

        Friend ReadOnly Property Roles As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOSurfaceDesignerRoleEntry)
            Get
                Return Me._Roles
            End Get
        End Property

        Friend ReadOnly Property VisualStyles As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOSurfaceDesignerVisualStyleEntry)
            Get
                Return Me._VisualStyles
            End Get
        End Property

        Friend ReadOnly Property ContrastChecks As System.Collections.Generic.IReadOnlyList(Of JalriRexStudioContrastCheck)
            Get
                Return Me._ContrastChecks
            End Get
        End Property

        ''' <summary>
        ''' The counts include Nothing elements kept by the copies. Three themes, one of them
        ''' Nothing, give ThemeCount 3 while still failing the per-theme tests in
        ''' ReadyForDesignerPreview.
        ''' </summary>
        Friend ReadOnly Property ThemeCount As Integer
            Get
                Return Me.Themes.Count
            End Get
        End Property

        Friend ReadOnly Property MaterialCount As Integer
            Get
                Return Me.Materials.Count
            End Get
        End Property

        Friend ReadOnly Property MaterialProfileCount As Integer
            Get
                Return Me.MaterialProfiles.Count
            End Get
        End Property

        Friend ReadOnly Property SlotCount As Integer
            Get
                Return Me.Slots.Count
            End Get
        End Property

        Friend ReadOnly Property RoleCount As Integer
            Get
                Return Me.Roles.Count
            End Get
        End Property

        Friend ReadOnly Property VisualStyleCount As Integer
            Get
                Return Me.VisualStyles.Count
            End Get
        End Property

        ''' <summary>
        ''' Readiness compares this total against ThemeCount * 3 without grouping the checks by
        ''' ThemeId. With three themes producing 6, 3 and 0 checks, the total of 9 still meets the
        ''' count rule.
        ''' </summary>
        Friend ReadOnly Property ContrastCheckCount As Integer
            Get
                Return Me.ContrastChecks.Count
            End Get
        End Property

        ''' <summary>
        ''' Evaluated on every read with nothing cached, and AndAlso stops at the first failing
        ''' clause, so the cheap count tests run before the per-entry scans. The fixed minimums are
        ''' 3 themes, 8 materials, 5 profiles, 10 slots, 8 roles and 1 visual style. For example,
        ''' with 4 themes, 11 contrast checks fail the rule of 12.
        ''' </summary>
        Friend ReadOnly Property ReadyForDesignerPreview As Boolean
            Get
                ' ContractVersion must be exactly 1. The contrast rule expects three checks per
                ' theme, which is what JalriRexStudioContrastAnalyzer.Analyze adds for each theme.
                ' With 3 themes, at least 9 checks are needed, and a theme that produced no checks
                ' can pull the total below that bar. Exactly one theme must be flagged current
                ' with an id equal to the trimmed CurrentThemeId, so having none or two both fail.
                ' Passes on each check is never consulted, so a contrast below its minimum does
                ' not block the preview. Null elements kept by the copies are rejected by the
                ' IsNot Nothing tests.
                Return Me.ContractVersion = JalriRexStudioContractVersion.Current AndAlso
                       Me.CurrentThemeId.Length > 0 AndAlso
                       Me.ThemeCount >= 3 AndAlso
                       Me.MaterialCount >= 8 AndAlso
                       Me.MaterialProfileCount >= 5 AndAlso
                       Me.SlotCount >= 10 AndAlso
                       Me.RoleCount >= 8 AndAlso
                       Me.VisualStyleCount >= 1 AndAlso
                       Me.ContrastCheckCount >= Me.ThemeCount * 3 AndAlso
                       System.Linq.Enumerable.Count(Me.Themes, Function(theme As JalriRexStudioThemeEntry) theme IsNot Nothing AndAlso theme.IsCurrent AndAlso theme.Id = Me.CurrentThemeId) = 1 AndAlso
                       Me.Themes.All(Function(theme) theme IsNot Nothing AndAlso
                                                      theme.Id.Length > 0 AndAlso
                                                      theme.DisplayName.Length > 0 AndAlso
                                                      theme.FoundationGroupCount > 0 AndAlso
                                                      theme.FamilyGroupCount > 0) AndAlso
                       Me.Materials.All(Function(material) material IsNot Nothing AndAlso
                                                           material.Id.Length > 0 AndAlso
                                                           material.DisplayName.Length > 0) AndAlso
                       Me.MaterialProfiles.All(Function(profile) profile IsNot Nothing AndAlso
                                                                 profile.Id.Length > 0 AndAlso
                                                                 profile.DisplayName.Length > 0 AndAlso
                                                                 profile.AssignmentCount > 0 AndAlso
                                                                 profile.Assignments.All(Function(assignment) assignment IsNot Nothing AndAlso
                                                                                                              assignment.SlotName.Length > 0 AndAlso
                                                                                                              assignment.MaterialId.Length > 0 AndAlso
                                                                                                              assignment.MaterialDisplayName.Length > 0)) AndAlso
                       Me.Slots.All(Function(slot) slot IsNot Nothing AndAlso
                                                     slot.Name.Length > 0 AndAlso
                                                     slot.RoleName.Length > 0 AndAlso
                                                     slot.ParticipatesInDesignerPreview) AndAlso
                       Me.Roles.All(Function(role) role IsNot Nothing AndAlso
                                                   role.Name.Length > 0 AndAlso
                                                   role.ParticipatesInDesignerPreview) AndAlso
                       Me.VisualStyles.All(Function(style) style IsNot Nothing AndAlso
                                                           style.Id.Length > 0 AndAlso
                                                           style.MaterialKey.Length > 0 AndAlso
                                                           style.FrameKey.Length > 0 AndAlso
                                                           style.ChromeKey.Length > 0 AndAlso
                                                           style.RoleName.Length > 0) AndAlso
                       Me.ContrastChecks.All(Function(check) check IsNot Nothing AndAlso
                                                           check.ThemeId.Length > 0 AndAlso
                                                           check.Name.Length > 0 AndAlso
                                                           check.ForegroundHex.Length > 0 AndAlso
                                                           check.BackgroundHex.Length > 0)
            End Get
        End Property

        ''' <summary>
        ''' A current theme id that is only whitespace becomes empty here and fails the
        ''' CurrentThemeId.Length &gt; 0 test.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return (If(value, String.Empty)).Trim()
        End Function

        ''' <summary>
        ''' All seven Copy functions follow this pattern. AddRange copies the sequence's items
        ''' without filtering, so Nothing elements survive and are left for readiness to reject.
        ''' </summary>
        Private Shared Function CopyThemes(items As System.Collections.Generic.IEnumerable(Of JalriRexStudioThemeEntry)) As System.Collections.Generic.IReadOnlyList(Of JalriRexStudioThemeEntry)
            Dim result As New System.Collections.Generic.List(Of JalriRexStudioThemeEntry)()
            If items IsNot Nothing Then
                result.AddRange(items)
            End If
            Return result.AsReadOnly()
        End Function

        Private Shared Function CopyMaterials(items As System.Collections.Generic.IEnumerable(Of DRAVOLIOSurfaceDesignerMaterialEntry)) As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialEntry)
            Dim result As New System.Collections.Generic.List(Of DRAVOLIOSurfaceDesignerMaterialEntry)()
            If items IsNot Nothing Then
                result.AddRange(items)
            End If
            Return result.AsReadOnly()
        End Function

        Private Shared Function CopyMaterialProfiles(items As System.Collections.Generic.IEnumerable(Of DRAVOLIOSurfaceDesignerMaterialProfileEntry)) As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialProfileEntry)
            Dim result As New System.Collections.Generic.List(Of DRAVOLIOSurfaceDesignerMaterialProfileEntry)()
            If items IsNot Nothing Then
                result.AddRange(items)
            End If
            Return result.AsReadOnly()
        End Function

        Private Shared Function CopySlots(items As System.Collections.Generic.IEnumerable(Of DRAVOLIOSurfaceDesignerSlotEntry)) As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOSurfaceDesignerSlotEntry)
            Dim result As New System.Collections.Generic.List(Of DRAVOLIOSurfaceDesignerSlotEntry)()
            If items IsNot Nothing Then
                result.AddRange(items)
            End If
            Return result.AsReadOnly()
        End Function

        Private Shared Function CopyRoles(items As System.Collections.Generic.IEnumerable(Of DRAVOLIOSurfaceDesignerRoleEntry)) As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOSurfaceDesignerRoleEntry)
            Dim result As New System.Collections.Generic.List(Of DRAVOLIOSurfaceDesignerRoleEntry)()
            If items IsNot Nothing Then
                result.AddRange(items)
            End If
            Return result.AsReadOnly()
        End Function

        Private Shared Function CopyVisualStyles(items As System.Collections.Generic.IEnumerable(Of DRAVOLIOSurfaceDesignerVisualStyleEntry)) As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOSurfaceDesignerVisualStyleEntry)
            Dim result As New System.Collections.Generic.List(Of DRAVOLIOSurfaceDesignerVisualStyleEntry)()
            If items IsNot Nothing Then
                result.AddRange(items)
            End If
            Return result.AsReadOnly()
        End Function

        ''' <summary>
        ''' Returning an empty list instead of Nothing lets ContrastCheckCount and the All scan run
        ''' without a null test on the collection itself.
        ''' </summary>
        Private Shared Function CopyContrastChecks(items As System.Collections.Generic.IEnumerable(Of JalriRexStudioContrastCheck)) As System.Collections.Generic.IReadOnlyList(Of JalriRexStudioContrastCheck)
            Dim result As New System.Collections.Generic.List(Of JalriRexStudioContrastCheck)()
            If items IsNot Nothing Then
                result.AddRange(items)
            End If
            Return result.AsReadOnly()
        End Function

    End Class

End Namespace
