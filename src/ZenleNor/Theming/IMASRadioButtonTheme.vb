' A radio button theme made of two read-only groups, one for text and one for selection.
Imports System.ComponentModel

Namespace ZenleNor.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASRadioButtonTheme
        ReadOnly Property Text As DRAVOLIORadioButtonTextTheme
        ReadOnly Property Selection As DRAVOLIORadioButtonSelectionTheme
    End Interface
End Namespace
