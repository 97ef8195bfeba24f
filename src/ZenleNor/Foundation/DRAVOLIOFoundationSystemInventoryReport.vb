' Aggregates inventory entries, three name lists, five no-change flags, a name, an id and a
' summary into one immutable report. The constructor copies its inputs into new lists, dropping
' Nothing entries and blank or repeated names. The readiness properties then build on each other:
' coverage checks the entry set, the evidence chain checks list sizes and per-entry readiness, and
' ReadyForFoundationHardeningStages combines both with the flags and the non-blank name and id.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

Namespace ZenleNor.Foundation
    ''' <summary>
    ''' Friend-only aggregate used to prove the Foundation cluster is closed
    ''' without changing runtime, visual, public API, wrapper, or parallel paths.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFoundationSystemInventoryReport
        ''' <summary>
        ''' Each field wraps a list that the constructor creates itself. Callers get a read-only
        ''' view, and later changes to the enumerables passed in do not reach the report.
        ''' </summary>
        Private ReadOnly _entries As IReadOnlyList(Of DRAVOLIOFoundationSystemInventoryEntry)
        Private ReadOnly _requiredGateNames As IReadOnlyList(Of String)
        Private ReadOnly _evidenceReportNames As IReadOnlyList(Of String)
        Private ReadOnly _ownershipContracts As IReadOnlyList(Of String)

        Friend Sub New(
            ByVal reportNameValue As String,
            ByVal reportIdValue As String,
            ByVal entriesValue As IEnumerable(Of DRAVOLIOFoundationSystemInventoryEntry),
            ByVal requiredGateNamesValue As IEnumerable(Of String),
            ByVal evidenceReportNamesValue As IEnumerable(Of String),
            ByVal ownershipContractsValue As IEnumerable(Of String),
            ByVal hasNoRuntimeBehaviorChangeValue As Boolean,
            ByVal hasNoVisualBehaviorChangeValue As Boolean,
            ByVal hasNoPublicApiChangeValue As Boolean,
            ByVal hasNoWrapperAdapterBridgePathValue As Boolean,
            ByVal hasNoParallelFoundationPathValue As Boolean,
            ByVal summaryValue As String
        )
            ' The order here does not matter because each value is computed independently. Either
            ' way, every member is set once and never changes afterwards.
            ReportName = NormalizeText(reportNameValue)
            ReportId = NormalizeText(reportIdValue)
            ' A Nothing enumerable gives an empty list, and Nothing items are skipped. Entries are
            ' kept in input order and are not de-duplicated here; duplicate system names are
            ' caught later by HasNoDuplicateSystems.
            _entries = New ReadOnlyCollection(Of DRAVOLIOFoundationSystemInventoryEntry)(NormalizeEntries(entriesValue))
            ' Names are trimmed, blanks are dropped and exact repeats are removed, keeping the
            ' first occurrence. The count checks in HasCompleteEvidenceChain therefore count
            ' distinct names.
            _requiredGateNames = New ReadOnlyCollection(Of String)(NormalizeList(requiredGateNamesValue))
            _evidenceReportNames = New ReadOnlyCollection(Of String)(NormalizeList(evidenceReportNamesValue))
            _ownershipContracts = New ReadOnlyCollection(Of String)(NormalizeList(ownershipContractsValue))
            HasNoRuntimeBehaviorChange = hasNoRuntimeBehaviorChangeValue
            HasNoVisualBehaviorChange = hasNoVisualBehaviorChangeValue
            HasNoPublicApiChange = hasNoPublicApiChangeValue
            HasNoWrapperAdapterBridgePath = hasNoWrapperAdapterBridgePathValue
            HasNoParallelFoundationPath = hasNoParallelFoundationPathValue
            Summary = NormalizeText(summaryValue)
        End Sub

        Friend ReadOnly Property ReportName As String

        Friend ReadOnly Property ReportId As String

        Friend ReadOnly Property HasNoRuntimeBehaviorChange As Boolean

        Friend ReadOnly Property HasNoVisualBehaviorChange As Boolean

        Friend ReadOnly Property HasNoPublicApiChange As Boolean

        Friend ReadOnly Property HasNoWrapperAdapterBridgePath As Boolean

        Friend ReadOnly Property HasNoParallelFoundationPath As Boolean

        Friend ReadOnly Property Summary As String

        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIOFoundationSystemInventoryEntry)
            Get
                Return _entries
            End Get
        End Property

        Friend ReadOnly Property RequiredGateNames As IReadOnlyList(Of String)
            Get
                Return _requiredGateNames
            End Get
        End Property

        Friend ReadOnly Property EvidenceReportNames As IReadOnlyList(Of String)
            Get
                Return _evidenceReportNames
            End Get
        End Property

        Friend ReadOnly Property OwnershipContracts As IReadOnlyList(Of String)
            Get
                Return _ownershipContracts
            End Get
        End Property

        Friend ReadOnly Property EntryCount As Integer
            Get
                Return _entries.Count
            End Get
        End Property

        ''' <summary>
        ''' Re-evaluates every entry's ReadyForInventoryClosure on each read. Nothing is cached.
        ''' </summary>
        Friend ReadOnly Property CompleteEntryCount As Integer
            Get
                Return _entries.Where(Function(entry) entry.ReadyForInventoryClosure).Count()
            End Get
        End Property

        ''' <summary>
        ''' Compares system names ignoring case. For example, entries named "Compatibility Matrix"
        ''' and "compatibility matrix" give a distinct count of 1 against an entry count of 2, so
        ''' this returns False.
        ''' </summary>
        Friend ReadOnly Property HasNoDuplicateSystems As Boolean
            Get
                Return _entries.Select(Function(entry) entry.SystemName).Distinct(StringComparer.OrdinalIgnoreCase).Count() = _entries.Count
            End Get
        End Property

        ''' <summary>
        ''' These six literals must match the system names built by the audit, ignoring case, or the
        ''' matching Has property returns False.
        ''' </summary>
        Friend ReadOnly Property HasPublicApiFinalLockdown As Boolean
            Get
                Return ContainsSystem("Public API Final Lockdown")
            End Get
        End Property

        Friend ReadOnly Property HasCompatibilityMatrix As Boolean
            Get
                Return ContainsSystem("Compatibility Matrix")
            End Get
        End Property

        Friend ReadOnly Property HasBaselinePerformanceBenchmarks As Boolean
            Get
                Return ContainsSystem("Baseline Performance Benchmarks")
            End Get
        End Property

        Friend ReadOnly Property HasDiagnosticsDashboardFoundation As Boolean
            Get
                Return ContainsSystem("Diagnostics Dashboard Foundation")
            End Get
        End Property

        Friend ReadOnly Property HasCommandActionSystemFoundation As Boolean
            Get
                Return ContainsSystem("Command / Action System Foundation")
            End Get
        End Property

        Friend ReadOnly Property HasDataBindingViewModelFoundation As Boolean
            Get
                Return ContainsSystem("Data Binding / ViewModel Binding Foundation")
            End Get
        End Property

        ''' <summary>
        ''' Exactly six entries, no case-insensitive duplicates and all six required names present
        ''' together mean the entry set is exactly these six systems and nothing else.
        ''' </summary>
        Friend ReadOnly Property HasCompleteFoundationSystemCoverage As Boolean
            Get
                Return EntryCount = 6 AndAlso
                    HasNoDuplicateSystems AndAlso
                    HasPublicApiFinalLockdown AndAlso
                    HasCompatibilityMatrix AndAlso
                    HasBaselinePerformanceBenchmarks AndAlso
                    HasDiagnosticsDashboardFoundation AndAlso
                    HasCommandActionSystemFoundation AndAlso
                    HasDataBindingViewModelFoundation
            End Get
        End Property

        ''' <summary>
        ''' Counts are taken after de-duplication. With zero entries, CompleteEntryCount =
        ''' EntryCount holds as 0 = 0, so an empty inventory is rejected only by the coverage check.
        ''' </summary>
        Friend ReadOnly Property HasCompleteEvidenceChain As Boolean
            Get
                Return RequiredGateNames.Count >= 6 AndAlso
                    EvidenceReportNames.Count >= 6 AndAlso
                    OwnershipContracts.Count >= 6 AndAlso
                    CompleteEntryCount = EntryCount
            End Get
        End Property

        ''' <summary>
        ''' Top-level readiness: every condition must hold. Name and id are checked first and
        ''' short-circuit the rest.
        ''' </summary>
        Friend ReadOnly Property ReadyForFoundationHardeningStages As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(ReportName) AndAlso
                    Not String.IsNullOrWhiteSpace(ReportId) AndAlso
                    HasCompleteFoundationSystemCoverage AndAlso
                    HasCompleteEvidenceChain AndAlso
                    HasNoRuntimeBehaviorChange AndAlso
                    HasNoVisualBehaviorChange AndAlso
                    HasNoPublicApiChange AndAlso
                    HasNoWrapperAdapterBridgePath AndAlso
                    HasNoParallelFoundationPath
            End Get
        End Property

        ''' <summary>
        ''' Uses ordinal, case-insensitive equality. SystemName is already trimmed by the entry, so
        ''' surrounding spaces in the stored name cannot cause a mismatch.
        ''' </summary>
        Private Function ContainsSystem(ByVal systemName As String) As Boolean
            Return _entries.Any(Function(entry) String.Equals(entry.SystemName, systemName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Copies non-Nothing entries into a new list. This is what lets the report's collections
        ''' stay independent of the caller's enumerable.
        ''' </summary>
        Private Shared Function NormalizeEntries(ByVal values As IEnumerable(Of DRAVOLIOFoundationSystemInventoryEntry)) As List(Of DRAVOLIOFoundationSystemInventoryEntry)
            Dim output As New List(Of DRAVOLIOFoundationSystemInventoryEntry)()

            If values Is Nothing Then
                Return output
            End If

            For Each item As DRAVOLIOFoundationSystemInventoryEntry In values
                If item IsNot Nothing Then
                    output.Add(item)
                End If
            Next

            Return output
        End Function

        ''' <summary>
        ''' List.Contains uses the default string equality, which is case-sensitive. As a result,
        ''' "README.md" and "readme.md" would both be kept, unlike the case-insensitive system-name
        ''' checks.
        ''' </summary>
        Private Shared Function NormalizeList(ByVal values As IEnumerable(Of String)) As List(Of String)
            Dim output As New List(Of String)()

            If values Is Nothing Then
                Return output
            End If

            For Each item As String In values
                Dim value As String = NormalizeText(item)
                If value.Length > 0 AndAlso Not output.Contains(value) Then
                    output.Add(value)
                End If
            Next

            Return output
        End Function

        ''' <summary>
        ''' Turns Nothing into an empty string and trims. NormalizeList relies on this to recognize
        ''' and drop blank names.
        ''' </summary>
        Private Shared Function NormalizeText(ByVal value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class
End Namespace
