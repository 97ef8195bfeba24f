Imports System

Namespace ZenleNor.Foundation
    ''' <summary>
    ''' Friend evidence record for one foundation commercial closure contract.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFoundationCommercialClosureEntry
        ''' <summary>
        ''' Text arguments are trimmed and Nothing becomes empty; flags and status are stored
        ''' exactly as given.
        ''' </summary>
        Friend Sub New(stageName As String,
                       ownerSystem As String,
                       closureContractName As String,
                       gateName As String,
                       evidenceReportName As String,
                       status As DRAVOLIOFoundationCommercialClosureStatus,
                       hasFriendOnlyContracts As Boolean,
                       hasNoPublicApiExpansion As Boolean,
                       hasNoRuntimeBehaviorChange As Boolean,
                       hasNoVisualBehaviorChange As Boolean,
                       hasNoWrapperAdapterBridgePath As Boolean,
                       hasNoParallelPath As Boolean,
                       hasCommercialGateProtection As Boolean,
                       hasSourceSuiteProtection As Boolean,
                       hasSdkHarnessProtection As Boolean,
                       hasCiProtection As Boolean,
                       summary As String)
            ' Every text argument passes through Normalize before it is stored, so no String
            ' property is ever Nothing and the Length checks in HasIdentity cannot throw; for
            ' example, a stage name of "  S7 " is stored as "S7".
            Me.StageName = Normalize(stageName)
            Me.OwnerSystem = Normalize(ownerSystem)
            Me.ClosureContractName = Normalize(closureContractName)
            Me.GateName = Normalize(gateName)
            Me.EvidenceReportName = Normalize(evidenceReportName)
            ' Status is stored without validation; readiness accepts only the Closed member, so
            ' any other value, including an undefined numeric enum value, keeps
            ' ReadyForFinalCommercialClosure false.
            Me.Status = status
            ' For each of the ten flags True is the passing value, including the HasNo... flags
            ' whose names state an absence; passing False for any one of them is enough to block
            ' closure.
            Me.HasFriendOnlyContracts = hasFriendOnlyContracts
            Me.HasNoPublicApiExpansion = hasNoPublicApiExpansion
            Me.HasNoRuntimeBehaviorChange = hasNoRuntimeBehaviorChange
            Me.HasNoVisualBehaviorChange = hasNoVisualBehaviorChange
            Me.HasNoWrapperAdapterBridgePath = hasNoWrapperAdapterBridgePath
            Me.HasNoParallelPath = hasNoParallelPath
            Me.HasCommercialGateProtection = hasCommercialGateProtection
            Me.HasSourceSuiteProtection = hasSourceSuiteProtection
            Me.HasSdkHarnessProtection = hasSdkHarnessProtection
            Me.HasCiProtection = hasCiProtection
            ' Summary is normalized like the names and also counts toward HasIdentity, so an entry
            ' with a blank summary has no identity even when every name is set.
            Me.Summary = Normalize(summary)
        End Sub

        ''' <summary>
        ''' These are read-only auto-properties assigned only in the constructor, so an entry cannot
        ''' change after it is built.
        ''' </summary>
        Friend ReadOnly Property StageName As String
        Friend ReadOnly Property OwnerSystem As String
        Friend ReadOnly Property ClosureContractName As String
        Friend ReadOnly Property GateName As String
        Friend ReadOnly Property EvidenceReportName As String
        ''' <summary>
        ''' Only the Closed member is compared anywhere in this class; other members of the status
        ''' type have no distinct effect here.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOFoundationCommercialClosureStatus
        Friend ReadOnly Property HasFriendOnlyContracts As Boolean
        Friend ReadOnly Property HasNoPublicApiExpansion As Boolean
        Friend ReadOnly Property HasNoRuntimeBehaviorChange As Boolean
        Friend ReadOnly Property HasNoVisualBehaviorChange As Boolean
        Friend ReadOnly Property HasNoWrapperAdapterBridgePath As Boolean
        Friend ReadOnly Property HasNoParallelPath As Boolean
        Friend ReadOnly Property HasCommercialGateProtection As Boolean
        Friend ReadOnly Property HasSourceSuiteProtection As Boolean
        Friend ReadOnly Property HasSdkHarnessProtection As Boolean
        Friend ReadOnly Property HasCiProtection As Boolean
        Friend ReadOnly Property Summary As String

        ''' <summary>
        ''' HasIdentity is the first term of ReadyForFinalCommercialClosure, so an entry missing any
        ''' text field is never ready, whatever its status and flags.
        ''' </summary>
        Friend ReadOnly Property HasIdentity As Boolean
            Get
                ' Every text field, including Summary, must be non-blank after trimming. A
                ' whitespace-only value becomes empty and fails.
                Return StageName.Length > 0 AndAlso
                       OwnerSystem.Length > 0 AndAlso
                       ClosureContractName.Length > 0 AndAlso
                       GateName.Length > 0 AndAlso
                       EvidenceReportName.Length > 0 AndAlso
                       Summary.Length > 0
            End Get
        End Property

        Friend ReadOnly Property ReadyForFinalCommercialClosure As Boolean
            Get
                ' Needs identity, Closed status and all ten flags true; any single false value
                ' blocks closure.
                Return HasIdentity AndAlso
                       Status = DRAVOLIOFoundationCommercialClosureStatus.Closed AndAlso
                       HasFriendOnlyContracts AndAlso
                       HasNoPublicApiExpansion AndAlso
                       HasNoRuntimeBehaviorChange AndAlso
                       HasNoVisualBehaviorChange AndAlso
                       HasNoWrapperAdapterBridgePath AndAlso
                       HasNoParallelPath AndAlso
                       HasCommercialGateProtection AndAlso
                       HasSourceSuiteProtection AndAlso
                       HasSdkHarnessProtection AndAlso
                       HasCiProtection
            End Get
        End Property

        ''' <summary>
        ''' Key uses only StageName and ClosureContractName; OwnerSystem, GateName and the flags
        ''' play no part, so two entries for the same stage and contract but different gates get the
        ''' same key.
        ''' </summary>
        Friend ReadOnly Property Key As String
            Get
                ' Joins the trimmed stage and contract names with "::", e.g. "S7" and "Gate" give
                ' "S7::Gate". A "::" inside a name can let different pairs share a key: ("a::b",
                ' "c") and ("a", "b::c") both give "a::b::c".
                Return StageName & "::" & ClosureContractName
            End Get
        End Property

        ''' <summary>
        ''' The constructor uses this for all six text arguments; String.Trim removes white space
        ''' only at both ends, so inner spaces such as in "Stage 7" are kept.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class
End Namespace
