Imports System
Imports System.Collections.Generic

Namespace ZenleNor.Foundation
    ''' <summary>
    ''' Shared factory only; the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFoundationDriftHardeningAudit
        ''' <summary>
        ''' The report's readiness check needs the name and id only to be non-blank after trimming;
        ''' their exact text is not compared, so changing either leaves readiness unaffected.
        ''' </summary>
        Friend Const OfficialReportName As String = "ZenleNor Foundation Public API / Exception / Documentation Drift Hardening"
        Friend Const OfficialReportId As String = "DRAVOLIO-FOUNDATION-PUBLIC-API-EXCEPTION-DOCUMENTATION-DRIFT-HARDENING-2026-06-21"
        ''' <summary>
        ''' The report's HasCanonicalPublicApiCounts compares against the literals 254 and 2783
        ''' rather than these two constants, so changing a count here alone makes the report built
        ''' by BuildCurrent fail that check; the literal in the report must change with it.
        ''' </summary>
        Friend Const OfficialPublicTypeCount As Integer = 254
        Friend Const OfficialPublicMemberCount As Integer = 2783
        ''' <summary>
        ''' The report's exception-count check compares its four counters with these constants.
        ''' </summary>
        Friend Const OfficialCatchBlockCount As Integer = 487
        ''' <summary>
        ''' BuildCurrent passes these same constants into the report, which compares them back
        ''' against themselves, so its exception-count check always holds for the current report; it
        ''' can only fail for a report constructed with other counts.
        ''' </summary>
        Friend Const OfficialBareCatchBlockCount As Integer = 0
        ''' <summary>
        ''' Because the swallow count must equal zero, a report carrying even one direct base
        ''' swallow fails the exception-count check.
        ''' </summary>
        Friend Const OfficialDirectBaseSwallowCount As Integer = 0
        ''' <summary>
        ''' The helper call-site count must equal the report's value exactly; there is no tolerance
        ''' or range.
        ''' </summary>
        Friend Const OfficialCategorizedHelperCallSiteCount As Integer = 419

        ''' <summary>
        ''' With only a private constructor and Shared members, callers reach this class solely
        ''' through BuildCurrent.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds the report from the constants and fixed lists above, with all five no-change
        ''' flags set to True.
        ''' </summary>
        Friend Shared Function BuildCurrent() As DRAVOLIOFoundationDriftHardeningReport
            ' Each call builds fresh lists and a new report, so nothing is cached between calls.
            ' The report then normalizes the inputs: six entries, nine gate strings reduced to
            ' three and eight documentation names; whether it is ready still depends on each
            ' entry's own readiness for the flags Closed supplies.
            Return New DRAVOLIOFoundationDriftHardeningReport(
                OfficialReportName,
                OfficialReportId,
                OfficialPublicTypeCount,
                OfficialPublicMemberCount,
                OfficialCatchBlockCount,
                OfficialBareCatchBlockCount,
                OfficialDirectBaseSwallowCount,
                OfficialCategorizedHelperCallSiteCount,
                CreateEntries(),
                CreateRequiredGates(),
                CreateActiveDocumentationNames(),
                hasNoPublicApiExpansion:=True,
                hasNoRuntimeBehaviorChange:=True,
                hasNoVisualBehaviorChange:=True,
                hasNoWrapperAdapterBridgePath:=True,
                hasNoParallelFoundationPath:=True,
                summary:="Stage 7 freezes the active public API counts, exception audit counters, and active documentation " &
                         "chain so later foundation stages cannot drift silently while historical reports remain historical " &
                         "evidence only.")
        End Function

        ''' <summary>
        ''' The six boundary names must match, ignoring case, the names the report looks up in its
        ''' boundary properties. Renaming one makes its check false. Six entries also meet the
        ''' report's minimum of six.
        ''' </summary>
        Private Shared Function CreateEntries() As IEnumerable(Of DRAVOLIOFoundationDriftHardeningEntry)
            ' All six entries name the same quality script as their gate. The evidence-contract
            ' texts restate counts such as 254 and 487, but nothing in the report compares those
            ' strings with the constants, so they can drift without failing a check.
            Return New List(Of DRAVOLIOFoundationDriftHardeningEntry) From {
                Closed("Public API canonical counts",
                       "Public API lockdown gates",
                       "DRAVOLIO_PUBLIC_API_CANONICAL_SURFACE.md",
                       "Canonical public type count 254",
                       "tools/quality/Run-ZenleNorQuality.ps1",
                       hasExceptionAuditSync:=True,
                       hasHistoricalDocsIsolated:=True,
                       summary:="The active public type surface stays reviewed at 254 and later Friend-only foundation " &
                                "hardening must not add public declarations."),
                Closed("Public member canonical counts",
                       "Public API lockdown gates",
                       "DRAVOLIO_PUBLIC_MEMBER_CANONICAL_SURFACE.md",
                       "Canonical public member count 2783",
                       "tools/quality/Run-ZenleNorQuality.ps1",
                       hasExceptionAuditSync:=True,
                       hasHistoricalDocsIsolated:=True,
                       summary:="The active public member surface stays reviewed at 2783 while internal drift-hardening " &
                                "evidence remains Friend-only."),
                Closed("Exception audit counters",
                       "Exception boundary discipline",
                       "DRAVOLIOSystem/EXCEPTION_AUDIT.md",
                       "Catch 487 / bare 0 / direct base swallow 0 / helper 419",
                       "tools/quality/Run-ZenleNorQuality.ps1",
                       hasExceptionAuditSync:=True,
                       hasHistoricalDocsIsolated:=True,
                       summary:="The active exception audit remains synchronized with the current DRAVOLIOSystem source counters " &
                                "and does not relax the swallow-helper policy."),
                Closed("Active documentation synchronization",
                       "FoundationSystem governance",
                       "FoundationPublicApiExceptionDocumentationDriftHardening.md",
                       "Active documentation set names and current counts",
                       "tools/quality/Run-ZenleNorQuality.ps1",
                       hasExceptionAuditSync:=True,
                       hasHistoricalDocsIsolated:=True,
                       summary:="Active docs name the same canonical counts and exception counters instead of relying on " &
                                "stale historical reports."),
                Closed("Commercial source harness CI gate chain",
                       "FoundationSystem governance",
                       "Commercial gate / source suite / SDK harness / CI workflow",
                       "Stage 7 gate chain evidence",
                       "tools/quality/Run-ZenleNorQuality.ps1",
                       hasExceptionAuditSync:=True,
                       hasHistoricalDocsIsolated:=True,
                       summary:="Commercial, source-contract, SDK harness, and CI checks protect the drift-hardening " &
                                "manifest without adding an SDK runtime test."),
                Closed("Historical documentation isolation",
                       "FoundationSystem governance",
                       "docs historical reports",
                       "Historical reports remain evidence, active docs remain authoritative",
                       "tools/quality/Run-ZenleNorQuality.ps1",
                       hasExceptionAuditSync:=True,
                       hasHistoricalDocsIsolated:=True,
                       summary:="Older docs files may preserve old stage counts, but active canonical docs, manifests, " &
                                "and gates remain the source of truth.")
            }
        End Function

        ''' <summary>
        ''' Status is fixed to Closed and the unnamed flags are always True; only the audit-sync and
        ''' historical-isolation flags vary. The positional arguments must follow the entry
        ''' constructor's parameter order.
        ''' </summary>
        Private Shared Function Closed(boundaryName As String,
                                       ownerSystem As String,
                                       activeSourceOfTruth As String,
                                       evidenceContract As String,
                                       gateName As String,
                                       hasExceptionAuditSync As Boolean,
                                       hasHistoricalDocsIsolated As Boolean,
                                       summary As String) As DRAVOLIOFoundationDriftHardeningEntry
            ' Every call in CreateEntries passes True for both varying flags, so each entry built
            ' here receives True for all eight Boolean arguments. Because these are unnamed
            ' Boolean positionals, a reordered constructor would still compile and silently shift
            ' flags.
            Return New DRAVOLIOFoundationDriftHardeningEntry(
                boundaryName,
                ownerSystem,
                activeSourceOfTruth,
                evidenceContract,
                gateName,
                DRAVOLIOFoundationDriftHardeningStatus.Closed,
                True,
                hasExceptionAuditSync,
                True,
                True,
                True,
                True,
                True,
                hasHistoricalDocsIsolated,
                summary)
        End Function

        ''' <summary>
        ''' Repeated paths collapse when the report normalizes this list. These nine strings end up
        ''' as three distinct gate names.
        ''' </summary>
        Private Shared Function CreateRequiredGates() As IEnumerable(Of String)
            ' After normalization the list is, in order, the quality script, the test-suite script
            ' and the SDK-harness script, which are exactly the three paths the report's readiness
            ' looks up with case-sensitive Contains; changing the case or a separator in any of
            ' them makes readiness false.
            Return New List(Of String) From {
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "eng/tests/Run-ZenleNorTestSuite.ps1",
                "eng/tests/Run-ZenleNorSdkHarness.ps1"
            }
        End Function

        ''' <summary>
        ''' The report checks five of these eight names, exactly and with case. The other three are
        ''' carried along but not checked for readiness.
        ''' </summary>
        Private Shared Function CreateActiveDocumentationNames() As IEnumerable(Of String)
            ' The checked five are the two canonical surface files, the manifest,
            ' EXCEPTION_AUDIT.md and the drift-hardening document; PublicApiContract.md,
            ' FoundationSystemsInventory.md and the last report name are the unchecked ones. The
            ' check needs the bare name EXCEPTION_AUDIT.md, not the DRAVOLIOSystem/ path used by
            ' the exception-audit entry.
            Return New List(Of String) From {
                "DRAVOLIO_PUBLIC_API_CANONICAL_SURFACE.md",
                "DRAVOLIO_PUBLIC_MEMBER_CANONICAL_SURFACE.md",
                "DRAVOLIO_PUBLIC_API_MANIFEST.md",
                "PublicApiContract.md",
                "EXCEPTION_AUDIT.md",
                "FoundationSystemsInventory.md",
                "FoundationPublicApiExceptionDocumentationDriftHardening.md",
                "DRAVOLIO_FOUNDATION_PUBLIC_API_EXCEPTION_DOCUMENTATION_DRIFT_HARDENING_2026_06_21.md"
            }
        End Function
    End Class
End Namespace
