' Holds one inventoried Foundation system: seven trimmed text fields, a status and seven
' protection flags, all fixed at construction. HasIdentity and HasEvidenceChain check groups of
' the text fields. ReadyForInventoryClosure combines those checks with the status and flags, and
' the inventory report counts entries that pass it.
Option Strict On
Option Explicit On

Namespace ZenleNor.Foundation
    ''' <summary>
    ''' Internal owner node for one Foundation system that closed during hardening.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFoundationSystemInventoryEntry
        ''' <summary>
        ''' Each text argument is normalized so no property is Nothing. The status and flags are
        ''' stored exactly as given.
        ''' </summary>
        Friend Sub New(
            ByVal systemNameValue As String,
            ByVal ownerSystemValue As String,
            ByVal primaryContractNameValue As String,
            ByVal gateNameValue As String,
            ByVal evidenceReportNameValue As String,
            ByVal architectureDocumentNameValue As String,
            ByVal userDocumentationNameValue As String,
            ByVal statusValue As DRAVOLIOFoundationSystemInventoryStatus,
            ByVal hasFriendOnlyContractsValue As Boolean,
            ByVal hasNoPublicApiExpansionValue As Boolean,
            ByVal hasCommercialGateProtectionValue As Boolean,
            ByVal hasSdkHarnessProtectionValue As Boolean,
            ByVal hasSourceContractProtectionValue As Boolean,
            ByVal hasCiGateProtectionValue As Boolean,
            ByVal hasNoParallelPathValue As Boolean,
            ByVal nextHardeningFocusValue As String
        )
            ' Trimming here means whitespace-only input is stored as "", which the
            ' IsNullOrWhiteSpace checks below treat as missing.
            SystemName = Normalize(systemNameValue)
            OwnerSystem = Normalize(ownerSystemValue)
            PrimaryContractName = Normalize(primaryContractNameValue)
            GateName = Normalize(gateNameValue)
            EvidenceReportName = Normalize(evidenceReportNameValue)
            ArchitectureDocumentName = Normalize(architectureDocumentNameValue)
            UserDocumentationName = Normalize(userDocumentationNameValue)
            Status = statusValue
            HasFriendOnlyContracts = hasFriendOnlyContractsValue
            HasNoPublicApiExpansion = hasNoPublicApiExpansionValue
            HasCommercialGateProtection = hasCommercialGateProtectionValue
            HasSdkHarnessProtection = hasSdkHarnessProtectionValue
            HasSourceContractProtection = hasSourceContractProtectionValue
            HasCiGateProtection = hasCiGateProtectionValue
            HasNoParallelPath = hasNoParallelPathValue
            NextHardeningFocus = Normalize(nextHardeningFocusValue)
        End Sub

        Friend ReadOnly Property SystemName As String

        Friend ReadOnly Property OwnerSystem As String

        Friend ReadOnly Property PrimaryContractName As String

        Friend ReadOnly Property GateName As String

        Friend ReadOnly Property EvidenceReportName As String

        Friend ReadOnly Property ArchitectureDocumentName As String

        Friend ReadOnly Property UserDocumentationName As String

        Friend ReadOnly Property Status As DRAVOLIOFoundationSystemInventoryStatus

        Friend ReadOnly Property HasFriendOnlyContracts As Boolean

        Friend ReadOnly Property HasNoPublicApiExpansion As Boolean

        Friend ReadOnly Property HasCommercialGateProtection As Boolean

        Friend ReadOnly Property HasSdkHarnessProtection As Boolean

        Friend ReadOnly Property HasSourceContractProtection As Boolean

        Friend ReadOnly Property HasCiGateProtection As Boolean

        Friend ReadOnly Property HasNoParallelPath As Boolean

        Friend ReadOnly Property NextHardeningFocus As String

        ''' <summary>
        ''' Checks only SystemName, OwnerSystem and PrimaryContractName. NextHardeningFocus is not
        ''' checked here or in the two readiness properties below, so a blank focus does not block
        ''' closure.
        ''' </summary>
        Friend ReadOnly Property HasIdentity As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(SystemName) AndAlso
                    Not String.IsNullOrWhiteSpace(OwnerSystem) AndAlso
                    Not String.IsNullOrWhiteSpace(PrimaryContractName)
            End Get
        End Property

        ''' <summary>
        ''' Requires all four evidence and documentation names to be non-blank. For example, a
        ''' UserDocumentationName of "  " is stored as "" and fails this check.
        ''' </summary>
        Friend ReadOnly Property HasEvidenceChain As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(GateName) AndAlso
                    Not String.IsNullOrWhiteSpace(EvidenceReportName) AndAlso
                    Not String.IsNullOrWhiteSpace(ArchitectureDocumentName) AndAlso
                    Not String.IsNullOrWhiteSpace(UserDocumentationName)
            End Get
        End Property

        ''' <summary>
        ''' Needs the Complete status, identity, the evidence chain and all seven flags. The
        ''' report's CompleteEntryCount counts entries for which this is True, so a single False
        ''' value here breaks HasCompleteEvidenceChain.
        ''' </summary>
        Friend ReadOnly Property ReadyForInventoryClosure As Boolean
            Get
                Return Status = DRAVOLIOFoundationSystemInventoryStatus.Complete AndAlso
                    HasIdentity AndAlso
                    HasEvidenceChain AndAlso
                    HasFriendOnlyContracts AndAlso
                    HasNoPublicApiExpansion AndAlso
                    HasCommercialGateProtection AndAlso
                    HasSdkHarnessProtection AndAlso
                    HasSourceContractProtection AndAlso
                    HasCiGateProtection AndAlso
                    HasNoParallelPath
            End Get
        End Property

        ''' <summary>
        ''' Maps Nothing to an empty string, then trims.
        ''' </summary>
        Private Shared Function Normalize(ByVal value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class
End Namespace
