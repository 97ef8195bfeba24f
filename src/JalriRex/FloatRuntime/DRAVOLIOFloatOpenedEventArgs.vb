' Event data for an opened float: it keeps the handle and reads the handle's float key and owner
' key once, at construction.
Namespace JalriRex.FloatRuntime
    Public NotInheritable Class DRAVOLIOFloatOpenedEventArgs
        Inherits EventArgs

        Public ReadOnly Property Handle As DRAVOLIOFloatHandle
        Public ReadOnly Property FloatKey As String
        Public ReadOnly Property OwnerKey As String

        Public Sub New(handle As DRAVOLIOFloatHandle)
            ' A null handle is rejected before any key is read.
            If handle Is Nothing Then
                Throw New ArgumentNullException(NameOf(handle))
            End If

            Me._Handle = handle
            Me._FloatKey = handle.FloatKey
            Me._OwnerKey = handle.OwnerKey
        End Sub
    End Class
End Namespace
