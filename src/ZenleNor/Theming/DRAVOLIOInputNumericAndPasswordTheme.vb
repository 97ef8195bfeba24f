' Holds the glyph and separator colors for numeric and password inputs as two immutable
' structures. The password set adds an active glyph color that the numeric set does not have.
Imports System.ComponentModel
Imports SkiaSharp

Namespace ZenleNor.Theming
<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend Structure DRAVOLIOInputNumericTheme
    ''' <summary>
    ''' The fields are ReadOnly, so they can only be set here. A structure made with no arguments
    ''' keeps the default SKColor in all three fields.
    ''' </summary>
    Friend Sub New(separator As SKColor,
                   glyph As SKColor,
                   disabledGlyph As SKColor)
        Me.Separator = separator
        Me.Glyph = glyph
        Me.DisabledGlyph = disabledGlyph
    End Sub

    Friend ReadOnly Separator As SKColor
    Friend ReadOnly Glyph As SKColor
    Friend ReadOnly DisabledGlyph As SKColor
End Structure

<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend Structure DRAVOLIOInputPasswordTheme
    Friend Sub New(separator As SKColor,
                   glyph As SKColor,
                   activeGlyph As SKColor,
                   disabledGlyph As SKColor)
        Me.Separator = separator
        Me.Glyph = glyph
        Me.ActiveGlyph = activeGlyph
        Me.DisabledGlyph = disabledGlyph
    End Sub

    Friend ReadOnly Separator As SKColor
    Friend ReadOnly Glyph As SKColor
    Friend ReadOnly ActiveGlyph As SKColor
    Friend ReadOnly DisabledGlyph As SKColor
End Structure
End Namespace
