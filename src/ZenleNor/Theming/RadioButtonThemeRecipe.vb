' Pairs the radio button text and selection sets for RadioButtonTheme. It requires both to be
' non-Nothing, so the theme can copy them without checks of its own.
Namespace ZenleNor.Theming
Friend NotInheritable Class RadioButtonThemeRecipe
    Friend Sub New(text As DRAVOLIORadioButtonTextTheme, selection As DRAVOLIORadioButtonSelectionTheme)
        ' Text is checked first, so when both are Nothing the exception names text.
        If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
        If selection Is Nothing Then Throw New ArgumentNullException(NameOf(selection))

        Me._text = text
        Me._selection = selection
    End Sub

    Private ReadOnly _text As DRAVOLIORadioButtonTextTheme
    Private ReadOnly _selection As DRAVOLIORadioButtonSelectionTheme

    Friend ReadOnly Property Text As DRAVOLIORadioButtonTextTheme
        Get
            Return _text
        End Get
    End Property

    Friend ReadOnly Property Selection As DRAVOLIORadioButtonSelectionTheme
        Get
            Return _selection
        End Get
    End Property
End Class
End Namespace
