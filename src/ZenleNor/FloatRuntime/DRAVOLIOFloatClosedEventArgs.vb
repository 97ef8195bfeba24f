' Carries a closed Float's outcome to listeners. The constructor copies the float key, owner key
' and owner token from the handle once, and stores the result and close reason. The four status
' flags then classify that result by its status.
Namespace ZenleNor.FloatRuntime

    Friend NotInheritable Class DRAVOLIOFloatClosedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Keeps a reference to the handle itself, so its lifecycle state can still be read. The
        ''' three key properties below are copied from it once, in the constructor.
        ''' </summary>
        Friend ReadOnly Property Handle As DRAVOLIOFloatHandle
        Friend ReadOnly Property FloatKey As String
        Friend ReadOnly Property OwnerKey As String
        Friend ReadOnly Property OwnerToken As DRAVOLIOFloatOwnerToken
        Friend ReadOnly Property Result As DRAVOLIOFloatResult
        Friend ReadOnly Property CloseReason As DRAVOLIOFloatCloseReason

        ''' <summary>
        ''' The status flags read Result.Status. Result is never null, because the constructor
        ''' substitutes DRAVOLIOFloatResult.None.
        ''' </summary>
        Friend ReadOnly Property WasAccepted As Boolean
            Get
                Return Result.Status = DRAVOLIOFloatResultStatus.Accepted
            End Get
        End Property

        Friend ReadOnly Property WasCancelled As Boolean
            Get
                Return Result.Status = DRAVOLIOFloatResultStatus.Cancelled
            End Get
        End Property

        Friend ReadOnly Property WasDismissed As Boolean
            Get
                Return Result.Status = DRAVOLIOFloatResultStatus.Dismissed
            End Get
        End Property

        Friend ReadOnly Property Failed As Boolean
            Get
                Return Result.Status = DRAVOLIOFloatResultStatus.Failed
            End Get
        End Property

        Friend Sub New(handle As DRAVOLIOFloatHandle,
                       result As DRAVOLIOFloatResult,
                       closeReason As DRAVOLIOFloatCloseReason)
            ' A null handle throws because every key property is read from it. The result and
            ' reason are not checked here.
            If handle Is Nothing Then
                Throw New ArgumentNullException(NameOf(handle))
            End If

            Me._Handle = handle
            Me._FloatKey = handle.FloatKey
            Me._OwnerKey = handle.OwnerKey
            Me._OwnerToken = handle.OwnerToken
            Me._Result = If(result, DRAVOLIOFloatResult.None)
            ' The close reason is stored as given, with no validation.
            Me._CloseReason = closeReason
        End Sub
    End Class

End Namespace
