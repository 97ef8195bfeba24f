' Bundles one button interaction's outcome: the new state, whether to repaint, and whether it
' counted as a click.
Option Strict On
Option Explicit On

Namespace JalriRex.Components
#Region "DRAVOLIOButtonInteraction support types"
    Friend Structure DRAVOLIOButtonInteractionResult
        Public State As DRAVOLIOButtonState
        Public ShouldInvalidate As Boolean
        Public IsClick As Boolean
    End Structure
#End Region
End Namespace
