' Lets code holding this object finish or adjust one float; each call forwards to the coordinator
' together with the stored handle. Accept, Cancel and Fail pair a result with the matching close
' reason through CompleteFromSession. Close passes the caller's own reason to Close, and both
' shield calls go through SetShieldFromSession. After Detach, every call returns without reaching
' the coordinator, and nothing here turns that flag back off.
Namespace JalriRex.FloatRuntime

    Friend NotInheritable Class DRAVOLIOFloatSession
        Implements IMASFloatSession

        Private ReadOnly _coordinator As DRAVOLIOFloatCoordinator
        Private ReadOnly _handle As DRAVOLIOFloatHandle
        Private _isDetached As Boolean

        Public ReadOnly Property Handle As DRAVOLIOFloatHandle Implements IMASFloatSession.Handle
            Get
                Return _handle
            End Get
        End Property

        ''' <summary>
        ''' Both arguments are required, so every forwarded call has a coordinator and a handle to
        ''' use.
        ''' </summary>
        Public Sub New(coordinator As DRAVOLIOFloatCoordinator, handle As DRAVOLIOFloatHandle)
            If coordinator Is Nothing Then
                Throw New ArgumentNullException(NameOf(coordinator))
            End If
            If handle Is Nothing Then
                Throw New ArgumentNullException(NameOf(handle))
            End If

            _coordinator = coordinator
            _handle = handle
        End Sub

        Public Sub Accept(result As Object) Implements IMASFloatSession.Accept
            If _isDetached Then
                Return
            End If

            _coordinator.CompleteFromSession(_handle, DRAVOLIOFloatResult.Accepted(result), DRAVOLIOFloatCloseReason.Accepted)
        End Sub

        Public Sub Cancel() Implements IMASFloatSession.Cancel
            If _isDetached Then
                Return
            End If

            _coordinator.CompleteFromSession(_handle, DRAVOLIOFloatResult.Cancelled(), DRAVOLIOFloatCloseReason.Cancelled)
        End Sub

        Public Sub Fail(errorMessage As String) Implements IMASFloatSession.Fail
            If _isDetached Then
                Return
            End If

            _coordinator.CompleteFromSession(_handle, DRAVOLIOFloatResult.Failed(errorMessage), DRAVOLIOFloatCloseReason.Failed)
        End Sub

        Public Sub Close(reason As DRAVOLIOFloatCloseReason) Implements IMASFloatSession.Close
            If _isDetached Then
                Return
            End If

            ' Unlike Accept, Cancel and Fail, this supplies no result object; only the reason and
            ' the True flag reach the coordinator.
            _coordinator.Close(_handle, reason, True)
        End Sub

        ''' <summary>
        ''' This is the same call as SetShield(DRAVOLIOFloatShieldOptions.None), with the same detached
        ''' guard.
        ''' </summary>
        Public Sub ReleaseShield() Implements IMASFloatSession.ReleaseShield
            If _isDetached Then
                Return
            End If

            _coordinator.SetShieldFromSession(_handle, DRAVOLIOFloatShieldOptions.None)
        End Sub

        Public Sub SetShield(options As DRAVOLIOFloatShieldOptions) Implements IMASFloatSession.SetShield
            If _isDetached Then
                Return
            End If

            _coordinator.SetShieldFromSession(_handle, options)
        End Sub

        ''' <summary>
        ''' One-way: once this is set, the session can no longer close its float or change its
        ''' shield.
        ''' </summary>
        Friend Sub Detach()
            _isDetached = True
        End Sub
    End Class
End Namespace
