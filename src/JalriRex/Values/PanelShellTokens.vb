' Padding, header height and header edge and gap constants for panel shells in Compact, Normal and
' Comfortable densities, plus extra Thin and Hero header heights.
Imports System.Diagnostics.CodeAnalysis

Namespace JalriRex.Values
Friend NotInheritable Class PanelShellTokens
    ''' <summary>
    ''' Padding grows by 4 per density step on both axes: 16 by 12, then 20 by 16, then 24 by 20.
    ''' </summary>
    Friend Const PaddingXCompactDip As Single = 16.0F
    Friend Const PaddingYCompactDip As Single = 12.0F
    Friend Const PaddingXNormalDip As Single = 20.0F
    Friend Const PaddingYNormalDip As Single = 16.0F
    Friend Const PaddingXComfortableDip As Single = 24.0F
    Friend Const PaddingYComfortableDip As Single = 20.0F
    ''' <summary>
    ''' Header heights rise from Thin to Hero: 34, 42, 52, 62 and 76.
    ''' </summary>
    Friend Const HeaderThinHeightDip As Single = 34.0F
    Friend Const HeaderCompactHeightDip As Single = 42.0F
    Friend Const HeaderNormalHeightDip As Single = 52.0F
    Friend Const HeaderComfortableHeightDip As Single = 62.0F
    Friend Const HeaderHeroHeightDip As Single = 76.0F
    Friend Const HeaderEdgeCompactDip As Single = 14.0F
    Friend Const HeaderEdgeNormalDip As Single = 18.0F
    Friend Const HeaderEdgeComfortableDip As Single = 22.0F
    Friend Const HeaderGapCompactDip As Single = 9.0F
    Friend Const HeaderGapNormalDip As Single = 11.0F
    Friend Const HeaderGapComfortableDip As Single = 14.0F

    Private Sub New()
    End Sub
End Class
End Namespace
