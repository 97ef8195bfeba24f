' Carries the outcome of a show request in DRAVOLIOFloatShowResult, and gives float content a
' DRAVOLIOFloatSession for talking back to the coordinator. Each session member forwards its call
' to a DRAVOLIOFloatCoordinator method and passes along the session's own handle. After Detach,
' every member stops forwarding: actions do nothing, the Try methods return False, and
' AvailableBoundsPx returns SKRect.Empty. Detach is one-way, since no member clears the flag
' again.
Imports SkiaSharp

Namespace ZenleNor.FloatRuntime
    ''' <summary>
    ''' The constructor is private, so a result can be built only through its four factories. Opened
    ''' and Reused carry a handle, while Queued and Rejected always store Nothing.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatShowResult
        Private Sub New(status As DRAVOLIOFloatShowStatus, handle As DRAVOLIOFloatHandle, reason As String)
            Me.Status = status
            Me.Handle = handle
            ' A null reason is stored as String.Empty, so Reason is never Nothing.
            Me.Reason = If(reason, String.Empty)
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOFloatShowStatus

        Friend ReadOnly Property Handle As DRAVOLIOFloatHandle

        Friend ReadOnly Property Reason As String

        Friend ReadOnly Property HasHandle As Boolean
            Get
                Return Handle IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Queued counts as accepted even though it has no handle. A caller that needs the handle
        ''' must check HasHandle rather than IsAccepted.
        ''' </summary>
        Friend ReadOnly Property IsAccepted As Boolean
            Get
                Return Status = DRAVOLIOFloatShowStatus.Opened OrElse
                       Status = DRAVOLIOFloatShowStatus.Queued OrElse
                       Status = DRAVOLIOFloatShowStatus.Reused
            End Get
        End Property

        ''' <summary>
        ''' The handle is not null-checked here, so Opened(Nothing) gives an accepted result whose
        ''' HasHandle is False.
        ''' </summary>
        Friend Shared Function Opened(handle As DRAVOLIOFloatHandle) As DRAVOLIOFloatShowResult
            Return New DRAVOLIOFloatShowResult(DRAVOLIOFloatShowStatus.Opened, handle, String.Empty)
        End Function

        ''' <summary>
        ''' Passing Nothing explicitly replaces the default text and, through the constructor,
        ''' yields an empty Reason.
        ''' </summary>
        Friend Shared Function Queued(Optional reason As String = "Queued by Float policy.") As DRAVOLIOFloatShowResult
            Return New DRAVOLIOFloatShowResult(DRAVOLIOFloatShowStatus.Queued, Nothing, reason)
        End Function

        Friend Shared Function Reused(handle As DRAVOLIOFloatHandle) As DRAVOLIOFloatShowResult
            Return New DRAVOLIOFloatShowResult(DRAVOLIOFloatShowStatus.Reused, handle, String.Empty)
        End Function

        ''' <summary>
        ''' Not accepted and never carries a handle.
        ''' </summary>
        Friend Shared Function Rejected(reason As String) As DRAVOLIOFloatShowResult
            Return New DRAVOLIOFloatShowResult(DRAVOLIOFloatShowStatus.Rejected, Nothing, reason)
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOFloatSession
        Implements IMASFloatSession

        Private ReadOnly _coordinator As DRAVOLIOFloatCoordinator
        Private ReadOnly _handle As DRAVOLIOFloatHandle
        ''' <summary>
        ''' Only Detach sets this flag, and no member clears it.
        ''' </summary>
        Private _isDetached As Boolean

        Public ReadOnly Property Handle As DRAVOLIOFloatHandle Implements IMASFloatSession.Handle
            Get
                Return _handle
            End Get
        End Property

        ''' <summary>
        ''' After detach, this returns SKRect.Empty without asking the coordinator, so callers
        ''' cannot tell it apart from an empty available area.
        ''' </summary>
        Public ReadOnly Property AvailableBoundsPx As SKRect Implements IMASFloatSession.AvailableBoundsPx
            Get
                If _isDetached Then
                    Return SKRect.Empty
                End If

                Return _coordinator.GetAvailableBoundsPxFromSession(_handle)
            End Get
        End Property

        ''' <summary>
        ''' Both arguments are required, so the forwarding methods below never call through a null
        ''' coordinator or pass a null handle.
        ''' </summary>
        Friend Sub New(coordinator As DRAVOLIOFloatCoordinator, handle As DRAVOLIOFloatHandle)
            If coordinator Is Nothing Then
                Throw New ArgumentNullException(NameOf(coordinator))
            End If

            If handle Is Nothing Then
                Throw New ArgumentNullException(NameOf(handle))
            End If

            _coordinator = coordinator
            _handle = handle
        End Sub

        ''' <summary>
        ''' Wraps the value in DRAVOLIOFloatResult.Accepted and reports the Accepted close reason in
        ''' a single coordinator call.
        ''' </summary>
        Public Sub Accept(result As Object) Implements IMASFloatSession.Accept
            If _isDetached Then
                Return
            End If

            _coordinator.CompleteFromSession(_handle, DRAVOLIOFloatResult.Accepted(result), DRAVOLIOFloatCloseReason.Accepted)
        End Sub

        Friend Sub Complete(result As DRAVOLIOFloatResult, closeReason As DRAVOLIOFloatCloseReason)
            If _isDetached Then
                Return
            End If

            ' A null result is forwarded as DRAVOLIOFloatResult.None, so the coordinator never receives
            ' Nothing from here.
            _coordinator.CompleteFromSession(_handle, If(result, DRAVOLIOFloatResult.None), closeReason)
        End Sub

        ''' <summary>
        ''' The explicit interface member forwards to the Friend Complete, so both entry points
        ''' share the detach check and the null-result substitution.
        ''' </summary>
        Private Sub IMASFloatSession_Complete(result As DRAVOLIOFloatResult, closeReason As DRAVOLIOFloatCloseReason) Implements IMASFloatSession.Complete
            Complete(result, closeReason)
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

        ''' <summary>
        ''' Unlike the completing members, this does not end at CompleteFromSession.
        ''' </summary>
        Public Sub Close(reason As DRAVOLIOFloatCloseReason) Implements IMASFloatSession.Close
            If _isDetached Then
                Return
            End If

            ' Goes to Close rather than CompleteFromSession, so no DRAVOLIOFloatResult is supplied from
            ' here.
            _coordinator.Close(_handle, reason, True)
        End Sub

        Public Sub ReleaseShield() Implements IMASFloatSession.ReleaseShield
            If _isDetached Then
                Return
            End If

            ' Equivalent to SetShield with DRAVOLIOFloatShieldOptions.None.
            _coordinator.SetShieldFromSession(_handle, DRAVOLIOFloatShieldOptions.None)
        End Sub

        Public Sub SetShield(options As DRAVOLIOFloatShieldOptions) Implements IMASFloatSession.SetShield
            If _isDetached Then
                Return
            End If

            _coordinator.SetShieldFromSession(_handle, options)
        End Sub

        ''' <summary>
        ''' The out value is set to Empty before the detach check, so a detached session hands back
        ''' Empty rather than whatever the caller passed in.
        ''' </summary>
        Public Function TryGetBoundsPx(ByRef boundsPx As SKRect) As Boolean Implements IMASFloatSession.TryGetBoundsPx
            boundsPx = SKRect.Empty
            If _isDetached Then
                Return False
            End If

            Return _coordinator.TryGetBoundsPxFromSession(_handle, boundsPx)
        End Function

        ''' <summary>
        ''' A detached session returns False without reaching the coordinator, so the bounds stay
        ''' unchanged as far as this session can tell.
        ''' </summary>
        Public Function TrySetBoundsPx(boundsPx As SKRect) As Boolean Implements IMASFloatSession.TrySetBoundsPx
            If _isDetached Then
                Return False
            End If

            Return _coordinator.TrySetBoundsPxFromSession(_handle, boundsPx)
        End Function

        Public Sub RequestInvalidate() Implements IMASFloatSession.RequestInvalidate
            If _isDetached Then
                Return
            End If

            _coordinator.RequestInvalidateFromSession(_handle)
        End Sub

        ''' <summary>
        ''' Once set, every member above returns early, which stops this session from affecting the
        ''' handle through the coordinator.
        ''' </summary>
        Friend Sub Detach()
            _isDetached = True
        End Sub
    End Class
End Namespace
