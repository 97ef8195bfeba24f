' Holds one drift boundary record: five text fields, a status and eight protection flags, all
' fixed at construction. Text inputs are trimmed and Nothing becomes empty. HasIdentity and
' ReadyForDriftHardening are computed from these stored values each time they are read, and Key
' joins two of the text fields into a lookup string.
Option Strict On
Option Explicit On

Namespace ZenleNor.Foundation
    ''' <summary>
    ''' Friend-only drift boundary contract for Foundation hardening stages.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFoundationDriftHardeningEntry
        ''' <summary>
        ''' Each text argument passes through Normalize, so every String property is non-Nothing and
        ''' trimmed. The status and the eight Boolean flags are stored exactly as passed.
        ''' </summary>
        Friend Sub New(
            ByVal boundaryNameValue As String,
            ByVal ownerSystemValue As String,
            ByVal activeSourceOfTruthValue As String,
            ByVal evidenceContractValue As String,
            ByVal gateNameValue As String,
            ByVal statusValue As DRAVOLIOFoundationDriftHardeningStatus,
            ByVal hasNoPublicApiExpansionValue As Boolean,
            ByVal hasExceptionAuditSyncValue As Boolean,
            ByVal hasDocumentationSyncValue As Boolean,
            ByVal hasCommercialGateProtectionValue As Boolean,
            ByVal hasSourceSuiteProtectionValue As Boolean,
            ByVal hasSdkHarnessProtectionValue As Boolean,
            ByVal hasCiProtectionValue As Boolean,
            ByVal hasHistoricalDocsIsolatedValue As Boolean,
            ByVal summaryValue As String
        )
            ' Normalizing here means the Length checks in HasIdentity never meet Nothing.
            ' Whitespace-only input is stored as an empty string.
            BoundaryName = Normalize(boundaryNameValue)
            OwnerSystem = Normalize(ownerSystemValue)
            ActiveSourceOfTruth = Normalize(activeSourceOfTruthValue)
            EvidenceContract = Normalize(evidenceContractValue)
            GateName = Normalize(gateNameValue)
            Status = statusValue
            HasNoPublicApiExpansion = hasNoPublicApiExpansionValue
            HasExceptionAuditSync = hasExceptionAuditSyncValue
            HasDocumentationSync = hasDocumentationSyncValue
            HasCommercialGateProtection = hasCommercialGateProtectionValue
            HasSourceSuiteProtection = hasSourceSuiteProtectionValue
            HasSdkHarnessProtection = hasSdkHarnessProtectionValue
            HasCiProtection = hasCiProtectionValue
            HasHistoricalDocsIsolated = hasHistoricalDocsIsolatedValue
            Summary = Normalize(summaryValue)
        End Sub

        Friend ReadOnly Property BoundaryName As String

        Friend ReadOnly Property OwnerSystem As String

        Friend ReadOnly Property ActiveSourceOfTruth As String

        Friend ReadOnly Property EvidenceContract As String

        Friend ReadOnly Property GateName As String

        Friend ReadOnly Property Status As DRAVOLIOFoundationDriftHardeningStatus

        Friend ReadOnly Property HasNoPublicApiExpansion As Boolean

        Friend ReadOnly Property HasExceptionAuditSync As Boolean

        Friend ReadOnly Property HasDocumentationSync As Boolean

        Friend ReadOnly Property HasCommercialGateProtection As Boolean

        Friend ReadOnly Property HasSourceSuiteProtection As Boolean

        Friend ReadOnly Property HasSdkHarnessProtection As Boolean

        Friend ReadOnly Property HasCiProtection As Boolean

        Friend ReadOnly Property HasHistoricalDocsIsolated As Boolean

        Friend ReadOnly Property Summary As String

        ''' <summary>
        ''' True only when all six text fields are non-empty after trimming. For example, a
        ''' summaryValue of "   " is stored as "", which makes this False. Because AndAlso
        ''' short-circuits, the first empty field ends the check.
        ''' </summary>
        Friend ReadOnly Property HasIdentity As Boolean
            Get
                Return BoundaryName.Length > 0 AndAlso
                    OwnerSystem.Length > 0 AndAlso
                    ActiveSourceOfTruth.Length > 0 AndAlso
                    EvidenceContract.Length > 0 AndAlso
                    GateName.Length > 0 AndAlso
                    Summary.Length > 0
            End Get
        End Property

        ''' <summary>
        ''' This is the entry's final readiness test. It needs HasIdentity, the Closed status and
        ''' all eight flags, and a single False flag is enough to fail it.
        ''' </summary>
        Friend ReadOnly Property ReadyForDriftHardening As Boolean
            Get
                ' Only the Closed status qualifies. Any other status value makes the entry not
                ' ready, even when every flag is True.
                Return HasIdentity AndAlso
                    Status = DRAVOLIOFoundationDriftHardeningStatus.Closed AndAlso
                    HasNoPublicApiExpansion AndAlso
                    HasExceptionAuditSync AndAlso
                    HasDocumentationSync AndAlso
                    HasCommercialGateProtection AndAlso
                    HasSourceSuiteProtection AndAlso
                    HasSdkHarnessProtection AndAlso
                    HasCiProtection AndAlso
                    HasHistoricalDocsIsolated
            End Get
        End Property

        ''' <summary>
        ''' Builds the key from two normalized fields joined by "::". For example, BoundaryName
        ''' "Api" and ActiveSourceOfTruth "README.md" give "Api::README.md". Two entries with the
        ''' same boundary but different sources therefore get different keys.
        ''' </summary>
        Friend ReadOnly Property Key As String
            Get
                Return BoundaryName & "::" & ActiveSourceOfTruth
            End Get
        End Property

        ''' <summary>
        ''' Maps Nothing to an empty string before trimming, so a Nothing argument never throws
        ''' here.
        ''' </summary>
        Private Shared Function Normalize(ByVal value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class
End Namespace
