' Holds the search icon color and its disabled variant in an immutable structure whose fields are
' set only by its constructor.
Imports System.ComponentModel
Imports SkiaSharp

Namespace ZenleNor.Theming
<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend Structure DRAVOLIOInputSearchTheme
    Friend Sub New(icon As SKColor,
                   disabledIcon As SKColor)
        Me.Icon = icon
        Me.DisabledIcon = disabledIcon
    End Sub

    Friend ReadOnly Icon As SKColor
    Friend ReadOnly DisabledIcon As SKColor
End Structure
End Namespace
