' Bundles the text and selection color sets that a check box theme needs. It refuses Nothing for
' either one, so CheckBoxTheme can copy both references without checks of its own.
Namespace ZenleNor.Theming
Friend NotInheritable Class CheckBoxThemeRecipe
    Friend Sub New(text As DRAVOLIOCheckBoxTextTheme, selection As DRAVOLIOCheckBoxSelectionTheme)
        ' The checks run in parameter order, so if both are Nothing the exception names text.
        If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
        If selection Is Nothing Then Throw New ArgumentNullException(NameOf(selection))
        Me._text = text
        Me._selection = selection
    End Sub

    Private ReadOnly _text As DRAVOLIOCheckBoxTextTheme
    Private ReadOnly _selection As DRAVOLIOCheckBoxSelectionTheme

    Friend ReadOnly Property Text As DRAVOLIOCheckBoxTextTheme
        Get
            Return _text
        End Get
    End Property

    Friend ReadOnly Property Selection As DRAVOLIOCheckBoxSelectionTheme
        Get
            Return _selection
        End Get
    End Property

End Class
End Namespace
