' Groups popup display constants in a class that cannot be created or subclassed. Because they are
' Public constants, their values are compiled into referencing assemblies, which must be rebuilt
' to pick up changes.
Namespace JalriRex.Values
' Display constants for popup rendering.  Interaction behaviour belongs to
' JalriRex.Values.InteractionTokens.
Public NotInheritable Class FensterTokens
    Public Const MaxVisibleRows As Integer = 9
    Public Const OuterPad As Single = 8.0F
    Public Const ScrollbarWidth As Single = 10.0F
    Public Const ScrollbarInset As Single = 7.0F
    ''' <summary>
    ''' The thumb has a minimum height of 34. Its Byte alphas rise from 85 at rest to 120 on hover,
    ''' over a track alpha of 18.
    ''' </summary>
    Public Const ScrollbarThumbMinH As Single = 34.0F
    Public Const ScrollbarTrackAlpha As Byte = 18
    Public Const ScrollbarThumbAlpha As Byte = 85
    Public Const ScrollbarThumbHoverAlpha As Byte = 120
    Public Const ScrollbarThumbRadius As Single = 8.0F
    Public Const RegionRadiusMul As Single = 1.25F
    ''' <summary>
    ''' The opacity thresholds are Double, unlike the Single geometry. The close epsilon of 0.01
    ''' sits below the outside-click minimum of 0.1.
    ''' </summary>
    Public Const FadeCloseOpacityEps As Double = 0.01
    Public Const FadeOutsideClickMinOpacity As Double = 0.1
    Public Const ScrollbarGapDip As Single = 3.0F

    Private Sub New()
    End Sub
End Class
End Namespace
