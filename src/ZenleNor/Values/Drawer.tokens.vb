' Defines the drawer side panel's fixed sizes, close button geometry, alphas and default strings
' as constants. Nothing here runs code, and the private constructor keeps the type from being
' instantiated.
Option Strict On
Option Explicit On

Namespace ZenleNor.Values
    Friend NotInheritable Class DrawerTokens
        Friend Const MinWidthDip As Single = 260
        Friend Const DefaultWidthDip As Single = 360
        Friend Const MaxWidthDip As Single = 520

        Friend Const MinHeightDip As Single = 240
        ''' <summary>
        ''' Each default sits inside its bounds: width 360 within 260 to 520, and height 420 above
        ''' the 240 minimum. No maximum height is declared here.
        ''' </summary>
        Friend Const DefaultHeightDip As Single = 420

        Friend Const HeaderHeightDip As Single = 56

        Friend Const PaddingLeftDip As Single = 18
        Friend Const PaddingTopDip As Single = 16
        Friend Const PaddingRightDip As Single = 18
        Friend Const PaddingBottomDip As Single = 18

        Friend Const SeparatorStrokeDip As Single = 1

        ''' <summary>
        ''' Taking CloseGlyphInsetDip of 10 off both sides of the 32 dip button leaves 12 dip for
        ''' the glyph. The 32 dip button also fits within the 56 dip HeaderHeightDip.
        ''' </summary>
        Friend Const CloseButtonSizeDip As Single = 32
        Friend Const CloseButtonRightInsetDip As Single = 12
        Friend Const CloseButtonGapDip As Single = 8
        Friend Const CloseButtonRadiusDip As Single = 9
        Friend Const CloseGlyphInsetDip As Single = 10
        Friend Const CloseGlyphStrokeDip As Single = 1.7

        Friend Const TitleTextAlpha As Byte = 245
        Friend Const SeparatorAlpha As Byte = 74
        Friend Const CloseGlyphAlpha As Byte = 230
        Friend Const CloseHoverFillAlpha As Byte = 28
        Friend Const ClosePressedFillAlpha As Byte = 45

        Friend Const DefaultTitle As String = "Details"
        Friend Const DefaultOwnerKey As String = "DRAVOLIO.Drawer"
        ''' <summary>
        ''' This is built at compile time from DefaultOwnerKey as "DRAVOLIO.Drawer.SidePanelContent".
        ''' Changing the key changes this name too.
        ''' </summary>
        Friend Const FloatContentName As String = DefaultOwnerKey & ".SidePanelContent"

        Private Sub New()
        End Sub
    End Class
End Namespace
