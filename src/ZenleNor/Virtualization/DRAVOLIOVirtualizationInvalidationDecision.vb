' Carries the immutable outcome of one coordinator evaluation: whether measurements were
' invalidated, the reason, and the two stamps compared. PreviousStamp is Nothing on the first
' evaluation after construction or Reset. CurrentStamp is never Nothing, because the constructor
' falls back to the shared Empty stamp. The coordinator sets Invalidated to True only together
' with a reason other than None.
Namespace ZenleNor.Virtualization
    Friend NotInheritable Class DRAVOLIOVirtualizationInvalidationDecision
        Private ReadOnly _Invalidated As Boolean
        Private ReadOnly _Reason As DRAVOLIOVirtualizationInvalidationReason
        Private ReadOnly _PreviousStamp As DRAVOLIOVirtualizationEnvironmentStamp
        Private ReadOnly _CurrentStamp As DRAVOLIOVirtualizationEnvironmentStamp

        Friend Sub New(invalidated As Boolean,
                       reason As DRAVOLIOVirtualizationInvalidationReason,
                       previousStamp As DRAVOLIOVirtualizationEnvironmentStamp,
                       currentStamp As DRAVOLIOVirtualizationEnvironmentStamp)
            _Invalidated = invalidated
            _Reason = reason
            _PreviousStamp = previousStamp
            _CurrentStamp = If(currentStamp, DRAVOLIOVirtualizationEnvironmentStamp.Empty)
        End Sub

        Friend ReadOnly Property Invalidated As Boolean
            Get
                Return _Invalidated
            End Get
        End Property

        Friend ReadOnly Property Reason As DRAVOLIOVirtualizationInvalidationReason
            Get
                Return _Reason
            End Get
        End Property

        Friend ReadOnly Property PreviousStamp As DRAVOLIOVirtualizationEnvironmentStamp
            Get
                Return _PreviousStamp
            End Get
        End Property

        Friend ReadOnly Property CurrentStamp As DRAVOLIOVirtualizationEnvironmentStamp
            Get
                Return _CurrentStamp
            End Get
        End Property
    End Class
End Namespace
