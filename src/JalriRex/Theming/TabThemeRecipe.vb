' Bundles the strip, item, navigation and text parts a tab theme is built from, and rejects any
' missing part so readers can use every property without null checks. The class is Friend and
' immutable: its fields are ReadOnly, and each part exposes only read-only properties.
Option Strict On
Option Explicit On

Namespace JalriRex.Theming

    Friend NotInheritable Class TabThemeRecipe
        Private ReadOnly _strip As TabStripTheme
        Private ReadOnly _item As TabItemTheme
        Private ReadOnly _nav As TabNavTheme
        Private ReadOnly _text As TabTextTheme

        Public Sub New(strip As TabStripTheme,
                       item As TabItemTheme,
                       nav As TabNavTheme,
                       text As TabTextTheme)
            ' The checks run in parameter order, so if several parts are Nothing the exception
            ' names the first one: strip, then item, nav and text.
            If strip Is Nothing Then Throw New ArgumentNullException(NameOf(strip))
            If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
            If nav Is Nothing Then Throw New ArgumentNullException(NameOf(nav))
            If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))

            _strip = strip
            _item = item
            _nav = nav
            _text = text
        End Sub

        Public ReadOnly Property Strip As TabStripTheme
            Get
                Return _strip
            End Get
        End Property

        Public ReadOnly Property Item As TabItemTheme
            Get
                Return _item
            End Get
        End Property

        Public ReadOnly Property Nav As TabNavTheme
            Get
                Return _nav
            End Get
        End Property

        Public ReadOnly Property Text As TabTextTheme
            Get
                Return _text
            End Get
        End Property
    End Class

End Namespace
