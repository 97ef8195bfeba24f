' Models a readiness checklist for a set of recent business UI systems. Each entry records one
' system's status and flags, and the report combines the entries with lists of required gate and
' evidence names into one overall answer. Both classes trim string inputs and turn Nothing into an
' empty string when they are built, so every later check sees normalized text. An entry rolls its
' flags up through HasIdentity and HasCompleteArchitectureProfileSweep into
' ReadyForIntegrationClosure. The report counts those results, checks for duplicate keys and for
' required names, and joins everything in ReadyForNewUiControlStages, recomputing it on each read.
Imports System.Collections.ObjectModel

Namespace ZenleNor.Foundation

    ''' <summary>
    ''' One system's record in the report, with identifying strings, a status and flags. It is
    ''' immutable once built, and its derived properties read only its own stored values.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORecentBusinessUiIntegrationEntry

        Friend Sub New(systemNameValue As String,
                       ownerSystemValue As String,
                       componentTypeNameValue As String,
                       requiredGateNameValue As String,
                       evidenceReportNameValue As String,
                       statusValue As DRAVOLIORecentBusinessUiIntegrationStatus,
                       hasOwnerSystemReadinessValue As Boolean,
                       hasArchitectureDescriptorValue As Boolean,
                       hasSurfaceFamilyMappingValue As Boolean,
                       hasRadiusProfileValue As Boolean,
                       hasShadowProfileValue As Boolean,
                       hasInteractionProfileValue As Boolean,
                       hasResolvedRuntimeContractValue As Boolean,
                       hasCommercialGateProtectionValue As Boolean,
                       hasSourceSuiteProtectionValue As Boolean,
                       hasSdkHarnessProtectionValue As Boolean,
                       hasCiProtectionValue As Boolean,
                       hasNoParallelPathValue As Boolean,
                       summaryValue As String)

            ' Strings go through Normalize, so Nothing becomes an empty string and padding is
            ' removed. The checks in HasIdentity and the report's name matching then compare
            ' trimmed text.
            SystemName = Normalize(systemNameValue)
            OwnerSystem = Normalize(ownerSystemValue)
            ComponentTypeName = Normalize(componentTypeNameValue)
            RequiredGateName = Normalize(requiredGateNameValue)
            EvidenceReportName = Normalize(evidenceReportNameValue)
            ' Status and the Boolean flags are stored exactly as passed. No flag implies another,
            ' so each must be set on its own to satisfy ReadyForIntegrationClosure.
            Status = statusValue
            HasOwnerSystemReadiness = hasOwnerSystemReadinessValue
            HasArchitectureDescriptor = hasArchitectureDescriptorValue
            HasSurfaceFamilyMapping = hasSurfaceFamilyMappingValue
            HasRadiusProfile = hasRadiusProfileValue
            HasShadowProfile = hasShadowProfileValue
            HasInteractionProfile = hasInteractionProfileValue
            HasResolvedRuntimeContract = hasResolvedRuntimeContractValue
            HasCommercialGateProtection = hasCommercialGateProtectionValue
            HasSourceSuiteProtection = hasSourceSuiteProtectionValue
            HasSdkHarnessProtection = hasSdkHarnessProtectionValue
            HasCiProtection = hasCiProtectionValue
            HasNoParallelPath = hasNoParallelPathValue
            Summary = Normalize(summaryValue)
        End Sub

        Friend ReadOnly Property SystemName As String

        Friend ReadOnly Property OwnerSystem As String

        Friend ReadOnly Property ComponentTypeName As String

        Friend ReadOnly Property RequiredGateName As String

        Friend ReadOnly Property EvidenceReportName As String

        Friend ReadOnly Property Status As DRAVOLIORecentBusinessUiIntegrationStatus

        Friend ReadOnly Property HasOwnerSystemReadiness As Boolean

        Friend ReadOnly Property HasArchitectureDescriptor As Boolean

        Friend ReadOnly Property HasSurfaceFamilyMapping As Boolean

        Friend ReadOnly Property HasRadiusProfile As Boolean

        Friend ReadOnly Property HasShadowProfile As Boolean

        Friend ReadOnly Property HasInteractionProfile As Boolean

        Friend ReadOnly Property HasResolvedRuntimeContract As Boolean

        Friend ReadOnly Property HasCommercialGateProtection As Boolean

        Friend ReadOnly Property HasSourceSuiteProtection As Boolean

        Friend ReadOnly Property HasSdkHarnessProtection As Boolean

        Friend ReadOnly Property HasCiProtection As Boolean

        Friend ReadOnly Property HasNoParallelPath As Boolean

        Friend ReadOnly Property Summary As String

        ''' <summary>
        ''' Duplicate detection uses this key. The same system under two owners gives two keys, e.g.
        ''' "DRAVOLIOChart Control::A" and "DRAVOLIOChart Control::B", so both entries pass.
        ''' </summary>
        Friend ReadOnly Property Key As String
            Get
                Return SystemName & "::" & OwnerSystem
            End Get
        End Property

        ''' <summary>
        ''' True only when all five strings here are non-blank after trimming. ComponentTypeName is
        ''' not checked, so an entry with an empty component type can still have identity.
        ''' </summary>
        Friend ReadOnly Property HasIdentity As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(SystemName) AndAlso
                       Not String.IsNullOrWhiteSpace(OwnerSystem) AndAlso
                       Not String.IsNullOrWhiteSpace(RequiredGateName) AndAlso
                       Not String.IsNullOrWhiteSpace(EvidenceReportName) AndAlso
                       Not String.IsNullOrWhiteSpace(Summary)
            End Get
        End Property

        ''' <summary>
        ''' Requires all six architecture and profile flags. A single False, such as
        ''' HasShadowProfile, makes this False and removes the entry from the report's
        ''' ArchitectureProfileCoveredEntryCount.
        ''' </summary>
        Friend ReadOnly Property HasCompleteArchitectureProfileSweep As Boolean
            Get
                Return HasArchitectureDescriptor AndAlso
                       HasSurfaceFamilyMapping AndAlso
                       HasRadiusProfile AndAlso
                       HasShadowProfile AndAlso
                       HasInteractionProfile AndAlso
                       HasResolvedRuntimeContract
            End Get
        End Property

        ''' <summary>
        ''' The per-entry closure test needs identity, a Closed status, owner readiness, the full
        ''' profile sweep, all four protection flags and HasNoParallelPath. An entry with every flag
        ''' True but a status other than Closed still returns False.
        ''' </summary>
        Friend ReadOnly Property ReadyForIntegrationClosure As Boolean
            Get
                Return HasIdentity AndAlso
                       Status = DRAVOLIORecentBusinessUiIntegrationStatus.Closed AndAlso
                       HasOwnerSystemReadiness AndAlso
                       HasCompleteArchitectureProfileSweep AndAlso
                       HasCommercialGateProtection AndAlso
                       HasSourceSuiteProtection AndAlso
                       HasSdkHarnessProtection AndAlso
                       HasCiProtection AndAlso
                       HasNoParallelPath
            End Get
        End Property

        ''' <summary>
        ''' Gives Nothing as an empty string and anything else trimmed. For example, " Chart "
        ''' becomes "Chart" and "   " becomes "", which IsNullOrWhiteSpace then treats as blank.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            If value Is Nothing Then Return String.Empty
            Return value.Trim()
        End Function

    End Class

    ''' <summary>
    ''' Aggregates entries and required-name lists into the ReadyForNewUiControlStages result. Every
    ''' count and check is recomputed from the stored lists on each property read.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORecentBusinessUiIntegrationReport

        ''' <summary>
        ''' The three lists are filled once in the constructor and exposed read-only, so the
        ''' report's contents cannot change after it is built.
        ''' </summary>
        Private ReadOnly _entries As IReadOnlyList(Of DRAVOLIORecentBusinessUiIntegrationEntry)
        Private ReadOnly _requiredGateNames As IReadOnlyList(Of String)
        Private ReadOnly _requiredEvidenceReportNames As IReadOnlyList(Of String)

        Friend Sub New(reportNameValue As String,
                       reportIdValue As String,
                       entryValues As IEnumerable(Of DRAVOLIORecentBusinessUiIntegrationEntry),
                       requiredGateNameValues As IEnumerable(Of String),
                       requiredEvidenceReportNameValues As IEnumerable(Of String),
                       architectureValidatorCleanValue As Boolean,
                       foundationCommercialClosureReadyValue As Boolean,
                       hasNoPublicApiExpansionValue As Boolean,
                       hasNoRuntimeBehaviorChangeValue As Boolean,
                       hasNoVisualBehaviorChangeValue As Boolean,
                       hasNoWrapperAdapterBridgePathValue As Boolean,
                       hasNoParallelBusinessUiPathValue As Boolean,
                       summaryValue As String)

            ReportName = Normalize(reportNameValue)
            ReportId = Normalize(reportIdValue)
            ' NormalizeEntries copies the input into a new list without Nothing items. Changes the
            ' caller later makes to its own sequence therefore do not reach the report, and a
            ' Nothing argument gives an empty report.
            _entries = New ReadOnlyCollection(Of DRAVOLIORecentBusinessUiIntegrationEntry)(NormalizeEntries(entryValues))
            ' Names are trimmed and blank ones dropped. A padded name like "
            ' eng/tests/Run-ZenleNorSdkHarness.ps1 " still matches in HasRequiredGateChain.
            _requiredGateNames = New ReadOnlyCollection(Of String)(NormalizeList(requiredGateNameValues))
            ' Evidence names get the same trimming and blank-dropping as gate names. Matching in
            ' HasRequiredEvidenceReports is still exact and case-sensitive after trimming.
            _requiredEvidenceReportNames = New ReadOnlyCollection(Of String)(NormalizeList(requiredEvidenceReportNameValues))
            ArchitectureValidatorClean = architectureValidatorCleanValue
            FoundationCommercialClosureReady = foundationCommercialClosureReadyValue
            HasNoPublicApiExpansion = hasNoPublicApiExpansionValue
            HasNoRuntimeBehaviorChange = hasNoRuntimeBehaviorChangeValue
            HasNoVisualBehaviorChange = hasNoVisualBehaviorChangeValue
            HasNoWrapperAdapterBridgePath = hasNoWrapperAdapterBridgePathValue
            HasNoParallelBusinessUiPath = hasNoParallelBusinessUiPathValue
            Summary = Normalize(summaryValue)
        End Sub

        Friend ReadOnly Property ReportName As String

        Friend ReadOnly Property ReportId As String

        Friend ReadOnly Property ArchitectureValidatorClean As Boolean

        Friend ReadOnly Property FoundationCommercialClosureReady As Boolean

        Friend ReadOnly Property HasNoPublicApiExpansion As Boolean

        Friend ReadOnly Property HasNoRuntimeBehaviorChange As Boolean

        Friend ReadOnly Property HasNoVisualBehaviorChange As Boolean

        Friend ReadOnly Property HasNoWrapperAdapterBridgePath As Boolean

        Friend ReadOnly Property HasNoParallelBusinessUiPath As Boolean

        Friend ReadOnly Property Summary As String

        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIORecentBusinessUiIntegrationEntry)
            Get
                Return _entries
            End Get
        End Property

        Friend ReadOnly Property RequiredGateNames As IReadOnlyList(Of String)
            Get
                Return _requiredGateNames
            End Get
        End Property

        Friend ReadOnly Property RequiredEvidenceReportNames As IReadOnlyList(Of String)
            Get
                Return _requiredEvidenceReportNames
            End Get
        End Property

        ''' <summary>
        ''' Counts the entries kept after Nothing items were removed, not the number originally
        ''' passed in.
        ''' </summary>
        Friend ReadOnly Property EntryCount As Integer
            Get
                Return _entries.Count
            End Get
        End Property

        ''' <summary>
        ''' Counts entries whose ReadyForIntegrationClosure is True. ReadyForNewUiControlStages
        ''' compares this with EntryCount, so one unclosed entry out of ten gives 9 versus 10 and
        ''' fails.
        ''' </summary>
        Friend ReadOnly Property ClosedEntryCount As Integer
            Get
                Return _entries.Where(Function(entry) entry IsNot Nothing AndAlso entry.ReadyForIntegrationClosure).Count()
            End Get
        End Property

        ''' <summary>
        ''' Counts entries with the complete profile sweep. An entry can add to this count while
        ''' failing closure, for example when it is not yet Closed.
        ''' </summary>
        Friend ReadOnly Property ArchitectureProfileCoveredEntryCount As Integer
            Get
                Return _entries.Where(Function(entry) entry IsNot Nothing AndAlso entry.HasCompleteArchitectureProfileSweep).Count()
            End Get
        End Property

        ''' <summary>
        ''' Keys compare case-insensitively. "DRAVOLIOChart Control::A" and "dravoliochart
        ''' control::a" count as duplicates, and the check stops at the first repeat.
        ''' </summary>
        Friend ReadOnly Property HasNoDuplicateSystems As Boolean
            Get
                Dim keys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each entry As DRAVOLIORecentBusinessUiIntegrationEntry In _entries
                    If entry Is Nothing Then Return False
                    ' HashSet.Add returns False when an equal key is already present under the
                    ' ignore-case comparer, which ends the scan at the first repeat.
                    If Not keys.Add(entry.Key) Then Return False
                Next
                Return True
            End Get
        End Property

        Friend ReadOnly Property HasCompleteRecentSystemCoverage As Boolean
            Get
                ' Each of these nine names must appear as the SystemName of at least one entry,
                ' ignoring case. Owner is not considered, and extra systems beyond these nine are
                ' allowed.
                Return ContainsSystem("Foundation Systems Final Commercial Closure") AndAlso
                       ContainsSystem("Command / Binding / Form Validation integration") AndAlso
                       ContainsSystem("Plugin / Module owner-route integration") AndAlso
                       ContainsSystem("Advanced DataGrid commercial runtime closure") AndAlso
                       ContainsSystem("Chart / Visualization foundation") AndAlso
                       ContainsSystem("DRAVOLIOChart Control") AndAlso
                       ContainsSystem("Report / Print System Foundation") AndAlso
                       ContainsSystem("DRAVOLIOPropertyGrid Control") AndAlso
                       ContainsSystem("DRAVOLIOSearchBox Advanced")
            End Get
        End Property

        Friend ReadOnly Property HasRequiredGateChain As Boolean
            Get
                ' Names are matched with List.Contains, which is exact and case-sensitive, so
                ' "Tools/quality/Run-ZenleNorQuality.ps1" would not match. The quality, test suite
                ' and SDK harness script names must all be present.
                Return RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") AndAlso
                       RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") AndAlso
                       RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") AndAlso
                       RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") AndAlso
                       RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") AndAlso
                       RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") AndAlso
                       RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") AndAlso
                       RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") AndAlso
                       RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") AndAlso
                       RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") AndAlso
                       RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") AndAlso
                       RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") AndAlso
                       RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") AndAlso
                       RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") AndAlso
                       RequiredGateNames.Contains("eng/tests/Run-ZenleNorTestSuite.ps1") AndAlso
                       RequiredGateNames.Contains("eng/tests/Run-ZenleNorSdkHarness.ps1")
            End Get
        End Property

        Friend ReadOnly Property HasRequiredEvidenceReports As Boolean
            Get
                ' Every one of these eleven evidence file names must appear exactly, with matching
                ' case, in the trimmed evidence list. Extra names in the list do not affect the
                ' result.
                Return RequiredEvidenceReportNames.Contains("DRAVOLIO_FOUNDATION_SYSTEMS_FINAL_COMMERCIAL_CLOSURE_2026_06_21.md") AndAlso
                       RequiredEvidenceReportNames.Contains("DRAVOLIO_FORM_VALIDATION_SYSTEM_FOUNDATION_2026_06_21.md") AndAlso
                       RequiredEvidenceReportNames.Contains("DRAVOLIO_PLUGIN_MODULE_SYSTEM_FOUNDATION_2026_06_21.md") AndAlso
                       RequiredEvidenceReportNames.Contains("DRAVOLIO_ADVANCED_DATAGRID_FOUNDATION_2026_06_21.md") AndAlso
                       RequiredEvidenceReportNames.Contains("DRAVOLIO_DATAGRID_COMMERCIAL_RUNTIME_CLOSURE_2026_06_21.md") AndAlso
                       RequiredEvidenceReportNames.Contains("DRAVOLIO_CHART_VISUALIZATION_SYSTEM_FOUNDATION_2026_06_21.md") AndAlso
                       RequiredEvidenceReportNames.Contains("DRAVOLIO_CHART_CONTROL_2026_06_21.md") AndAlso
                       RequiredEvidenceReportNames.Contains("DRAVOLIO_REPORT_PRINT_SYSTEM_FOUNDATION_2026_06_21.md") AndAlso
                       RequiredEvidenceReportNames.Contains("DRAVOLIO_PROPERTY_GRID_CONTROL_2026_06_21.md") AndAlso
                       RequiredEvidenceReportNames.Contains("DRAVOLIO_SEARCHBOX_ADVANCED_2026_06_21.md") AndAlso
                       RequiredEvidenceReportNames.Contains("DRAVOLIO_RECENT_BUSINESS_UI_SYSTEMS_INTEGRATION_CLOSURE_2026_06_21.md")
            End Get
        End Property

        Friend ReadOnly Property ReadyForNewUiControlStages As Boolean
            Get
                ' The overall answer needs a non-blank name and id, at least nine entries, every
                ' entry closed and profile-covered, no duplicate keys, the named systems, gates
                ' and evidence files, and all seven report flags True. With nine unique closed
                ' entries and one flag False, the result is still False.
                Return Not String.IsNullOrWhiteSpace(ReportName) AndAlso
                       Not String.IsNullOrWhiteSpace(ReportId) AndAlso
                       EntryCount >= 9 AndAlso
                       ClosedEntryCount = EntryCount AndAlso
                       ArchitectureProfileCoveredEntryCount = EntryCount AndAlso
                       HasNoDuplicateSystems AndAlso
                       HasCompleteRecentSystemCoverage AndAlso
                       HasRequiredGateChain AndAlso
                       HasRequiredEvidenceReports AndAlso
                       ArchitectureValidatorClean AndAlso
                       FoundationCommercialClosureReady AndAlso
                       HasNoPublicApiExpansion AndAlso
                       HasNoRuntimeBehaviorChange AndAlso
                       HasNoVisualBehaviorChange AndAlso
                       HasNoWrapperAdapterBridgePath AndAlso
                       HasNoParallelBusinessUiPath
            End Get
        End Property

        Private Function ContainsSystem(systemName As String) As Boolean
            ' Compares the trimmed SystemName ignoring case, so "dravoliochart control" satisfies
            ' a search for "DRAVOLIOChart Control". The Nothing check guards the lambda even
            ' though the stored list holds no Nothing entries.
            Return _entries.Any(Function(entry) entry IsNot Nothing AndAlso String.Equals(entry.SystemName, systemName, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Shared Function NormalizeEntries(entryValues As IEnumerable(Of DRAVOLIORecentBusinessUiIntegrationEntry)) As List(Of DRAVOLIORecentBusinessUiIntegrationEntry)
            Dim result As New List(Of DRAVOLIORecentBusinessUiIntegrationEntry)()
            ' A Nothing sequence gives an empty list rather than an exception. The report then has
            ' EntryCount 0 and fails the minimum of nine.
            If entryValues Is Nothing Then Return result

            ' Order is kept and duplicate entries are not removed here. Duplicates are left for
            ' HasNoDuplicateSystems to detect.
            For Each entry As DRAVOLIORecentBusinessUiIntegrationEntry In entryValues
                If entry IsNot Nothing Then result.Add(entry)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Trims each name and drops Nothing or blank ones. The input {" a ", "", Nothing} gives
        ''' {"a"}, and a Nothing sequence gives an empty list.
        ''' </summary>
        Private Shared Function NormalizeList(values As IEnumerable(Of String)) As List(Of String)
            Dim result As New List(Of String)()
            If values Is Nothing Then Return result

            For Each value As String In values
                Dim normalized As String = Normalize(value)
                ' Duplicate names are kept, which does not matter because the checks only ask
                ' whether a name is present.
                If Not String.IsNullOrWhiteSpace(normalized) Then result.Add(normalized)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Behaves the same as the entry class's Normalize: Nothing becomes an empty string and
        ''' other values are trimmed.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            If value Is Nothing Then Return String.Empty
            Return value.Trim()
        End Function

    End Class

End Namespace
