' Carries the outcome of a closed float to its listeners. The constructor copies the float and
' owner keys from the handle, so they can be read straight from the arguments. The four status
' flags each compare Result.Status with one fixed value, so at most one of them is true.
Namespace JalriRex.FloatRuntime
    Public NotInheritable Class DRAVOLIOFloatClosedEventArgs
        Inherits EventArgs

        Public ReadOnly Property Handle As DRAVOLIOFloatHandle
        Public ReadOnly Property FloatKey As String
        Public ReadOnly Property OwnerKey As String
        Public ReadOnly Property Result As DRAVOLIOFloatResult
        Public ReadOnly Property CloseReason As DRAVOLIOFloatCloseReason

        ''' <summary>
        ''' When Result.Status is none of the four checked values, every flag here is false. Because
        ''' Result is always set, these checks do not have to guard against a missing result.
        ''' </summary>
        Public ReadOnly Property WasAccepted As Boolean
            Get
                Return Result.Status = DRAVOLIOFloatResultStatus.Accepted
            End Get
        End Property

        Public ReadOnly Property WasCancelled As Boolean
            Get
                Return Result.Status = DRAVOLIOFloatResultStatus.Cancelled
            End Get
        End Property

        Public ReadOnly Property WasDismissed As Boolean
            Get
                Return Result.Status = DRAVOLIOFloatResultStatus.Dismissed
            End Get
        End Property

        Public ReadOnly Property Failed As Boolean
            Get
                Return Result.Status = DRAVOLIOFloatResultStatus.Failed
            End Get
        End Property

        ''' <summary>
        ''' Throws ArgumentNullException for a null handle. closeReason is stored as given and is
        ''' not checked against Result.Status.
        ''' </summary>
        Public Sub New(handle As DRAVOLIOFloatHandle, result As DRAVOLIOFloatResult, closeReason As DRAVOLIOFloatCloseReason)
            If handle Is Nothing Then Throw New ArgumentNullException(NameOf(handle))
            Me.Handle = handle
            Me.FloatKey = handle.FloatKey
            Me.OwnerKey = handle.OwnerKey
            ' A missing result becomes DRAVOLIOFloatResult.None, so Result is never Nothing.
            Me.Result = If(result, DRAVOLIOFloatResult.None)
            Me.CloseReason = closeReason
        End Sub
    End Class
End Namespace
