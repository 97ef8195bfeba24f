' Shared tokens for the popup lists ("fensters"), the scrollbar inside the
' fenster popup, and the popup fade helpers.

Option Strict On
Option Explicit On

Namespace ZenleNor.Values

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class FensterTokens
        ' — Shared list sizing —
        Friend Const MaxVisibleRows As Integer = 9
        Friend Const OuterPad As Single = 8

        ' — Inline scrollbar —
        Friend Const ScrollbarWidth As Single = 10
        Friend Const ScrollbarInset As Single = 7
        Friend Const ScrollbarInputHitSlopDip As Single = 4
        Friend Const ScrollbarThumbMinH As Single = 34
        Friend Const ScrollbarTrackAlpha As Byte = 18
        Friend Const ScrollbarThumbAlpha As Byte = 85
        Friend Const ScrollbarThumbHoverAlpha As Byte = 120
        Friend Const ScrollbarThumbRadius As Single = 8
        ''' <summary>
        ''' The F suffix makes the literal Single.
        ''' </summary>
        Friend Const RegionRadiusMul As Single = 1.25F
        ''' <summary>
        ''' These two values are Double while the sizes are Single. The 0.01 tolerance is ten times
        ''' smaller than FadeOutsideClickMinOpacity 0.1.
        ''' </summary>
        Friend Const FadeCloseOpacityEps As Double = 0.01
        Friend Const FadeOutsideClickMinOpacity As Double = 0.1
        Friend Const ScrollbarGapDip As Single = 3

        Private Sub New()
        End Sub
    End Class

End Namespace
