Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel

Namespace ZenleNor.Icons
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Enum DRAVOLIOIconStyle
        ''' <summary>
        ''' Outline takes the implicit value 0, so a default style is Outline.
        ''' </summary>
        Outline
        Colored
    End Enum
End Namespace
