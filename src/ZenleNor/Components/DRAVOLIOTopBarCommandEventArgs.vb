' Event data that carries a command identifier; the Friend constructor stores an empty string in
' place of Nothing, so CommandId never returns Nothing.
Imports System.ComponentModel

Namespace ZenleNor.Components
    Public NotInheritable Class DRAVOLIOTopBarCommandEventArgs
        Inherits EventArgs

        Private _CommandId As String

        Friend Sub New(commandId As String)
            _CommandId = If(commandId, String.Empty)
        End Sub

        Public ReadOnly Property CommandId As String
            Get
                Return _CommandId
            End Get
        End Property
    End Class
End Namespace
