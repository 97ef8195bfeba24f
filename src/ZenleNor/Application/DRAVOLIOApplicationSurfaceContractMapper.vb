' Translates enum values between the Float runtime and the Application layer, so Application types
' never expose Float enums directly. Close reasons and result statuses are mapped in both
' directions, and surface state is mapped only from Float to Application. Each method is a Select
' Case that pairs members with the same name, and an Else branch catches every value without its
' own case. The result, handle and event-argument wrappers in the Application layer call these
' methods whenever they wrap or unwrap a Float object.
Imports ZenleNor.FloatRuntime

Namespace ZenleNor.Application
    Friend NotInheritable Class DRAVOLIOApplicationSurfaceContractMapper
        ''' <summary>
        ''' The private constructor stops the class from being instantiated, since it holds only
        ''' shared functions.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Used when building closed-event arguments from Float arguments. Nine reasons have their
        ''' own case, and everything else becomes Programmatic.
        ''' </summary>
        Friend Shared Function ToApplicationCloseReason(reason As DRAVOLIOFloatCloseReason) As DRAVOLIOApplicationCloseReason
            Select Case reason
                Case DRAVOLIOFloatCloseReason.Accepted
                    Return DRAVOLIOApplicationCloseReason.Accepted
                Case DRAVOLIOFloatCloseReason.Cancelled
                    Return DRAVOLIOApplicationCloseReason.Cancelled
                Case DRAVOLIOFloatCloseReason.EscapeKey
                    Return DRAVOLIOApplicationCloseReason.EscapeKey
                Case DRAVOLIOFloatCloseReason.OutsidePointer
                    Return DRAVOLIOApplicationCloseReason.OutsidePointer
                Case DRAVOLIOFloatCloseReason.Replaced
                    Return DRAVOLIOApplicationCloseReason.Replaced
                Case DRAVOLIOFloatCloseReason.OwnerDisposed
                    Return DRAVOLIOApplicationCloseReason.OwnerDisposed
                Case DRAVOLIOFloatCloseReason.CloseAll
                    Return DRAVOLIOApplicationCloseReason.CloseAll
                Case DRAVOLIOFloatCloseReason.SystemShutdown
                    Return DRAVOLIOApplicationCloseReason.SystemShutdown
                Case DRAVOLIOFloatCloseReason.Failed
                    Return DRAVOLIOApplicationCloseReason.Failed
                ' Programmatic has no case of its own and reaches this branch. So does any numeric
                ' value outside the named members, because enums accept any underlying value. The
                ' Else branch therefore keeps the mapping total instead of throwing.
                Case Else
                    Return DRAVOLIOApplicationCloseReason.Programmatic
            End Select
        End Function

        ''' <summary>
        ''' Used by the handle's Close method, whose default argument is Programmatic. That default
        ''' falls through to Else and becomes Float Programmatic, so a round trip keeps it, and
        ''' Cancelled maps to Cancelled in both directions.
        ''' </summary>
        Friend Shared Function ToFloatCloseReason(reason As DRAVOLIOApplicationCloseReason) As DRAVOLIOFloatCloseReason
            Select Case reason
                Case DRAVOLIOApplicationCloseReason.Accepted
                    Return DRAVOLIOFloatCloseReason.Accepted
                Case DRAVOLIOApplicationCloseReason.Cancelled
                    Return DRAVOLIOFloatCloseReason.Cancelled
                Case DRAVOLIOApplicationCloseReason.EscapeKey
                    Return DRAVOLIOFloatCloseReason.EscapeKey
                Case DRAVOLIOApplicationCloseReason.OutsidePointer
                    Return DRAVOLIOFloatCloseReason.OutsidePointer
                Case DRAVOLIOApplicationCloseReason.Replaced
                    Return DRAVOLIOFloatCloseReason.Replaced
                Case DRAVOLIOApplicationCloseReason.OwnerDisposed
                    Return DRAVOLIOFloatCloseReason.OwnerDisposed
                Case DRAVOLIOApplicationCloseReason.CloseAll
                    Return DRAVOLIOFloatCloseReason.CloseAll
                Case DRAVOLIOApplicationCloseReason.SystemShutdown
                    Return DRAVOLIOFloatCloseReason.SystemShutdown
                Case DRAVOLIOApplicationCloseReason.Failed
                    Return DRAVOLIOFloatCloseReason.Failed
                Case Else
                    Return DRAVOLIOFloatCloseReason.Programmatic
            End Select
        End Function

        ''' <summary>
        ''' This mapping goes one way only, and the handle's State property calls it on every read.
        ''' Application Closed comes only from the Else branch, so any Float state other than the
        ''' five listed reports as Closed.
        ''' </summary>
        Friend Shared Function ToApplicationSurfaceState(state As DRAVOLIOFloatState) As DRAVOLIOApplicationSurfaceState
            Select Case state
                Case DRAVOLIOFloatState.Requested
                    Return DRAVOLIOApplicationSurfaceState.Requested
                Case DRAVOLIOFloatState.Opening
                    Return DRAVOLIOApplicationSurfaceState.Opening
                Case DRAVOLIOFloatState.Open
                    Return DRAVOLIOApplicationSurfaceState.Open
                Case DRAVOLIOFloatState.Closing
                    Return DRAVOLIOApplicationSurfaceState.Closing
                Case DRAVOLIOFloatState.Disposed
                    Return DRAVOLIOApplicationSurfaceState.Disposed
                Case Else
                    Return DRAVOLIOApplicationSurfaceState.Closed
            End Select
        End Function

        ''' <summary>
        ''' Called when wrapping a Float result. Any status without a case, including an
        ''' out-of-range value, becomes None, the same status as the shared empty result.
        ''' </summary>
        Friend Shared Function ToApplicationResultStatus(status As DRAVOLIOFloatResultStatus) As DRAVOLIOApplicationResultStatus
            Select Case status
                Case DRAVOLIOFloatResultStatus.Accepted
                    Return DRAVOLIOApplicationResultStatus.Accepted
                Case DRAVOLIOFloatResultStatus.Cancelled
                    Return DRAVOLIOApplicationResultStatus.Cancelled
                Case DRAVOLIOFloatResultStatus.Dismissed
                    Return DRAVOLIOApplicationResultStatus.Dismissed
                Case DRAVOLIOFloatResultStatus.Failed
                    Return DRAVOLIOApplicationResultStatus.Failed
                Case Else
                    Return DRAVOLIOApplicationResultStatus.None
            End Select
        End Function

        ''' <summary>
        ''' Used when a result is converted back for lifecycle calls. Mapping Accepted to Float and
        ''' back gives Accepted again, and a status without a case ends as None on both sides.
        ''' </summary>
        Friend Shared Function ToFloatResultStatus(status As DRAVOLIOApplicationResultStatus) As DRAVOLIOFloatResultStatus
            Select Case status
                Case DRAVOLIOApplicationResultStatus.Accepted
                    Return DRAVOLIOFloatResultStatus.Accepted
                Case DRAVOLIOApplicationResultStatus.Cancelled
                    Return DRAVOLIOFloatResultStatus.Cancelled
                Case DRAVOLIOApplicationResultStatus.Dismissed
                    Return DRAVOLIOFloatResultStatus.Dismissed
                Case DRAVOLIOApplicationResultStatus.Failed
                    Return DRAVOLIOFloatResultStatus.Failed
                Case Else
                    Return DRAVOLIOFloatResultStatus.None
            End Select
        End Function
    End Class
End Namespace
