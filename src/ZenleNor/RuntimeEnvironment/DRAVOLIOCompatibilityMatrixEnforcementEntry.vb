' Holds one enforcement boundary as an immutable record and derives its readiness from the stored
' fields. The constructor trims each text field and turns Nothing into empty text, so every
' property is non-null. Status and the release-blocking flag are stored as given. IsComplete needs
' all five text fields to be non-empty and an aligned status. ReadyForCompatibilityEnforcement
' also needs the entry not to block commercial release.
Namespace ZenleNor.RuntimeEnvironment

    Friend NotInheritable Class DRAVOLIOCompatibilityMatrixEnforcementEntry

        Private ReadOnly _BoundaryName As String
        Private ReadOnly _OwnerSystem As String
        Private ReadOnly _EnforcementPoint As String
        Private ReadOnly _RequiredEvidence As String
        Private ReadOnly _Status As DRAVOLIOCompatibilityMatrixEnforcementStatus
        Private ReadOnly _BlocksCommercialRelease As Boolean
        Private ReadOnly _Rationale As String

        ''' <summary>
        ''' Normalizing here lets the Length checks in IsComplete run without null checks.
        ''' </summary>
        Friend Sub New(
                ByVal boundaryName As String,
                ByVal ownerSystem As String,
                ByVal enforcementPoint As String,
                ByVal requiredEvidence As String,
                ByVal status As DRAVOLIOCompatibilityMatrixEnforcementStatus,
                ByVal blocksCommercialRelease As Boolean,
                ByVal rationale As String)

            _BoundaryName = Normalize(boundaryName)
            _OwnerSystem = Normalize(ownerSystem)
            _EnforcementPoint = Normalize(enforcementPoint)
            _RequiredEvidence = Normalize(requiredEvidence)
            _Status = status
            _BlocksCommercialRelease = blocksCommercialRelease
            _Rationale = Normalize(rationale)
        End Sub

        Friend ReadOnly Property BoundaryName() As String
            Get
                Return _BoundaryName
            End Get
        End Property

        Friend ReadOnly Property OwnerSystem() As String
            Get
                Return _OwnerSystem
            End Get
        End Property

        Friend ReadOnly Property EnforcementPoint() As String
            Get
                Return _EnforcementPoint
            End Get
        End Property

        Friend ReadOnly Property RequiredEvidence() As String
            Get
                Return _RequiredEvidence
            End Get
        End Property

        Friend ReadOnly Property Status() As DRAVOLIOCompatibilityMatrixEnforcementStatus
            Get
                Return _Status
            End Get
        End Property

        Friend ReadOnly Property BlocksCommercialRelease() As Boolean
            Get
                Return _BlocksCommercialRelease
            End Get
        End Property

        Friend ReadOnly Property Rationale() As String
            Get
                Return _Rationale
            End Get
        End Property

        ''' <summary>
        ''' Only Aligned and AlignedWithKnownBoundary count, so any other status value makes the
        ''' entry both incomplete and not ready.
        ''' </summary>
        Friend ReadOnly Property IsAligned() As Boolean
            Get
                Return Status = DRAVOLIOCompatibilityMatrixEnforcementStatus.Aligned OrElse
                       Status = DRAVOLIOCompatibilityMatrixEnforcementStatus.AlignedWithKnownBoundary
            End Get
        End Property

        ''' <summary>
        ''' Text of only spaces fails the check because it was trimmed to empty; for example a
        ''' rationale of "   " makes this false.
        ''' </summary>
        Friend ReadOnly Property IsComplete() As Boolean
            Get
                Return BoundaryName.Length > 0 AndAlso
                       OwnerSystem.Length > 0 AndAlso
                       EnforcementPoint.Length > 0 AndAlso
                       RequiredEvidence.Length > 0 AndAlso
                       Rationale.Length > 0 AndAlso
                       IsAligned
            End Get
        End Property

        ''' <summary>
        ''' A complete entry that blocks commercial release is still not ready, so the two
        ''' conditions must both hold.
        ''' </summary>
        Friend ReadOnly Property ReadyForCompatibilityEnforcement() As Boolean
            Get
                Return IsComplete AndAlso Not BlocksCommercialRelease
            End Get
        End Property

        ''' <summary>
        ''' Joins the two trimmed fields with "::", so boundary "DPI" and point "Render" give
        ''' "DPI::Render". Case is kept, and nothing in this class checks that keys are unique.
        ''' </summary>
        Friend ReadOnly Property Key() As String
            Get
                Return BoundaryName & "::" & EnforcementPoint
            End Get
        End Property

        ''' <summary>
        ''' Nothing becomes empty text, and surrounding whitespace is removed.
        ''' </summary>
        Private Shared Function Normalize(ByVal value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

End Namespace
