' Holds a button's text, personality, intent and default, selected and enabled flags, set once by
' the constructor and read-only afterwards.
Imports JalriRex.Theming

Namespace JalriRex.Components
Public NotInheritable Class DRAVOLIOButtonSpec

    Public ReadOnly Property Text As String
    Public ReadOnly Property Personality As ButtonPersonality
    Public ReadOnly Property Intent As ButtonIntent
    Public ReadOnly Property IsDefault As Boolean
    Public ReadOnly Property IsSelected As Boolean
    Public ReadOnly Property IsEnabled As Boolean

    Public Sub New(
        text As String,
        personality As ButtonPersonality,
        intent As ButtonIntent,
        Optional isDefault As Boolean = False,
        Optional isSelected As Boolean = False,
        Optional isEnabled As Boolean = True)

        ' A Nothing text is stored as an empty string, so Text is never Nothing.
        Me.Text = If(text, String.Empty)
        Me.Personality = personality
        Me.Intent = intent
        Me.IsDefault = isDefault
        Me.IsSelected = isSelected
        Me.IsEnabled = isEnabled
    End Sub

End Class
End Namespace
