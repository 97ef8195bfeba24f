' Holds the settings for one float panel action: its caption, command id, button intent and
' personality, enabled and visible flags, default-button flag, close-on-click flag and an optional
' callback that takes a DRAVOLIOFloatPanelResult.
Imports JalriRex.Components
Imports JalriRex.Theming

Namespace JalriRex.FloatRuntime
    Friend NotInheritable Class DRAVOLIOFloatPanelAction
        Public Property Text As String = String.Empty
        Public Property CommandId As String = String.Empty
        Public Property Intent As ButtonIntent = ButtonIntent.Default
        Public Property Personality As ButtonPersonality = ButtonPersonality.DRAVOLIO
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean = True
        Public Property IsDefaultButton As Boolean = False
        Public Property CloseOnClick As Boolean = True
        Public Property Callback As Action(Of DRAVOLIOFloatPanelResult)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A Nothing caption or command id becomes an empty string, so neither is Nothing after
        ''' this constructor, though the property setters still accept Nothing later.
        ''' </summary>
        Public Sub New(text As String, commandId As String)
            Me.Text = If(text, String.Empty)
            Me.CommandId = If(commandId, String.Empty)
        End Sub

        ''' <summary>
        ''' Goes through the two-argument constructor, so it gets the same Nothing handling;
        ''' Personality, Enabled, Visible, IsDefaultButton and Callback keep their declared
        ''' defaults.
        ''' </summary>
        Public Shared Function Create(text As String, commandId As String,
                                      Optional intent As ButtonIntent = ButtonIntent.Default,
                                      Optional closeOnClick As Boolean = True) As DRAVOLIOFloatPanelAction
            Return New DRAVOLIOFloatPanelAction(text, commandId) With {
                .Intent = intent,
                .CloseOnClick = closeOnClick
            }
        End Function
    End Class
End Namespace
