' Holds fixed sizes in dip, scale and alpha levels, an item limit and default text for the content
' carousel control, with no logic of its own.
Option Strict On
Option Explicit On
Option Infer Off

Imports System

Namespace ZenleNor.Values
''' <summary>
''' ContentCarouselTokens
''' Chat-safe visual truth for ContentCarousel.
''' 
''' Owns only carousel geometry, visible item count, stage/card drawing values,
''' selected-state feedback, previous/next chrome, indicator dots, and caller-provided
''' label/detail text. Application owns content, images, commands, navigation,
''' autoplay, validation, persistence, and data ownership.
''' </summary>
Friend NotInheritable Class ContentCarouselTokens
    ''' <summary>
    ''' The private constructor prevents instances; only the shared constants are used.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Const MinWidthDip As Single = 520.0F
    Friend Const PreferredWidthDip As Single = 820.0F
    Friend Const MaxWidthDip As Single = 1260.0F
    Friend Const MinHeightDip As Single = 280.0F
    ''' <summary>
    ''' The contract minimums of 260 × 180 dip sit below the regular minimums of 520 × 280 dip.
    ''' </summary>
    Friend Const ContractMinWidthDip As Single = 260.0F
    Friend Const ContractMinHeightDip As Single = 180.0F
    Friend Const PreferredHeightDip As Single = 390.0F
    Friend Const MaxHeightDip As Single = 640.0F
    Friend Const PaddingDip As Single = 16.0F
    Friend Const HeaderHeightDip As Single = 42.0F
    Friend Const FooterHeightDip As Single = 34.0F
    Friend Const StageGapDip As Single = 12.0F
    Friend Const CardRadiusDip As Single = 20.0F
    Friend Const CardPaddingDip As Single = 18.0F
    ''' <summary>
    ''' Example: at 0.76 a card 300 dip wide becomes 228 dip.
    ''' </summary>
    Friend Const SideCardScale As Single = 0.76F
    ''' <summary>
    ''' Side cards use a higher fill alpha, 56, than the center card, 36.
    ''' </summary>
    Friend Const SideCardAlpha As Byte = 56
    Friend Const CenterCardAlpha As Byte = 36
    Friend Const CardStrokeAlpha As Byte = 64
    Friend Const CardSelectedStrokeAlpha As Byte = 150
    Friend Const StageFillAlpha As Byte = 24
    Friend Const SideCardStrokeAlpha As Byte = 40
    Friend Const SideCardTextAlpha As Byte = 176
    Friend Const NavButtonSizeDip As Single = 34.0F
    ''' <summary>
    ''' A radius of 17 dip is half the 34-dip button size, so the button is drawn as a circle.
    ''' </summary>
    Friend Const NavButtonRadiusDip As Single = 17.0F
    Friend Const NavButtonAlpha As Byte = 34
    Friend Const NavButtonHoverAlpha As Byte = 62
    Friend Const NavButtonPressedAlpha As Byte = 90
    Friend Const IndicatorSizeDip As Single = 6.0F
    ''' <summary>
    ''' The selected indicator is 18 dip wide, three times the 6-dip size of an unselected dot.
    ''' </summary>
    Friend Const IndicatorSelectedWidthDip As Single = 18.0F
    Friend Const IndicatorGapDip As Single = 6.0F
    Friend Const IndicatorAlpha As Byte = 76
    Friend Const IndicatorSelectedAlpha As Byte = 180
    Friend Const TextAlpha As Byte = 232
    Friend Const MutedTextAlpha As Byte = 164
    Friend Const DetailTextAlpha As Byte = 150
    Friend Const EmptyTextAlpha As Byte = 132
    Friend Const MaxItems As Integer = 64
    Friend Const DefaultTitle As String = "Content carousel"
    Friend Const EmptyCarouselText As String = "No carousel items yet"
    Friend Const DefaultItemTitle As String = "Untitled item"
    Friend Const BoundaryText As String = "Visual content carousel only • app owns content and data"
End Class
End Namespace
