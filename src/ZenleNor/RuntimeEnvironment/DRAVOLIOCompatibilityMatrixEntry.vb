' Holds one matrix row (axis, value, support status, proof owner and rationale) as an immutable
' record. The text fields are trimmed, and Nothing becomes empty text. The report uses these
' properties for counting, for looking rows up and for checking readiness.
Namespace ZenleNor.RuntimeEnvironment

    Friend NotInheritable Class DRAVOLIOCompatibilityMatrixEntry

        Private ReadOnly _Axis As String
        Private ReadOnly _Value As String
        Private ReadOnly _Status As DRAVOLIOCompatibilitySupportStatus
        Private ReadOnly _ProofOwner As String
        Private ReadOnly _Rationale As String

        Friend Sub New(
                ByVal axis As String,
                ByVal value As String,
                ByVal status As DRAVOLIOCompatibilitySupportStatus,
                ByVal proofOwner As String,
                ByVal rationale As String)

            _Axis = Normalize(axis)
            _Value = Normalize(value)
            _Status = status
            _ProofOwner = Normalize(proofOwner)
            _Rationale = Normalize(rationale)
        End Sub

        Friend ReadOnly Property Axis() As String
            Get
                Return _Axis
            End Get
        End Property

        Friend ReadOnly Property Value() As String
            Get
                Return _Value
            End Get
        End Property

        Friend ReadOnly Property Status() As DRAVOLIOCompatibilitySupportStatus
            Get
                Return _Status
            End Get
        End Property

        Friend ReadOnly Property ProofOwner() As String
            Get
                Return _ProofOwner
            End Get
        End Property

        Friend ReadOnly Property Rationale() As String
            Get
                Return _Rationale
            End Get
        End Property

        ''' <summary>
        ''' Any status other than Unsupported counts as supported, including
        ''' SupportedWithKnownBoundary.
        ''' </summary>
        Friend ReadOnly Property IsSupported() As Boolean
            Get
                Return Status <> DRAVOLIOCompatibilitySupportStatus.Unsupported
            End Get
        End Property

        ''' <summary>
        ''' Checks only that the four text fields are non-empty; the support status plays no part in
        ''' completeness.
        ''' </summary>
        Friend ReadOnly Property IsComplete() As Boolean
            Get
                Return Axis.Length > 0 AndAlso
                       Value.Length > 0 AndAlso
                       ProofOwner.Length > 0 AndAlso
                       Rationale.Length > 0
            End Get
        End Property

        ''' <summary>
        ''' Ensures every text property is non-null, so callers can read Length and compare without
        ''' guarding.
        ''' </summary>
        Private Shared Function Normalize(ByVal value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

End Namespace
