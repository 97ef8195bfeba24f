' Event data for a context menu command: it carries the command id given to the constructor, with
' null stored as an empty string.
Namespace ZenleNor.Components.ContextMenu
Public NotInheritable Class DRAVOLIOContextMenuCommandEventArgs
    Inherits EventArgs

    Private _CommandId As String

    Public Sub New(ByVal commandId As String)
        Me._CommandId = If(commandId, String.Empty)
    End Sub

    Public ReadOnly Property CommandId As String
        Get
            Return Me._CommandId
        End Get
    End Property

End Class
End Namespace
