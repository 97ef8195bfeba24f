' Describes one button on a panel command bar: its label, the command id, its look, its state
' flags and an optional callback that receives the panel result. Create is the factory the command
' bar uses.
Imports ZenleNor.Components
Imports ZenleNor.Theming

Namespace ZenleNor.Application
Friend NotInheritable Class DRAVOLIOApplicationPanelAction
    Friend Property Text As String = String.Empty
    Friend Property CommandId As String = String.Empty
    Friend Property Intent As DRAVOLIOButtonIntent = DRAVOLIOButtonIntent.Default
    Friend Property Personality As DRAVOLIOButtonPersonality = DRAVOLIOButtonPersonality.DRAVOLIO
    Friend Property Enabled As Boolean = True
    Friend Property Visible As Boolean = True
    Friend Property IsDefaultButton As Boolean = False
    Friend Property CloseOnClick As Boolean = True
    ''' <summary>
    ''' No default value, so it stays Nothing until a caller assigns one.
    ''' </summary>
    Friend Property Callback As Action(Of DRAVOLIOApplicationPanelResult)

    Friend Sub New()
    End Sub

    ''' <summary>
    ''' Nothing arguments become empty strings, so actions built by this constructor or by Create
    ''' start with non-Nothing text and command id.
    ''' </summary>
    Friend Sub New(text As String, commandId As String)
        Me.Text = If(text, String.Empty)
        Me.CommandId = If(commandId, String.Empty)
    End Sub

    ''' <summary>
    ''' Applies only intent and close-on-click on top of the two-argument constructor; Personality,
    ''' Enabled, Visible and IsDefaultButton keep their defaults.
    ''' </summary>
    Friend Shared Function Create(
        text As String,
        commandId As String,
        Optional intent As DRAVOLIOButtonIntent = DRAVOLIOButtonIntent.Default,
        Optional closeOnClick As Boolean = True) As DRAVOLIOApplicationPanelAction
        Return New DRAVOLIOApplicationPanelAction(text, commandId) With {
            .Intent = intent,
            .CloseOnClick = closeOnClick
        }
    End Function
End Class
End Namespace
