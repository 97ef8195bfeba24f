Option Strict On
Option Explicit On

Namespace JalriRex.Overlay
    ''' <summary>
    ''' Outcome handed to Completed and to action callbacks.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOOverlayPanelResult
        Public Property CommandId As String = String.Empty
        Public Property Cancelled As Boolean = False
        Public Property UserState As Object

        Public Sub New()
        End Sub

        Public Sub New(commandId As String, Optional cancelled As Boolean = False, Optional userState As Object = Nothing)
            ' A Nothing command id is stored as empty, so these constructors never leave CommandId
            ' as Nothing.
            Me.CommandId = If(commandId, String.Empty)
            Me.Cancelled = cancelled
            Me.UserState = userState
        End Sub

        Public Shared Function FromCommand(commandId As String, Optional userState As Object = Nothing) As DRAVOLIOOverlayPanelResult
            Return New DRAVOLIOOverlayPanelResult(commandId, False, userState)
        End Function

        Public Shared Function Cancel(Optional userState As Object = Nothing) As DRAVOLIOOverlayPanelResult
            ' A cancelled result always carries an empty CommandId.
            Return New DRAVOLIOOverlayPanelResult(String.Empty, True, userState)
        End Function
    End Class
End Namespace
