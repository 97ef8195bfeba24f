' Carries a newly opened Float's handle to listeners. It copies the handle's float key, owner key
' and owner token once, and a null handle throws.
Namespace ZenleNor.FloatRuntime

    Friend NotInheritable Class DRAVOLIOFloatOpenedEventArgs
        Inherits EventArgs

        Friend ReadOnly Property Handle As DRAVOLIOFloatHandle
        Friend ReadOnly Property FloatKey As String
        Friend ReadOnly Property OwnerKey As String
        Friend ReadOnly Property OwnerToken As DRAVOLIOFloatOwnerToken

        Friend Sub New(handle As DRAVOLIOFloatHandle)
            If handle Is Nothing Then
                Throw New ArgumentNullException(NameOf(handle))
            End If

            Me._Handle = handle
            Me._FloatKey = handle.FloatKey
            Me._OwnerKey = handle.OwnerKey
            Me._OwnerToken = handle.OwnerToken
        End Sub
    End Class

End Namespace
