' Public geometry, stroke and alpha constants for the group box frame. They cover two title
' layouts: a header band with a badge, and a floating title with its own insets and cut padding.
' Being Public constants, the values are compiled into referencing assemblies.
Imports System.Diagnostics.CodeAnalysis

' Theme-level definitions for control classes in Theme/Controls/.
Namespace JalriRex.Values
' Owner of GroupBox framing (title plate, surfaces, separators).
Public NotInheritable Class GroupBoxTokens
    Public Const HeaderHeight As Single = 34.0F
    ''' <summary>
    ''' The side padding is symmetric at 14, with 12 at the top and 14 at the bottom.
    ''' </summary>
    Public Const PaddingLeft As Single = 14.0F
    Public Const PaddingTop As Single = 12.0F
    Public Const PaddingRight As Single = 14.0F
    Public Const PaddingBottom As Single = 14.0F
    Public Const TitleInsetX As Single = 14.0F
    Public Const TitlePadX As Single = 10.0F
    Public Const TitlePadY As Single = 4.0F
    Public Const BorderStrokeDip As Single = 1.0F
    Public Const InnerStrokeDip As Single = 1.0F
    ''' <summary>
    ''' The header badge has a minimum width of 42 and a height of 24, inside a header of height 34.
    ''' </summary>
    Public Const HeaderBadgeMinWidth As Single = 42.0F
    Public Const HeaderBadgeHeight As Single = 24.0F
    Public Const FloatingTitlePadX As Single = 7.0F
    Public Const FloatingTitleHeight As Single = 19.0F
    ''' <summary>
    ''' The floating title has a left inset of 18 and a right inset of 12. Its cut padding is 4
    ''' horizontally and 2 above and below.
    ''' </summary>
    Public Const FloatingTitleInsetX As Single = 18.0F
    Public Const FloatingTitleRightInset As Single = 12.0F
    Public Const FloatingTitleCutPadX As Single = 4.0F
    Public Const FloatingTitleCutPadTop As Single = 2.0F
    Public Const FloatingTitleCutPadBottom As Single = 2.0F
    Public Const FloatingTitleDefaultLift As Single = 0.38F
    Public Const TitlePlateBlurSigma As Single = 1.2F
    Public Const TitlePlateHighlightOffsetY As Single = 1.4F
    Public Const TitlePlateShadowLiftY As Single = 0.2F
    Public Const PlainSurfaceOuterStrokeDip As Single = 1.0F
    Public Const PlainSurfaceInnerInsetDip As Single = 1.0F
    Public Const PlainSurfaceInnerStrokeDip As Single = 0.65F
    Public Const SeparatorInsetX As Single = 12.0F
    ''' <summary>
    ''' SeparatorAlpha is a Byte, so 18 is on a 0–255 scale. The separator is inset 12 horizontally.
    ''' </summary>
    Public Const SeparatorAlpha As Byte = 18

    Private Sub New()
    End Sub
End Class
End Namespace
