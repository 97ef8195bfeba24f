Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq

Namespace ZenleNor.Foundation
    ''' <summary>
    ''' Immutable snapshot of audit counts, boundary entries, gate names and documentation names.
    ''' ReadyForDriftHardening combines every check into one answer.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFoundationDriftHardeningReport
        ''' <summary>
        ''' Each backing field wraps a new List built in the constructor, so later changes to the
        ''' caller's sequence do not reach the report; the entry objects themselves are the same
        ''' references that were passed in.
        ''' </summary>
        Private ReadOnly _entries As IReadOnlyList(Of DRAVOLIOFoundationDriftHardeningEntry)
        Private ReadOnly _requiredGateNames As IReadOnlyList(Of String)
        Private ReadOnly _activeDocumentationNames As IReadOnlyList(Of String)

        ''' <summary>
        ''' Each input sequence is enumerated once, here, so a lazily evaluated sequence is fully
        ''' consumed at construction. Counts are stored without range checks and matter only through
        ''' the exact-equality checks below.
        ''' </summary>
        Friend Sub New(
            reportName As String,
            reportId As String,
            publicTypeCount As Integer,
            publicMemberCount As Integer,
            catchBlockCount As Integer,
            bareCatchBlockCount As Integer,
            directBaseSwallowCount As Integer,
            categorizedHelperCallSiteCount As Integer,
            entries As IEnumerable(Of DRAVOLIOFoundationDriftHardeningEntry),
            requiredGateNames As IEnumerable(Of String),
            activeDocumentationNames As IEnumerable(Of String),
            hasNoPublicApiExpansion As Boolean,
            hasNoRuntimeBehaviorChange As Boolean,
            hasNoVisualBehaviorChange As Boolean,
            hasNoWrapperAdapterBridgePath As Boolean,
            hasNoParallelFoundationPath As Boolean,
            summary As String)
            ' Name and id are normalized so ReadyForDriftHardening can test them with Length; a
            ' whitespace-only id becomes empty and blocks readiness.
            Me.ReportName = Normalize(reportName)
            Me.ReportId = Normalize(reportId)
            Me.PublicTypeCount = publicTypeCount
            Me.PublicMemberCount = publicMemberCount
            Me.CatchBlockCount = catchBlockCount
            Me.BareCatchBlockCount = bareCatchBlockCount
            Me.DirectBaseSwallowCount = directBaseSwallowCount
            Me.CategorizedHelperCallSiteCount = categorizedHelperCallSiteCount
            ' Nothing entries are dropped here, so the stored list never holds Nothing.
            _entries = New ReadOnlyCollection(Of DRAVOLIOFoundationDriftHardeningEntry)(NormalizeEntries(entries))
            ' NormalizeList trims, drops blank names and removes exact repeats. For example, {"
            ' a.md", "a.md", "A.md", ""} becomes {"a.md", "A.md"}, because repeats compare
            ' case-sensitively.
            _requiredGateNames = New ReadOnlyCollection(Of String)(NormalizeList(requiredGateNames))
            ' Documentation names get the same trimming and case-sensitive de-duplication; "
            ' EXCEPTION_AUDIT.md " later satisfies the documentation check, but
            ' "exception_audit.md" does not.
            _activeDocumentationNames = New ReadOnlyCollection(Of String)(NormalizeList(activeDocumentationNames))
            ' The five no-change flags are stored as given, and each must be True for readiness.
            Me.HasNoPublicApiExpansion = hasNoPublicApiExpansion
            Me.HasNoRuntimeBehaviorChange = hasNoRuntimeBehaviorChange
            Me.HasNoVisualBehaviorChange = hasNoVisualBehaviorChange
            Me.HasNoWrapperAdapterBridgePath = hasNoWrapperAdapterBridgePath
            Me.HasNoParallelFoundationPath = hasNoParallelFoundationPath
            Me.Summary = Normalize(summary)
        End Sub

        Friend ReadOnly Property ReportName As String
        Friend ReadOnly Property ReportId As String
        Friend ReadOnly Property PublicTypeCount As Integer
        Friend ReadOnly Property PublicMemberCount As Integer
        Friend ReadOnly Property CatchBlockCount As Integer
        Friend ReadOnly Property BareCatchBlockCount As Integer
        Friend ReadOnly Property DirectBaseSwallowCount As Integer
        Friend ReadOnly Property CategorizedHelperCallSiteCount As Integer
        Friend ReadOnly Property HasNoPublicApiExpansion As Boolean
        Friend ReadOnly Property HasNoRuntimeBehaviorChange As Boolean
        Friend ReadOnly Property HasNoVisualBehaviorChange As Boolean
        Friend ReadOnly Property HasNoWrapperAdapterBridgePath As Boolean
        Friend ReadOnly Property HasNoParallelFoundationPath As Boolean
        Friend ReadOnly Property Summary As String
        ''' <summary>
        ''' Entries and the two name lists return the same read-only wrappers on every call, so
        ''' callers cannot add or remove items, though they can read the entry objects.
        ''' </summary>
        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIOFoundationDriftHardeningEntry)
            Get
                Return _entries
            End Get
        End Property

        Friend ReadOnly Property RequiredGateNames As IReadOnlyList(Of String)
            Get
                Return _requiredGateNames
            End Get
        End Property

        Friend ReadOnly Property ActiveDocumentationNames As IReadOnlyList(Of String)
            Get
                Return _activeDocumentationNames
            End Get
        End Property

        ''' <summary>
        ''' EntryCount is taken after Nothing entries are dropped; passing six entries and one
        ''' Nothing gives 6.
        ''' </summary>
        Friend ReadOnly Property EntryCount As Integer
            Get
                Return _entries.Count
            End Get
        End Property

        ''' <summary>
        ''' Each read re-evaluates every entry's readiness through LINQ; nothing is cached, so
        ''' ReadyForDriftHardening enumerates the entries again whenever it is read.
        ''' </summary>
        Friend ReadOnly Property ClosedEntryCount As Integer
            Get
                ' Counts entries whose own readiness is true, whatever their boundary name.
                Return _entries.Where(Function(entry) entry.ReadyForDriftHardening).Count()
            End Get
        End Property

        ''' <summary>
        ''' For example, 254 types and 2783 members give True, while 255 and 2783 give False.
        ''' </summary>
        Friend ReadOnly Property HasCanonicalPublicApiCounts As Boolean
            Get
                ' These are exact matches against fixed counts. Any change to the public surface
                ' makes this false until both numbers are updated together.
                Return PublicTypeCount = 254 AndAlso PublicMemberCount = 2783
            End Get
        End Property

        ''' <summary>
        ''' For example, counts 487, 0, 0 and 419 pass; 487, 1, 0 and 419 fail because a single bare
        ''' catch no longer matches zero.
        ''' </summary>
        Friend ReadOnly Property HasSynchronizedExceptionAuditCounts As Boolean
            Get
                ' All four counters must match at once; one changed counter fails the whole check.
                Return CatchBlockCount = DRAVOLIOFoundationDriftHardeningAudit.OfficialCatchBlockCount AndAlso
                       BareCatchBlockCount = DRAVOLIOFoundationDriftHardeningAudit.OfficialBareCatchBlockCount AndAlso
                       DirectBaseSwallowCount = DRAVOLIOFoundationDriftHardeningAudit.OfficialDirectBaseSwallowCount AndAlso
                       CategorizedHelperCallSiteCount = DRAVOLIOFoundationDriftHardeningAudit.OfficialCategorizedHelperCallSiteCount
            End Get
        End Property

        Friend ReadOnly Property HasNoDuplicateBoundaries As Boolean
            Get
                ' Entry keys compare ignoring case, so two keys differing only in letter case
                ' count as duplicates.
                Dim keys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each entry In _entries
                    If entry Is Nothing Then Return False
                    ' HashSet.Add returns False when the key is already present, so the loop stops
                    ' at the first repeat; with keys "AB" and "ab" the second Add fails.
                    If Not keys.Add(entry.Key) Then Return False
                Next

                ' An empty entry list reaches here and counts as duplicate-free; EntryCount >= 6
                ' is what rejects it in readiness.
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The six boundary properties are independent: each needs a ready entry with its own name,
        ''' so one ready entry cannot satisfy two of them.
        ''' </summary>
        Friend ReadOnly Property HasPublicApiCanonicalBoundary As Boolean
            Get
                Return ContainsBoundary("Public API canonical counts")
            End Get
        End Property

        Friend ReadOnly Property HasPublicMemberCanonicalBoundary As Boolean
            Get
                Return ContainsBoundary("Public member canonical counts")
            End Get
        End Property

        Friend ReadOnly Property HasExceptionAuditBoundary As Boolean
            Get
                Return ContainsBoundary("Exception audit counters")
            End Get
        End Property

        Friend ReadOnly Property HasActiveDocumentationBoundary As Boolean
            Get
                Return ContainsBoundary("Active documentation synchronization")
            End Get
        End Property

        Friend ReadOnly Property HasGateChainBoundary As Boolean
            Get
                Return ContainsBoundary("Commercial source harness CI gate chain")
            End Get
        End Property

        Friend ReadOnly Property HasHistoricalDocumentationBoundary As Boolean
            Get
                Return ContainsBoundary("Historical documentation isolation")
            End Get
        End Property

        Friend ReadOnly Property HasRequiredDocumentationSet As Boolean
            Get
                ' These lookups use default string equality, so a name must match exactly after
                ' trimming. This differs from boundary lookups, which ignore case.
                Return _activeDocumentationNames.Contains("DRAVOLIO_PUBLIC_API_CANONICAL_SURFACE.md") AndAlso
                       _activeDocumentationNames.Contains("DRAVOLIO_PUBLIC_MEMBER_CANONICAL_SURFACE.md") AndAlso
                       _activeDocumentationNames.Contains("DRAVOLIO_PUBLIC_API_MANIFEST.md") AndAlso
                       _activeDocumentationNames.Contains("EXCEPTION_AUDIT.md") AndAlso
                       _activeDocumentationNames.Contains("FoundationPublicApiExceptionDocumentationDriftHardening.md")
            End Get
        End Property

        ''' <summary>
        ''' For example, seven ready entries including all six names, matching counts and the three
        ''' gate paths give True; if the seventh entry is not ready, ClosedEntryCount is 6 against
        ''' EntryCount 7 and the result is False. AndAlso stops at the first false term, so later
        ''' properties are not evaluated.
        ''' </summary>
        Friend ReadOnly Property ReadyForDriftHardening As Boolean
            Get
                ' Every condition must hold. EntryCount >= 6 rejects an empty or short list, and
                ' ClosedEntryCount = EntryCount then requires every entry to be ready, not just
                ' the six named boundaries.
                Return ReportName.Length > 0 AndAlso
                       ReportId.Length > 0 AndAlso
                       EntryCount >= 6 AndAlso
                       ClosedEntryCount = EntryCount AndAlso
                       HasNoDuplicateBoundaries AndAlso
                       HasCanonicalPublicApiCounts AndAlso
                       HasSynchronizedExceptionAuditCounts AndAlso
                       HasPublicApiCanonicalBoundary AndAlso
                       HasPublicMemberCanonicalBoundary AndAlso
                       HasExceptionAuditBoundary AndAlso
                       HasActiveDocumentationBoundary AndAlso
                       HasGateChainBoundary AndAlso
                       HasHistoricalDocumentationBoundary AndAlso
                       HasRequiredDocumentationSet AndAlso
                       _requiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") AndAlso
                       _requiredGateNames.Contains("eng/tests/Run-ZenleNorTestSuite.ps1") AndAlso
                       _requiredGateNames.Contains("eng/tests/Run-ZenleNorSdkHarness.ps1") AndAlso
                       HasNoPublicApiExpansion AndAlso
                       HasNoRuntimeBehaviorChange AndAlso
                       HasNoVisualBehaviorChange AndAlso
                       HasNoWrapperAdapterBridgePath AndAlso
                       HasNoParallelFoundationPath
            End Get
        End Property

        ''' <summary>
        ''' The argument is trimmed before comparing, while each entry's BoundaryName is used as the
        ''' entry exposes it. Any stops at the first match, so if two entries share a name, one
        ''' ready entry is enough.
        ''' </summary>
        Private Function ContainsBoundary(boundaryName As String) As Boolean
            Dim normalizedBoundaryName = Normalize(boundaryName)
            ' Boundary names match ignoring case. The matching entry must also be ready, so a
            ' present but unready entry counts the same as a missing one.
            Return _entries.Any(Function(entry) String.Equals(entry.BoundaryName, normalizedBoundaryName, StringComparison.OrdinalIgnoreCase) AndAlso
                                                  entry.ReadyForDriftHardening)
        End Function

        ''' <summary>
        ''' Keeps the caller's order and any repeated entries; repeats are left for
        ''' HasNoDuplicateBoundaries to reject.
        ''' </summary>
        Private Shared Function NormalizeEntries(values As IEnumerable(Of DRAVOLIOFoundationDriftHardeningEntry)) As List(Of DRAVOLIOFoundationDriftHardeningEntry)
            Dim normalized As New List(Of DRAVOLIOFoundationDriftHardeningEntry)()
            ' A Nothing sequence yields an empty list instead of throwing.
            If values Is Nothing Then Return normalized

            For Each value In values
                If value IsNot Nothing Then
                    normalized.Add(value)
                End If
            Next

            Return normalized
        End Function

        ''' <summary>
        ''' The first occurrence of each name is kept and input order is preserved; each candidate
        ''' is checked with List.Contains, a linear scan using default case-sensitive equality.
        ''' </summary>
        Private Shared Function NormalizeList(values As IEnumerable(Of String)) As List(Of String)
            Dim normalized As New List(Of String)()
            ' A Nothing sequence gives an empty list, so a report built with no gate names fails
            ' the three gate lookups in readiness.
            If values Is Nothing Then Return normalized

            For Each value In values
                ' Trimming happens before the blank and repeat tests, so "a.md" and " a.md "
                ' collapse to one item.
                Dim item = Normalize(value)
                If item.Length > 0 AndAlso Not normalized.Contains(item) Then
                    normalized.Add(item)
                End If
            Next

            Return normalized
        End Function

        ''' <summary>
        ''' String.Trim removes white space from both ends only; inner spaces and letter case are
        ''' left untouched.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            ' Nothing becomes an empty string, so the Length checks on names never throw.
            Return If(value, String.Empty).Trim()
        End Function
    End Class
End Namespace
