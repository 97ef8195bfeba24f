' Defines the immutable structures that describe an input box: border colors, hover, pressed,
' focused and disabled state values, top, mid and bottom surface colors, and text colors. Each
' structure is filled once by its constructor and then only read. As value types they are copied
' whole wherever they are assigned or passed, so no two holders share one instance.
Imports System.ComponentModel
Imports SkiaSharp

Namespace ZenleNor.Theming
<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend Structure DRAVOLIOInputBorderTheme
    ''' <summary>
    ''' All six parameters are SKColor, so positional arguments in the wrong order still compile;
    ''' named arguments keep the mapping straight.
    ''' </summary>
    Friend Sub New(hairline As SKColor,
                   outer As SKColor,
                   innerHighlight As SKColor,
                   readOnlyBorder As SKColor,
                   disabledBorder As SKColor,
                   focusBase As SKColor)

        Me.Hairline = hairline
        Me.Outer = outer
        Me.InnerHighlight = innerHighlight
        Me.ReadOnlyBorder = readOnlyBorder
        Me.DisabledBorder = disabledBorder
        Me.FocusBase = focusBase
    End Sub

    Friend ReadOnly Hairline As SKColor
    Friend ReadOnly Outer As SKColor
    Friend ReadOnly InnerHighlight As SKColor
    Friend ReadOnly ReadOnlyBorder As SKColor
    Friend ReadOnly DisabledBorder As SKColor
    Friend ReadOnly FocusBase As SKColor
End Structure

<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend Structure DRAVOLIOInputStateTheme
    ''' <summary>
    ''' Hover, pressed and focused take MelneZaThemeState, while DisabledFill takes
    ''' MelneZaThemeLayer. Because the types differ, the disabled argument cannot be swapped
    ''' with the others by mistake.
    ''' </summary>
    Friend Sub New(hover As MelneZaThemeState,
                   pressed As MelneZaThemeState,
                   focused As MelneZaThemeState,
                   disabledFill As MelneZaThemeLayer)
        ' No checks run here: the state and layer values are stored exactly as passed.
        Me.Hover = hover
        Me.Pressed = pressed
        Me.Focused = focused
        Me.DisabledFill = disabledFill
    End Sub

    Friend ReadOnly Hover As MelneZaThemeState
    Friend ReadOnly Pressed As MelneZaThemeState
    Friend ReadOnly Focused As MelneZaThemeState
    Friend ReadOnly DisabledFill As MelneZaThemeLayer
End Structure

<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend Structure DRAVOLIOInputSurfaceTheme
    ''' <summary>
    ''' Takes two sets of top, mid and bottom colors, one for the normal surface and one for the
    ''' read-only surface, plus a separate MaterialWash color. All seven are SKColor, so argument
    ''' order is not checked by the compiler.
    ''' </summary>
    Friend Sub New(top As SKColor,
                   mid As SKColor,
                   bot As SKColor,
                   materialWash As SKColor,
                   readOnlyTop As SKColor,
                   readOnlyMid As SKColor,
                   readOnlyBot As SKColor)

        Me.Top = top
        Me.Mid = mid
        Me.Bot = bot
        Me.MaterialWash = materialWash
        Me.ReadOnlyTop = readOnlyTop
        Me.ReadOnlyMid = readOnlyMid
        Me.ReadOnlyBot = readOnlyBot
    End Sub

    Friend ReadOnly Top As SKColor
    Friend ReadOnly Mid As SKColor
    Friend ReadOnly Bot As SKColor
    Friend ReadOnly MaterialWash As SKColor
    Friend ReadOnly ReadOnlyTop As SKColor
    Friend ReadOnly ReadOnlyMid As SKColor
    Friend ReadOnly ReadOnlyBot As SKColor
End Structure

<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend Structure DRAVOLIOInputTextTheme
    ''' <summary>
    ''' The parameter names end in Col but the fields drop it, except readOnlyCol, which lands in
    ''' ReadOnlyText.
    ''' </summary>
    Friend Sub New(normalCol As SKColor,
                   disabledCol As SKColor,
                   placeholderCol As SKColor,
                   readOnlyCol As SKColor)
        Me.Normal = normalCol
        Me.Disabled = disabledCol
        Me.Placeholder = placeholderCol
        Me.ReadOnlyText = readOnlyCol
    End Sub

    Friend ReadOnly Normal As SKColor
    Friend ReadOnly Disabled As SKColor
    Friend ReadOnly Placeholder As SKColor
    Friend ReadOnly ReadOnlyText As SKColor
End Structure
End Namespace
