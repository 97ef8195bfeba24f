' Decides whether visual governance is closed by combining a visual ownership lockdown report with
' two name lists, contract names and evidence report titles. The constructor trims both lists,
' drops blanks and duplicates, and wraps them read-only. CreateCurrent fills them from
' CreateOwnershipContracts, CreateEvidenceReports and the lockdown audit. Each check property
' tests one part. IsClosed requires all of them plus the report's own lockdown flag. Every check
' is recomputed on each read and the object holds no mutable state.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq

Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOVisualCommercialGovernanceClosureManifest

        ''' <summary>
        ''' Both lists are already trimmed and free of duplicates when stored, which lets Contains
        ''' compare stored items directly without normalizing them again.
        ''' </summary>
        Private ReadOnly _ownershipContracts As IReadOnlyList(Of String)
        Private ReadOnly _evidenceReports As IReadOnlyList(Of String)

        Friend Sub New(name As String,
                       ownershipReport As DRAVOLIOVisualOwnershipLockdownReport,
                       ownershipContracts As IEnumerable(Of String),
                       evidenceReports As IEnumerable(Of String))

            ' A null, empty or whitespace-only name falls back to the default title, so Name is
            ' never empty. ownershipReport is stored as given and may be Nothing; every property
            ' that reads it checks HasOwnershipReport first.
            Me.Name = Normalize(name, "ZenleNor Visual Commercial Governance Closure")
            Me.OwnershipReport = ownershipReport
            ' Null input yields an empty list; duplicates are dropped case-sensitively, keeping
            ' the first occurrence and its order.
            _ownershipContracts = New ReadOnlyCollection(Of String)(NormalizeList(ownershipContracts))
            _evidenceReports = New ReadOnlyCollection(Of String)(NormalizeList(evidenceReports))

        End Sub

        Friend ReadOnly Property Name As String

        Friend ReadOnly Property OwnershipReport As DRAVOLIOVisualOwnershipLockdownReport

        Friend ReadOnly Property OwnershipContracts As IReadOnlyList(Of String)
            Get
                Return _ownershipContracts
            End Get
        End Property

        Friend ReadOnly Property EvidenceReports As IReadOnlyList(Of String)
            Get
                Return _evidenceReports
            End Get
        End Property

        Friend ReadOnly Property HasOwnershipReport As Boolean
            Get
                Return OwnershipReport IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Passes only when the report exists, its entry count equals the expected area count,
        ''' every entry is ready, and each of the eight named areas is present.
        ''' </summary>
        Friend ReadOnly Property HasCompleteAreaCoverage As Boolean
            Get
                Return HasOwnershipReport AndAlso
                       OwnershipReport.EntryCount = DRAVOLIOVisualOwnershipLockdownReport.ExpectedAreaCount() AndAlso
                       OwnershipReport.ReadyAreaCount = OwnershipReport.EntryCount AndAlso
                       OwnershipReport.Contains(DRAVOLIOVisualOwnershipArea.Surface) AndAlso
                       OwnershipReport.Contains(DRAVOLIOVisualOwnershipArea.Shadow) AndAlso
                       OwnershipReport.Contains(DRAVOLIOVisualOwnershipArea.Effects) AndAlso
                       OwnershipReport.Contains(DRAVOLIOVisualOwnershipArea.Interaction) AndAlso
                       OwnershipReport.Contains(DRAVOLIOVisualOwnershipArea.ComponentChrome) AndAlso
                       OwnershipReport.Contains(DRAVOLIOVisualOwnershipArea.VisualPrimitives) AndAlso
                       OwnershipReport.Contains(DRAVOLIOVisualOwnershipArea.SharedTokens) AndAlso
                       OwnershipReport.Contains(DRAVOLIOVisualOwnershipArea.ThemeBoundary)
            End Get
        End Property

        ''' <summary>
        ''' This property and the two after it return False rather than throwing when no report was
        ''' passed.
        ''' </summary>
        Friend ReadOnly Property PreservesCurrentVisuals As Boolean
            Get
                Return HasOwnershipReport AndAlso OwnershipReport.PreservesCurrentVisuals
            End Get
        End Property

        Friend ReadOnly Property LocksThemeRenderingBoundary As Boolean
            Get
                Return HasOwnershipReport AndAlso OwnershipReport.ThemeRenderingBoundaryLocked
            End Get
        End Property

        Friend ReadOnly Property BlocksParallelVisualRoutes As Boolean
            Get
                Return HasOwnershipReport AndAlso OwnershipReport.BlocksParallelRoutes
            End Get
        End Property

        ''' <summary>
        ''' The count floors of 8 contracts and 3 reports are checked first, but the name checks
        ''' that follow need ten distinct contract names and ten distinct report titles, so a
        ''' passing manifest holds at least ten of each. Names are matched exactly and
        ''' case-sensitively after trimming. The default lists satisfy every check, and two default
        ''' report titles, the lockdown one and the consumer-proof one, are not required here.
        ''' </summary>
        Friend ReadOnly Property HasCommercialEvidence As Boolean
            Get
                Return OwnershipContracts.Count >= 8 AndAlso
                       EvidenceReports.Count >= 3 AndAlso
                       ContainsContract("DRAVOLIOVisualOwnershipLockdownAudit") AndAlso
                       ContainsContract("DRAVOLIOVisualCommercialGovernanceClosureManifest") AndAlso
                       ContainsContract("DRAVOLIOVisualMaterialMigrationClosureAudit") AndAlso
                       ContainsContract("DRAVOLIOVisualComponentSurfaceMaterialAdoptionAudit") AndAlso
                       ContainsContract("DRAVOLIOVisualComponentShadowOwnershipAudit") AndAlso
                       ContainsContract("DRAVOLIOVisualSurfaceMaterialSwitchReadinessAudit") AndAlso
                       ContainsContract("DRAVOLIOVisualSurfaceMaterialCoverageAudit") AndAlso
                       ContainsContract("DRAVOLIOVisualMaterialRegionCompositionAudit") AndAlso
                       ContainsContract("DRAVOLIOSurfaceMaterialIntegrityAudit") AndAlso
                       ContainsContract("DRAVOLIOVisualFolderHygieneAudit") AndAlso
                       ContainsEvidenceReport("ZenleNor source-contract visual ownership gates") AndAlso
                       ContainsEvidenceReport("Material migration final closure") AndAlso
                       ContainsEvidenceReport("Component surface material adoption") AndAlso
                       ContainsEvidenceReport("Component shadow ownership adoption") AndAlso
                       ContainsEvidenceReport("Surface material switch readiness") AndAlso
                       ContainsEvidenceReport("Surface material component coverage") AndAlso
                       ContainsEvidenceReport("Material region composition authoring") AndAlso
                       ContainsEvidenceReport("Frame-backed surface body material routing") AndAlso
                       ContainsEvidenceReport("Surface material integrity") AndAlso
                       ContainsEvidenceReport("Visual folder hygiene closure")
            End Get
        End Property

        ''' <summary>
        ''' Order matters: HasCompleteAreaCoverage is False when OwnershipReport is Nothing, and
        ''' AndAlso stops there, so OwnershipReport.IsLockedDown is reached only with a report
        ''' present. Moving that call earlier would throw NullReferenceException for a manifest
        ''' built without a report.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return HasCompleteAreaCoverage AndAlso
                       PreservesCurrentVisuals AndAlso
                       LocksThemeRenderingBoundary AndAlso
                       BlocksParallelVisualRoutes AndAlso
                       HasCommercialEvidence AndAlso
                       OwnershipReport.IsLockedDown
            End Get
        End Property

        ''' <summary>
        ''' Builds the manifest from the current lockdown audit and the default lists; the name
        ''' passed equals the constructor's fallback title.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOVisualCommercialGovernanceClosureManifest
            Return New DRAVOLIOVisualCommercialGovernanceClosureManifest(
                "ZenleNor Visual Commercial Governance Closure",
                DRAVOLIOVisualOwnershipLockdownAudit.BuildCurrentVisualOwnershipLockdown(),
                CreateOwnershipContracts(),
                CreateEvidenceReports())
        End Function

        Private Function ContainsContract(value As String) As Boolean
            Return Contains(OwnershipContracts, value)
        End Function

        Private Function ContainsEvidenceReport(value As String) As Boolean
            Return Contains(EvidenceReports, value)
        End Function

        ''' <summary>
        ''' The query is trimmed, and a blank query never matches. Comparison is ordinal, so
        ''' "dravolioShadowPainter" does not match "DRAVOLIOShadowPainter".
        ''' </summary>
        Private Shared Function Contains(values As IReadOnlyList(Of String), value As String) As Boolean
            Dim candidate As String = Normalize(value, String.Empty)
            If candidate.Length = 0 Then Return False

            For Each item As String In values
                If String.Equals(item, candidate, StringComparison.Ordinal) Then Return True
            Next

            Return False
        End Function

        ''' <summary>
        ''' Lists 34 names, but DRAVOLIOVisualComponentShadowOwnershipAudit appears twice, so after
        ''' the constructor's NormalizeList the manifest holds 33. HasCommercialEvidence requires
        ''' only ten of them.
        ''' </summary>
        Private Shared Function CreateOwnershipContracts() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String) From
            {
                "DRAVOLIOVisualOwnershipLockdownAudit",
                "DRAVOLIOVisualOwnershipLockdownReport",
                "DRAVOLIOVisualCommercialGovernanceClosureManifest",
                "DRAVOLIOVisualMaterialMigrationClosureAudit",
                "DRAVOLIOVisualMaterialMigrationClosureReport",
                "DRAVOLIOVisualComponentSurfaceMaterialAdoptionAudit",
                "DRAVOLIOVisualComponentSurfaceMaterialAdoptionReport",
                "DRAVOLIOVisualComponentShadowOwnershipAudit",
                "DRAVOLIOVisualComponentShadowOwnershipReport",
                "DRAVOLIOVisualSurfaceMaterialSwitchReadinessAudit",
                "DRAVOLIOVisualSurfaceMaterialSwitchReadinessReport",
                "DRAVOLIOVisualSurfaceMaterialCoverageAudit",
                "DRAVOLIOVisualSurfaceMaterialCoverageReport",
                "DRAVOLIOVisualMaterialRegionCompositionAudit",
                "DRAVOLIOVisualMaterialRegionCompositionReport",
                "DRAVOLIOVisualFolderHygieneAudit",
                "DRAVOLIOVisualFolderHygieneReport",
                "DRAVOLIOSurfaceMaterialIntegrityAudit",
                "DRAVOLIOSurfaceMaterialIntegrityReport",
                "DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual",
                "DRAVOLIOSurfaceTreatmentRuntimeMaterialBody",
                "DRAVOLIOSurfaceMaterialComponentGateway",
                "DRAVOLIOComponentSurfaceMaterialComposition",
                "DRAVOLIOComponentSurfaceMaterialBinding",
                "DRAVOLIOSurfaceMaterialRuntimeSwitch",
                "DRAVOLIOApplicationSurfaceMaterialGateway",
                "DRAVOLIOApplicationSurfaceMaterialScope",
                "DRAVOLIOSurfaceFrameBodyMaterialRenderer",
                "DRAVOLIOVisualComponentShadowOwnershipAudit",
                "DRAVOLIOShadowPainter",
                "DRAVOLIOAcrylicEffectPainter",
                "DRAVOLIOActionChromePainter",
                "MelneZaStateVisualResolver",
                "DRAVOLIOVisualPrimitivesPainter"
            })
        End Function

        ''' <summary>
        ''' Twelve distinct titles; HasCommercialEvidence requires ten of them.
        ''' </summary>
        Private Shared Function CreateEvidenceReports() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String) From
            {
                "ZenleNor source-contract visual ownership gates",
                "ZenleNor Visual Ownership Lockdown",
                "Surface treatment consumer proof alignment",
                "Material migration final closure",
                "Component surface material adoption",
                "Component shadow ownership adoption",
                "Surface material switch readiness",
                "Surface material component coverage",
                "Material region composition authoring",
                "Frame-backed surface body material routing",
                "Surface material integrity",
                "Visual folder hygiene closure"
            })
        End Function

        ''' <summary>
        ''' List.Contains uses default string equality, which is ordinal, so entries that differ
        ''' only in case are both kept.
        ''' </summary>
        Private Shared Function NormalizeList(values As IEnumerable(Of String)) As List(Of String)
            Dim result As New List(Of String)()
            If values Is Nothing Then Return result

            For Each item As String In values
                Dim candidate As String = Normalize(item, String.Empty)
                If candidate.Length > 0 AndAlso Not result.Contains(candidate) Then
                    result.Add(candidate)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Example: "  Foo  " gives "Foo", while Nothing or "   " gives the fallback. Contains and
        ''' NormalizeList pass an empty fallback, so blanks become the empty string, which they then
        ''' reject.
        ''' </summary>
        Private Shared Function Normalize(value As String, fallback As String) As String
            Dim result As String = If(value, String.Empty).Trim()
            If result.Length = 0 Then Return fallback
            Return result
        End Function

    End Class
End Namespace
