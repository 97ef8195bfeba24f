' Holds the immutable result of the material migration closure. The constructor stores the
' upstream reports and derives every coverage and readiness flag once, so each property is fixed
' after construction. The retired-root and final-owner lists are trimmed, converted from
' backslashes to slashes, deduplicated and wrapped read-only before any coverage check looks them
' up through the exact-match Contains. IsClosed is True only when the passed status is Closed and
' all seven derived flags hold. The constructor checks more than the audit's status does, so the
' two can disagree.
Imports System.Collections.ObjectModel

Namespace ZenleNor.Rendering

    Friend NotInheritable Class DRAVOLIOVisualMaterialMigrationClosureReport

        ''' <summary>
        ''' Set once, from the normalised list. Lookups through ContainsRetiredRoot read this field,
        ''' so it must be assigned before HasRetiredRootCoverage is computed.
        ''' </summary>
        Private ReadOnly _retiredRoots As IReadOnlyList(Of String)
        Private ReadOnly _finalOwners As IReadOnlyList(Of String)

        Friend Sub New(
            name As String,
            status As DRAVOLIOVisualMaterialMigrationClosureStatus,
            ownershipReport As DRAVOLIOVisualOwnershipLockdownReport,
            surfaceProofReport As DRAVOLIOSurfaceTreatmentConsumerProofAlignmentReport,
            scopeBoundaryReport As DRAVOLIOSurfaceTreatmentScopeBoundaryReport,
            resolutionValidationReport As DRAVOLIOSurfaceTreatmentResolutionValidationReport,
            commercialClosureManifest As DRAVOLIOVisualCommercialGovernanceClosureManifest,
            materialProfileCount As Integer,
            retiredRoots As IEnumerable(Of String),
            finalOwners As IEnumerable(Of String))
            ' A Nothing or blank name falls back to the default title. Any other name is stored
            ' trimmed.
            Me.Name = Normalize(name, "ZenleNor Visual Material Migration Closure")
            Me.Status = status
            Me.OwnershipReport = ownershipReport
            Me.SurfaceProofReport = surfaceProofReport
            Me.ScopeBoundaryReport = scopeBoundaryReport
            Me.ResolutionValidationReport = resolutionValidationReport
            Me.CommercialClosureManifest = commercialClosureManifest
            Me.MaterialProfileCount = materialProfileCount
            ' Both lists must be assigned here, before the coverage flags below call
            ' ContainsRetiredRoot and ContainsFinalOwner. Moving these assignments later would
            ' make every lookup search a Nothing list.
            _retiredRoots = New ReadOnlyCollection(Of String)(NormalizeList(retiredRoots))
            _finalOwners = New ReadOnlyCollection(Of String)(NormalizeList(finalOwners))
            ' Requires at least 8 retired roots, including three specific ones. The last one is
            ' built with the same helper as the audit, giving "DRAVOLIOSystem/SurfaceVisualSystem".
            ' Both RetiredRoot helpers must stay identical or this check fails.
            HasRetiredRootCoverage = retiredRoots.Count >= 8 AndAlso
                                     ContainsRetiredRoot("DRAVOLIOSystem/Visual/ThemeSystem/Rendering/Painting/Material") AndAlso
                                     ContainsRetiredRoot("DRAVOLIOSystem/Visual/ThemeSystem/Rendering/Painting/Shadow") AndAlso
                                     ContainsRetiredRoot(RetiredRoot("SurfaceVisual", "System"))
            ' Count here reads the parameter, because the parameter name hides the property of the
            ' same name. The count is therefore taken before blanks and duplicates are removed.
            ' With the audit's eleven owners, all eight named paths are present and the flag is
            ' True.
            HasFinalOwnerCoverage = finalOwners.Count >= 8 AndAlso
                                    ContainsFinalOwner("DRAVOLIOSystem/Visual/Surface/Material") AndAlso
                                    ContainsFinalOwner("DRAVOLIOSystem/Visual/Surface/Frame") AndAlso
                                    ContainsFinalOwner("DRAVOLIOSystem/Visual/Surface/Chrome") AndAlso
                                    ContainsFinalOwner("DRAVOLIOSystem/Visual/Shadow") AndAlso
                                    ContainsFinalOwner("DRAVOLIOSystem/Visual/Effects") AndAlso
                                    ContainsFinalOwner("DRAVOLIOSystem/Visual/ComponentChrome") AndAlso
                                    ContainsFinalOwner("DRAVOLIOSystem/Interaction/VisualFeedback") AndAlso
                                    ContainsFinalOwner("DRAVOLIOSystem/Visual/ThemeSystem")
            ' Uses the same checks as the audit's surfaceReady, plus the resolution validation and
            ' the eight-profile floor that the audit puts under runtimeReady.
            SurfaceMaterialIsBodyOnly = surfaceProofReport IsNot Nothing AndAlso
                                        surfaceProofReport.IsAligned AndAlso
                                        scopeBoundaryReport IsNot Nothing AndAlso
                                        scopeBoundaryReport.IsSurfaceOnlyScopeLocked AndAlso
                                        resolutionValidationReport IsNot Nothing AndAlso
                                        resolutionValidationReport.ReadyForConsumerMigrationPlanning AndAlso
                                        materialProfileCount >= 8
            ' Also requires UsesSingleConsumerCatalog, which the audit's status never tests. If
            ' that one property is False, Status can still be Closed while this flag, and
            ' therefore IsClosed, is False.
            RuntimeUsesSurfaceVisualOnly = surfaceProofReport IsNot Nothing AndAlso
                                           surfaceProofReport.RuntimeSurfaceVisualApplicationMatchesCatalog AndAlso
                                           surfaceProofReport.UsesSingleConsumerCatalog AndAlso
                                           surfaceProofReport.HasNoParallelMaterialOrFramePath
            ' Requires the lockdown and all eight named ownership areas. A lockdown report that
            ' lacks even one area, such as SharedTokens, makes this False.
            VisualOwnersAreSeparated = ownershipReport IsNot Nothing AndAlso
                                       ownershipReport.IsLockedDown AndAlso
                                       ownershipReport.Contains(DRAVOLIOVisualOwnershipArea.Surface) AndAlso
                                       ownershipReport.Contains(DRAVOLIOVisualOwnershipArea.Shadow) AndAlso
                                       ownershipReport.Contains(DRAVOLIOVisualOwnershipArea.Effects) AndAlso
                                       ownershipReport.Contains(DRAVOLIOVisualOwnershipArea.Interaction) AndAlso
                                       ownershipReport.Contains(DRAVOLIOVisualOwnershipArea.ComponentChrome) AndAlso
                                       ownershipReport.Contains(DRAVOLIOVisualOwnershipArea.VisualPrimitives) AndAlso
                                       ownershipReport.Contains(DRAVOLIOVisualOwnershipArea.SharedTokens) AndAlso
                                       ownershipReport.Contains(DRAVOLIOVisualOwnershipArea.ThemeBoundary)
            ThemeBoundaryIsTokenOnly = commercialClosureManifest IsNot Nothing AndAlso
                                       commercialClosureManifest.IsClosed AndAlso
                                       commercialClosureManifest.LocksThemeRenderingBoundary
            ' Both the ownership report and the commercial manifest must each confirm that current
            ' visuals are preserved. A True from only one of them is not enough.
            PreservesCurrentVisuals = ownershipReport IsNot Nothing AndAlso
                                      ownershipReport.PreservesCurrentVisuals AndAlso
                                      commercialClosureManifest IsNot Nothing AndAlso
                                      commercialClosureManifest.PreservesCurrentVisuals
            ' A Closed status alone is not sufficient. Every derived coverage and readiness flag
            ' must also hold.
            IsClosed = status = DRAVOLIOVisualMaterialMigrationClosureStatus.Closed AndAlso
                       HasRetiredRootCoverage AndAlso
                       HasFinalOwnerCoverage AndAlso
                       SurfaceMaterialIsBodyOnly AndAlso
                       RuntimeUsesSurfaceVisualOnly AndAlso
                       VisualOwnersAreSeparated AndAlso
                       ThemeBoundaryIsTokenOnly AndAlso
                       PreservesCurrentVisuals
        End Sub

        ''' <summary>
        ''' The auto-implemented read-only properties can only be assigned in the constructor, so
        ''' the report never changes after it is built.
        ''' </summary>
        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Status As DRAVOLIOVisualMaterialMigrationClosureStatus
        Friend ReadOnly Property OwnershipReport As DRAVOLIOVisualOwnershipLockdownReport
        Friend ReadOnly Property SurfaceProofReport As DRAVOLIOSurfaceTreatmentConsumerProofAlignmentReport
        Friend ReadOnly Property ScopeBoundaryReport As DRAVOLIOSurfaceTreatmentScopeBoundaryReport
        Friend ReadOnly Property ResolutionValidationReport As DRAVOLIOSurfaceTreatmentResolutionValidationReport
        Friend ReadOnly Property CommercialClosureManifest As DRAVOLIOVisualCommercialGovernanceClosureManifest
        Friend ReadOnly Property MaterialProfileCount As Integer
        Friend ReadOnly Property HasRetiredRootCoverage As Boolean
        Friend ReadOnly Property HasFinalOwnerCoverage As Boolean
        Friend ReadOnly Property SurfaceMaterialIsBodyOnly As Boolean
        Friend ReadOnly Property RuntimeUsesSurfaceVisualOnly As Boolean
        Friend ReadOnly Property VisualOwnersAreSeparated As Boolean
        Friend ReadOnly Property ThemeBoundaryIsTokenOnly As Boolean
        Friend ReadOnly Property PreservesCurrentVisuals As Boolean
        Friend ReadOnly Property IsClosed As Boolean
        Friend ReadOnly Property RetiredRoots As IReadOnlyList(Of String)
            Get
                Return _retiredRoots
            End Get
        End Property

        Friend ReadOnly Property FinalOwners As IReadOnlyList(Of String)
            Get
                Return _finalOwners
            End Get
        End Property

        ''' <summary>
        ''' Matches by exact normalised path. A child such as ".../Painting/Material" does not match
        ''' its parent ".../Painting".
        ''' </summary>
        Friend Function ContainsRetiredRoot(value As String) As Boolean
            Return Contains(RetiredRoots, value)
        End Function

        Friend Function ContainsFinalOwner(value As String) As Boolean
            Return Contains(FinalOwners, value)
        End Function

        ''' <summary>
        ''' The lookup value gets the same trim and backslash-to-slash treatment as the stored
        ''' entries, so "DRAVOLIOSystem\Visual\Shadow" matches. The comparison is case-sensitive, a
        ''' trailing slash makes a different path, and a null or blank value never matches.
        ''' </summary>
        Private Shared Function Contains(values As IReadOnlyList(Of String), value As String) As Boolean
            ' Nothing becomes an empty key, which returns False before the list is scanned.
            Dim key As String = NormalizePath(value)
            If key.Length = 0 Then
                Return False
            End If

            ' Linear scan with ordinal comparison. The lists hold about a dozen entries.
            For Each entry As String In values
                If String.Equals(entry, key, StringComparison.Ordinal) Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Returns an empty list for Nothing input. Otherwise it keeps the first occurrence of each
        ''' normalised path in input order and drops blanks. For example, {" A\B ", "A/B", ""}
        ''' becomes {"A/B"}. Duplicate checks are case-sensitive.
        ''' </summary>
        Private Shared Function NormalizeList(values As IEnumerable(Of String)) As List(Of String)
            Dim result As New List(Of String)

            If values Is Nothing Then
                Return result
            End If

            For Each value As String In values
                Dim key As String = NormalizePath(value)
                If key.Length > 0 AndAlso Not result.Contains(key) Then
                    result.Add(key)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Produces "DRAVOLIOSystem/SurfaceVisualSystem" for the coverage check. The result must
        ''' equal the entry the audit builds with its own helper.
        ''' </summary>
        Private Shared Function RetiredRoot(firstNamePart As String, secondNamePart As String) As String
            Return "DRAVOLIOSystem/" & firstNamePart & secondNamePart
        End Function

        ''' <summary>
        ''' Whitespace-only and Nothing values both give the fallback. For example, "  " returns the
        ''' default title.
        ''' </summary>
        Private Shared Function Normalize(value As String, fallback As String) As String
            Dim text As String = If(value, String.Empty).Trim()
            Return If(text.Length = 0, fallback, text)
        End Function

        ''' <summary>
        ''' Only trims and turns backslashes into forward slashes. Case, doubled slashes and
        ''' trailing slashes are left as they are.
        ''' </summary>
        Private Shared Function NormalizePath(value As String) As String
            Return If(value, String.Empty).Trim().Replace("\"c, "/"c)
        End Function

    End Class

End Namespace
