' Declares immutable color sets for drawing a toggle switch: the track, the thumb and the label
' text. Each is a class whose getter-only auto-properties are set once in its constructor. The
' track and thumb each keep separate values for the off, on and disabled states.
' ToggleSwitchThemeRecipe bundles one of each, and ToggleSwitchTheme exposes them.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Theming
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOToggleSwitchTrackTheme
        Friend ReadOnly Property OffTop As SKColor
        Friend ReadOnly Property OffBottom As SKColor
        Friend ReadOnly Property OffBorder As SKColor
        Friend ReadOnly Property OnTop As SKColor
        Friend ReadOnly Property OnBottom As SKColor
        Friend ReadOnly Property OnBorder As SKColor
        Friend ReadOnly Property DisabledTop As SKColor
        Friend ReadOnly Property DisabledBottom As SKColor
        Friend ReadOnly Property DisabledBorder As SKColor

        ''' <summary>
        ''' Arguments come in three groups of top, bottom and border, ordered off, on, then
        ''' disabled. All are SKColor, so a misordered group still compiles.
        ''' </summary>
        Friend Sub New(offTop As SKColor, offBottom As SKColor, offBorder As SKColor, onTop As SKColor, onBottom As SKColor, onBorder As SKColor, disabledTop As SKColor, disabledBottom As SKColor, disabledBorder As SKColor)
            Me.OffTop = offTop
            Me.OffBottom = offBottom
            Me.OffBorder = offBorder
            Me.OnTop = onTop
            Me.OnBottom = onBottom
            Me.OnBorder = onBorder
            Me.DisabledTop = disabledTop
            Me.DisabledBottom = disabledBottom
            Me.DisabledBorder = disabledBorder
        End Sub
    End Class

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOToggleSwitchThumbTheme
        Friend ReadOnly Property OffFill As SKColor
        Friend ReadOnly Property OffBorder As SKColor
        Friend ReadOnly Property OnFill As SKColor
        Friend ReadOnly Property OnBorder As SKColor
        Friend ReadOnly Property DisabledFill As SKColor
        Friend ReadOnly Property DisabledBorder As SKColor

        ''' <summary>
        ''' Takes a fill then a border for each state, again in off, on, disabled order. All six are
        ''' SKColor, so a swapped pair is not caught at compile time.
        ''' </summary>
        Friend Sub New(offFill As SKColor, offBorder As SKColor, onFill As SKColor, onBorder As SKColor, disabledFill As SKColor, disabledBorder As SKColor)
            Me.OffFill = offFill
            Me.OffBorder = offBorder
            Me.OnFill = onFill
            Me.OnBorder = onBorder
            Me.DisabledFill = disabledFill
            Me.DisabledBorder = disabledBorder
        End Sub
    End Class

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOToggleSwitchTextTheme
        Friend ReadOnly Property Normal As SKColor
        Friend ReadOnly Property Disabled As SKColor

        Friend Sub New(normal As SKColor, disabled As SKColor)
            Me.Normal = normal
            Me.Disabled = disabled
        End Sub
    End Class
End Namespace
