' Pairs a resolved float request with a positive sequence number and the UTC time at which the
' item was built.
Option Strict On
Option Explicit On

Namespace JalriRex.FloatRuntime

    Friend NotInheritable Class DRAVOLIOFloatQueueItem

        Public ReadOnly Property Sequence As Long
        Public ReadOnly Property CreatedUtc As Date
        Public ReadOnly Property ResolvedRequest As DRAVOLIOFloatResolvedRequest

        Public Sub New(sequence As Long, resolvedRequest As DRAVOLIOFloatResolvedRequest)
            ' Sequence must be 1 or more. DRAVOLIOFloatRuntimeState.NextQueueSequence starts at 1, so
            ' its values always pass.
            If sequence <= 0 Then
                Throw New ArgumentOutOfRangeException(NameOf(sequence))
            End If

            If resolvedRequest Is Nothing Then
                Throw New ArgumentNullException(NameOf(resolvedRequest))
            End If

            Me.Sequence = sequence
            ' CreatedUtc is stamped when the item is constructed, not when it is enqueued.
            CreatedUtc = Date.UtcNow
            Me.ResolvedRequest = resolvedRequest
        End Sub

    End Class

End Namespace
