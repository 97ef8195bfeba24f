' Radio button geometry and state alphas: an outer size of 18 with a dot of 7, a minimum row
' height of 24, and a shadow switched off by constant.
Imports System.Diagnostics.CodeAnalysis

' Theme-level definitions for control classes in Theme/Controls/.
Namespace JalriRex.Values
' Owner of RadioButton geometry and rendering.
Friend NotInheritable Class RadioButtonTokens
    Friend Const OuterSize As Single = 18.0F
    Friend Const MinHeight As Single = 24.0F
    Friend Const LabelGap As Single = 8.0F
    Friend Const TextPadRight As Single = 4.0F
    Friend Const DotSize As Single = 7.0F
    ''' <summary>
    ''' Scaling the dot of 7 by the pressed factor 0.94 gives 6.58.
    ''' </summary>
    Friend Const DotPressedScale As Single = 0.94F
    ''' <summary>
    ''' The checked fill (52), ring (88) and disabled dot (120) alphas are Byte values on a 0–255
    ''' scale.
    ''' </summary>
    Friend Const CheckedFillAlpha As Byte = 52
    Friend Const CheckedRingAlpha As Byte = 88
    Friend Const DotDisabledAlpha As Byte = 120
    Friend Const TextScale As Single = 1.0F
    Friend Const FocusRingInset As Single = 0.0F
    Friend Const FocusRingWidth As Single = 1.05F
    Friend Const ShadowEnabled As Boolean = False

    Private Sub New()
    End Sub
End Class
End Namespace
