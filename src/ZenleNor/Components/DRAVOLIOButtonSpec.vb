Imports ZenleNor.Theming

Namespace ZenleNor.Components

''' <summary>
''' Interne Spezifikation für einen einzelnen Button-Render-Aufruf.
''' Kapselt alle relevanten Eigenschaften, um die Renderer-API 
''' stabil zu halten.
''' </summary>
Friend NotInheritable Class DRAVOLIOButtonSpec

    ''' <summary>
    ''' Der anzuzeigende Text des Buttons.
    ''' </summary>
    Friend ReadOnly Property Text As String
    ''' <summary>
    ''' Die aktuelle Persönlichkeit des Buttons (Tal, Dravolio etc.).
    ''' </summary>
    Friend ReadOnly Property Personality As DRAVOLIOButtonPersonality
    ''' <summary>
    ''' Der aktuelle Intent (Default, Primary, Danger etc.).
    ''' </summary>
    Friend ReadOnly Property Intent As DRAVOLIOButtonIntent
    ''' <summary>
    ''' Gibt an, ob der Button die Rolle eines parametergesteuerten Defaults erfüllt.
    ''' </summary>
    Friend ReadOnly Property IsDefault As Boolean
    ''' <summary>
    ''' Gibt an, ob der Button semantisch ausgewählt ist, z. B. aktuell aktives Segment.
    ''' </summary>
    Friend ReadOnly Property IsSelected As Boolean
    ''' <summary>
    ''' Gibt an, ob der Button Nutzerinteraktion gestattet.
    ''' </summary>
    Friend ReadOnly Property IsEnabled As Boolean

    ''' <summary>
    ''' Null text is stored as an empty string. Personality and intent are stored exactly as passed,
    ''' with no enum check applied here. All properties are read-only and set only in this
    ''' constructor.
    ''' </summary>
    Friend Sub New(ByVal text As String, ByVal personality As DRAVOLIOButtonPersonality, ByVal intent As DRAVOLIOButtonIntent, Optional ByVal isDefault As Boolean = False, Optional ByVal isSelected As Boolean = False, Optional ByVal isEnabled As Boolean = True)
        _Text = If(text, String.Empty)
        _Personality = personality
        _Intent = intent
        _IsDefault = isDefault
        _IsSelected = isSelected
        _IsEnabled = isEnabled
    End Sub

End Class

End Namespace
