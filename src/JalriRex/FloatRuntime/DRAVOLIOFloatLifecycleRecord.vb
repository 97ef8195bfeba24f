Imports System

Namespace JalriRex.FloatRuntime
    ''' <summary>
    ''' Runtime container for accessing one Float instance.
    ''' Record stores present state, resolved request, result and close reason for lifecycle management.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatLifecycleRecord
        ''' <summary>
        ''' DRAVOLIOFloatHandle object that represents the Float instance.
        ''' </summary>
        Public ReadOnly Property Handle As DRAVOLIOFloatHandle
        ''' <summary>
        ''' DRAVOLIOFloatResolvedRequest object that represents the resolved request for the Float instance.
        ''' </summary>
        Public ReadOnly Property ResolvedRequest As DRAVOLIOFloatResolvedRequest
        ''' <summary>
        ''' DRAVOLIOFloatResult object that represents the result of the Float instance.
        ''' </summary>
        Public Property Result As DRAVOLIOFloatResult = DRAVOLIOFloatResult.None
        ''' <summary>
        ''' DRAVOLIOFloatCloseReason object that represents the close reason of the Float instance.
        ''' </summary>
        Public Property CloseReason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic
        ''' <summary>
        ''' DRAVOLIOFloatLifecycleState object that represents the state of the Float instance.
        ''' </summary>
        Public Property State As DRAVOLIOFloatLifecycleState

        ' UTC timestamps
        Public ReadOnly Property CreatedUtc As DateTime
        ''' <summary>
        ''' Each timestamp stays Nothing until the record first reaches that state. It is set once
        ''' and never overwritten, so re-entering a state keeps the original time.
        ''' </summary>
        Public Property OpenedUtc As DateTime?
        Public Property ClosingUtc As DateTime?
        Public Property ClosedUtc As DateTime?

        ''' <summary>
        ''' Initializes a new DRAVOLIOFloatLifecycleRecord.
        ''' </summary>
        Public Sub New(handle As DRAVOLIOFloatHandle, resolvedRequest As DRAVOLIOFloatResolvedRequest)
            If handle Is Nothing Then
                Throw New ArgumentNullException(NameOf(handle))
            End If

            If resolvedRequest Is Nothing Then
                Throw New ArgumentNullException(NameOf(resolvedRequest))
            End If

            Me._Handle = handle
            Me._ResolvedRequest = resolvedRequest
            ' The state is taken from the handle so the record and the handle start in agreement.
            Me.State = handle.LifecycleStateCore
            Me._CreatedUtc = DateTime.UtcNow
        End Sub

        ''' <summary>
        ''' Updates state and its corresponding Handle.
        ''' </summary>
        ''' <param name="state">The new state to assign.</param>
        Public Sub SetState(state As DRAVOLIOFloatLifecycleState)
            ' The record's own state is written first, then the handle's, so both always report
            ' the same lifecycle state after this call.
            Me.State = state
            Me.Handle.SetState(state)

            Select Case state
                Case DRAVOLIOFloatLifecycleState.Open
                    ' The time is stamped only on the first entry into Open. A later Open leaves
                    ' the earlier value in place. Closing and Closed follow the same rule below.
                    If Not Me.OpenedUtc.HasValue Then
                        Me.OpenedUtc = DateTime.UtcNow
                    End If

                Case DRAVOLIOFloatLifecycleState.Closing
                    If Not Me.ClosingUtc.HasValue Then
                        Me.ClosingUtc = DateTime.UtcNow
                    End If

                Case DRAVOLIOFloatLifecycleState.Closed
                    If Not Me.ClosedUtc.HasValue Then
                        Me.ClosedUtc = DateTime.UtcNow
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Sets the result and close reason.
        ''' </summary>
        ''' <param name="result">The result to store; None is used when Nothing.</param>
        ''' <param name="closeReason">The reason the Float was closed.</param>
        Public Sub SetResult(result As DRAVOLIOFloatResult, closeReason As DRAVOLIOFloatCloseReason)
            ' A Nothing result is stored as None. The close reason is taken as given, and State is
            ' not changed here.
            Me.Result = If(result, DRAVOLIOFloatResult.None)
            Me.CloseReason = closeReason
        End Sub
    End Class

End Namespace
