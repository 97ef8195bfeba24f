' Carries a top-bar command identifier to event handlers, storing an empty string when given null.
Namespace JalriRex.Components
Public NotInheritable Class TopBarCommandEventArgs
    Inherits EventArgs
    Public ReadOnly Property CommandId As String
    Public Sub New(commandId As String)
        _CommandId = If(commandId, String.Empty)
    End Sub
End Class
End Namespace
