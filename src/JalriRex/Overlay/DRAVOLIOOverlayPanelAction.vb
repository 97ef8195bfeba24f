Option Strict On
Option Explicit On

Imports JalriRex.Components
Imports JalriRex.Theming

Namespace JalriRex.Overlay
    ''' <summary>
    ''' Describes one footer button of an overlay panel.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOOverlayPanelAction
        Public Property Text As String = String.Empty
        Public Property CommandId As String = String.Empty
        Public Property Intent As ButtonIntent = ButtonIntent.Default
        Public Property Personality As ButtonPersonality = ButtonPersonality.DRAVOLIO
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean = True
        Public Property IsDefaultButton As Boolean = False
        Public Property CloseOnClick As Boolean = True
        Public Property Callback As Action(Of DRAVOLIOOverlayPanelResult)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A Nothing text or command id is stored as an empty string.
        ''' </summary>
        Public Sub New(text As String, commandId As String)
            Me.Text = If(text, String.Empty)
            Me.CommandId = If(commandId, String.Empty)
        End Sub

        Public Shared Function Create(text As String,
                                     commandId As String,
                                     Optional intent As ButtonIntent = ButtonIntent.Default,
                                     Optional closeOnClick As Boolean = True) As DRAVOLIOOverlayPanelAction
            ' Only intent and close behaviour are set here. Personality, Enabled, Visible and
            ' IsDefaultButton keep their defaults.
            Return New DRAVOLIOOverlayPanelAction(text, commandId) With {
                .Intent = intent,
                .CloseOnClick = closeOnClick
            }
        End Function
    End Class
End Namespace
