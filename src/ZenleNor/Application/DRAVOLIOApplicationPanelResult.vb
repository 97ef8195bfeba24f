Namespace ZenleNor.Application
    ''' <summary>
    ''' Outcome of a generic panel. The parameterless constructor leaves CommandId empty and
    ''' Cancelled False.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationPanelResult
        Friend Sub New()
        End Sub

        Friend Sub New(commandId As String, Optional cancelled As Boolean = False, Optional userState As Object = Nothing)
            ' A null command id is stored as empty, so CommandId is never Nothing.
            Me.CommandId = If(commandId, String.Empty)
            Me.Cancelled = cancelled
            Me.UserState = userState
        End Sub

        Friend Shared Function FromCommand(commandId As String, Optional userState As Object = Nothing) As DRAVOLIOApplicationPanelResult
            Return New DRAVOLIOApplicationPanelResult(commandId, False, userState)
        End Function

        Friend Shared Function Cancel(Optional userState As Object = Nothing) As DRAVOLIOApplicationPanelResult
            ' A cancelled result always has an empty CommandId. Test Cancelled rather than
            ' comparing the command id.
            Return New DRAVOLIOApplicationPanelResult(String.Empty, True, userState)
        End Function

        ''' <summary>
        ''' Gets the command that was triggered when the host closed.
        ''' </summary>
        Friend Property CommandId As String = String.Empty

        ''' <summary>
        ''' Gets a value indicating whether the host was cancelled.
        ''' </summary>
        Friend Property Cancelled As Boolean = False

        ''' <summary>
        ''' Gets user data returned to the caller.
        ''' </summary>
        Friend Property UserState As Object
    End Class
End Namespace
