' Groups fixed layout, alpha and name constants for a callout surface into one type. Every member
' is a Const, so its value is compiled into each place that reads it, and the private constructor
' stops anyone from creating an instance.
Option Strict On
Option Explicit On

Namespace ZenleNor.Values
    Friend NotInheritable Class CalloutTokens
        Friend Const MinWidthDip As Single = 220
        Friend Const MaxWidthDip As Single = 360
        ''' <summary>
        ''' 320 lies inside the 220 to 360 band set by MinWidthDip and MaxWidthDip, so keep the
        ''' default within that band if either bound changes.
        ''' </summary>
        Friend Const DefaultWidthDip As Single = 320
        Friend Const MinHeightDip As Single = 72
        Friend Const MaxHeightDip As Single = 220
        Friend Const PaddingLeftDip As Single = 16
        Friend Const PaddingTopDip As Single = 13
        Friend Const PaddingRightDip As Single = 16
        Friend Const PaddingBottomDip As Single = 14
        Friend Const TitleMessageGapDip As Single = 5
        Friend Const ArrowSizeDip As Single = 10
        Friend Const PlacementGapDip As Single = 8
        Friend Const DefaultOwnerKey As String = "DRAVOLIO.Popover"
        ''' <summary>
        ''' This resolves at compile time to "DRAVOLIO.Popover.CalloutContent", which differs from the
        ''' drawer's name.
        ''' </summary>
        Friend Const FloatContentName As String = DefaultOwnerKey & ".CalloutContent"
        Friend Const TitleTextAlpha As Byte = 245
        Friend Const MessageTextAlpha As Byte = 218
        Friend Const ArrowAlpha As Byte = 255

        Private Sub New()
        End Sub
    End Class
End Namespace
