' Holds header, glyph, padding and separator constants for an expander as compile-time values in a
' type that cannot be instantiated. The EditorBrowsable attribute marks the type as advanced for
' editor member lists.
Option Strict On
Option Explicit On

Namespace ZenleNor.Values
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class ExpanderTokens
        Friend Const HeaderHeightDip As Single = 42
        Friend Const MinWidthDip As Single = 220
        Friend Const DefaultExpandedHeightDip As Single = 180
        Friend Const HeaderPaddingLeftDip As Single = 14
        Friend Const HeaderPaddingRightDip As Single = 14
        ''' <summary>
        ''' GlyphSizeDip of 10 is half of GlyphSlotDip, so the glyph fits inside its 20 dip slot
        ''' with 10 dip to spare.
        ''' </summary>
        Friend Const GlyphSlotDip As Single = 20
        Friend Const GlyphTextGapDip As Single = 8
        Friend Const GlyphSizeDip As Single = 10
        Friend Const GlyphStrokeDip As Single = 1.65
        Friend Const PaddingLeftDip As Single = 16
        Friend Const PaddingTopDip As Single = 12
        Friend Const PaddingRightDip As Single = 16
        Friend Const PaddingBottomDip As Single = 16
        Friend Const SeparatorInsetDip As Single = 12
        Friend Const SeparatorStrokeDip As Single = 1
        Friend Const SeparatorAlpha As Byte = 26
        Friend Const TitleTextAlpha As Byte = 244
        Friend Const GlyphAlpha As Byte = 220
        Friend Const DefaultTitle As String = "Details"

        Private Sub New()
        End Sub
    End Class
End Namespace
