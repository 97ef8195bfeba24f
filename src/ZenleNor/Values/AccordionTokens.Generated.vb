' Holds fixed size constants, in DIP, for an accordion; the private constructor prevents
' instances.
Imports System.ComponentModel

Namespace ZenleNor.Values

<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class AccordionTokens
    Friend Const MinWidthDip As Single = 240
    Friend Const EmptyHeightDip As Single = 42
    Friend Const SectionGapDip As Single = 8

    Private Sub New()
    End Sub

End Class

End Namespace
