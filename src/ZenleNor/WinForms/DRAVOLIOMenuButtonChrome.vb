' Bundles seven colors for a menu button, set once in the constructor and exposed as read-only
' properties.
Namespace ZenleNor.WinForms

    Friend NotInheritable Class DRAVOLIOMenuButtonChrome

        ''' <summary>
        ''' All seven parameters share the Color type and are positional, so a swapped pair compiles
        ''' and lands in the wrong property.
        ''' </summary>
        Friend Sub New(fillTop As Color, fillBottom As Color, border As Color, wash As Color, text As Color, glyph As Color, focusRing As Color)
            Me.FillTop = fillTop
            Me.FillBottom = fillBottom
            Me.Border = border
            Me.Wash = wash
            Me.Text = text
            Me.Glyph = glyph
            Me.FocusRing = focusRing
        End Sub

        Friend ReadOnly Property FillTop As Color
        Friend ReadOnly Property FillBottom As Color
        Friend ReadOnly Property Border As Color
        Friend ReadOnly Property Wash As Color
        Friend ReadOnly Property Text As Color
        Friend ReadOnly Property Glyph As Color
        Friend ReadOnly Property FocusRing As Color

    End Class

End Namespace
