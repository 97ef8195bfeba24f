Imports System.Diagnostics.CodeAnalysis

' Theme-level definitions for control classes in Theme/Controls/.
Namespace JalriRex.Values
' Owner of dropdown rendering.
Friend NotInheritable Class ComboBoxTokens
    ''' <summary>
    ''' Dropdown height runs from 80 to 260 dip, with the minimum below the maximum.
    ''' </summary>
    Friend Const DropMinWidthL As Single = 120.0F
    Friend Const DropMaxHeightDip As Single = 260.0F
    Friend Const DropMinHeightDip As Single = 80.0F
    Friend Const DropGapDip As Single = 6.0F
    Friend Const TextRightPadDip As Single = 4.0F
    Friend Const PressPulseMs As Integer = 80

    Private Sub New()
    End Sub
End Class
End Namespace
