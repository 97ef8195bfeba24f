' Holds one evidential entry of a certification report: a system key, a display name, a status,
' the names of a closure contract, closure gate and evidence report, and a summary. The
' constructor normalizes every text argument once, so all string properties read back trimmed and
' never Nothing. The derived flags read only those stored values. HasCompleteEvidencePointer
' checks that five of the six texts are non-blank, IsCertified classifies the status, and
' HasBlocker combines the status with that pointer check. The shared factory functions differ only
' in the status they pass to the constructor.
Imports System

Namespace ZenleNor.Certification

    ''' <summary>
    ''' Jeden evidential zaznam v certifikacnim reportu.
    ''' The entry uchovava pouze dukazni odkazy na existujici closure gates a reporty.
    ''' </summary>
    Friend NotInheritable Class ZenleNorCertificationEntry

        ''' <summary>
        ''' All seven fields are written only by the constructor in this class and exposed through
        ''' read-only properties, so an entry does not change after it is created.
        ''' </summary>
        Private _SystemKey As String

        Private _DisplayName As String

        Private _Status As ZenleNorCertificationStatus

        Private _ClosureContractName As String

        Private _ClosureGateName As String

        Private _EvidenceReportName As String

        ''' <summary>
        ''' Summary is normalized like the other texts but is not required by
        ''' HasCompleteEvidencePointer, so an empty summary never makes an entry blocked.
        ''' </summary>
        Private _Summary As String

        ''' <summary>
        ''' Each text argument goes through NormalizeText, so Nothing becomes an empty string and
        ''' surrounding whitespace is removed; for example "  Layout " is stored as "Layout". The
        ''' status is stored as given, without validation.
        ''' </summary>
        Friend Sub New(systemKey As String,
                       displayName As String,
                       status As ZenleNorCertificationStatus,
                       closureContractName As String,
                       closureGateName As String,
                       evidenceReportName As String,
                       summary As String)
            _SystemKey = NormalizeText(systemKey)
            _DisplayName = NormalizeText(displayName)
            _Status = status
            _ClosureContractName = NormalizeText(closureContractName)
            _ClosureGateName = NormalizeText(closureGateName)
            _EvidenceReportName = NormalizeText(evidenceReportName)
            _Summary = NormalizeText(summary)
        End Sub

        Friend ReadOnly Property SystemKey As String
            Get
                Return _SystemKey
            End Get
        End Property

        Friend ReadOnly Property DisplayName As String
            Get
                Return _DisplayName
            End Get
        End Property

        Friend ReadOnly Property Status As ZenleNorCertificationStatus
            Get
                Return _Status
            End Get
        End Property

        Friend ReadOnly Property ClosureContractName As String
            Get
                Return _ClosureContractName
            End Get
        End Property

        Friend ReadOnly Property ClosureGateName As String
            Get
                Return _ClosureGateName
            End Get
        End Property

        Friend ReadOnly Property EvidenceReportName As String
            Get
                Return _EvidenceReportName
            End Get
        End Property

        Friend ReadOnly Property Summary As String
            Get
                Return _Summary
            End Get
        End Property

        ''' <summary>
        ''' True only when the system key, display name, contract name, gate name and report name
        ''' all hold visible text. The stored values are already trimmed, so IsNullOrWhiteSpace here
        ''' amounts to an emptiness check; passing "   " at construction makes this False.
        ''' </summary>
        Friend ReadOnly Property HasCompleteEvidencePointer As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(SystemKey) AndAlso
                       Not String.IsNullOrWhiteSpace(DisplayName) AndAlso
                       Not String.IsNullOrWhiteSpace(ClosureContractName) AndAlso
                       Not String.IsNullOrWhiteSpace(ClosureGateName) AndAlso
                       Not String.IsNullOrWhiteSpace(EvidenceReportName)
            End Get
        End Property

        ''' <summary>
        ''' Only Certified and CertifiedWithMonitoring count; EvidenceDeclared, Blocked and
        ''' IncompleteGovernance do not. The evidence pointer is not consulted here.
        ''' </summary>
        Friend ReadOnly Property IsCertified As Boolean
            Get
                Return Status = ZenleNorCertificationStatus.Certified OrElse
                       Status = ZenleNorCertificationStatus.CertifiedWithMonitoring
            End Get
        End Property

        ''' <summary>
        ''' A blocker comes from a Blocked or IncompleteGovernance status, or from any missing
        ''' evidence name regardless of status. So a Certified entry created with an empty gate name
        ''' reports both IsCertified and HasBlocker, and an EvidenceDeclared entry is blocked only
        ''' when a pointer name is blank.
        ''' </summary>
        Friend ReadOnly Property HasBlocker As Boolean
            Get
                Return Status = ZenleNorCertificationStatus.Blocked OrElse
                       Status = ZenleNorCertificationStatus.IncompleteGovernance OrElse
                       Not HasCompleteEvidencePointer
            End Get
        End Property

        ''' <summary>
        ''' Each factory passes its arguments through unchanged and fixes only the status.
        ''' Certified, for example, yields IsCertified True and, with all five names set, HasBlocker
        ''' False.
        ''' </summary>
        Friend Shared Function Certified(systemKey As String,
                                         displayName As String,
                                         closureContractName As String,
                                         closureGateName As String,
                                         evidenceReportName As String,
                                         summary As String) As ZenleNorCertificationEntry
            Return New ZenleNorCertificationEntry(systemKey,
                                                     displayName,
                                                     ZenleNorCertificationStatus.Certified,
                                                     closureContractName,
                                                     closureGateName,
                                                     evidenceReportName,
                                                     summary)
        End Function

        Friend Shared Function CertifiedWithMonitoring(systemKey As String,
                                                       displayName As String,
                                                       closureContractName As String,
                                                       closureGateName As String,
                                                       evidenceReportName As String,
                                                       summary As String) As ZenleNorCertificationEntry
            Return New ZenleNorCertificationEntry(systemKey,
                                                     displayName,
                                                     ZenleNorCertificationStatus.CertifiedWithMonitoring,
                                                     closureContractName,
                                                     closureGateName,
                                                     evidenceReportName,
                                                     summary)
        End Function

        ''' <summary>
        ''' EvidenceDeclared gives an entry that is neither certified nor blocked by its status
        ''' alone.
        ''' </summary>
        Friend Shared Function EvidenceDeclared(systemKey As String,
                                                displayName As String,
                                                closureContractName As String,
                                                closureGateName As String,
                                                evidenceReportName As String,
                                                summary As String) As ZenleNorCertificationEntry
            Return New ZenleNorCertificationEntry(systemKey,
                                                     displayName,
                                                     ZenleNorCertificationStatus.EvidenceDeclared,
                                                     closureContractName,
                                                     closureGateName,
                                                     evidenceReportName,
                                                     summary)
        End Function

        Friend Shared Function Blocked(systemKey As String,
                                       displayName As String,
                                       closureContractName As String,
                                       closureGateName As String,
                                       evidenceReportName As String,
                                       summary As String) As ZenleNorCertificationEntry
            Return New ZenleNorCertificationEntry(systemKey,
                                                     displayName,
                                                     ZenleNorCertificationStatus.Blocked,
                                                     closureContractName,
                                                     closureGateName,
                                                     evidenceReportName,
                                                     summary)
        End Function

        ''' <summary>
        ''' The factory named Incomplete stores IncompleteGovernance, which HasBlocker treats as a
        ''' blocker even when every evidence name is present.
        ''' </summary>
        Friend Shared Function Incomplete(systemKey As String,
                                          displayName As String,
                                          closureContractName As String,
                                          closureGateName As String,
                                          evidenceReportName As String,
                                          summary As String) As ZenleNorCertificationEntry
            Return New ZenleNorCertificationEntry(systemKey,
                                                     displayName,
                                                     ZenleNorCertificationStatus.IncompleteGovernance,
                                                     closureContractName,
                                                     closureGateName,
                                                     evidenceReportName,
                                                     summary)
        End Function

        ''' <summary>
        ''' Turns Nothing into an empty string before trimming, so Trim never sees Nothing and
        ''' stored text is never Nothing.
        ''' </summary>
        Private Shared Function NormalizeText(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

End Namespace
