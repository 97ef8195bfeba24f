' Holds fixed sizes in dip for expanded and compact layouts, item limits, alpha levels and default
' text for the navigation rail control, with no logic of its own.
Option Strict On
Option Explicit On
Option Infer Off

Imports System

Namespace ZenleNor.Values
''' <summary>
''' NavigationRailTokens
''' Chat-safe visual truth for NavigationRail.
'''
''' Owns only rail geometry, compact state geometry, item rows, glyphs, badges,
''' selected-state visuals, caller-provided labels, and static boundary text.
''' The application owns routing, navigation state, page content, icons, counts,
''' permissions, persistence, commands, and lifecycle ownership.
''' </summary>
Friend NotInheritable Class NavigationRailTokens
    ''' <summary>
    ''' The private constructor prevents instances; only the shared constants are used.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Const MinWidthDip As Single = 96.0F
    Friend Const PreferredWidthDip As Single = 276.0F
    Friend Const MaxWidthDip As Single = 360.0F
    Friend Const MinHeightDip As Single = 280.0F
    Friend Const PreferredHeightDip As Single = 560.0F
    Friend Const PaddingDip As Single = 14.0F
    Friend Const HeaderHeightDip As Single = 56.0F
    Friend Const FooterHeightDip As Single = 30.0F
    Friend Const ItemHeightDip As Single = 46.0F
    Friend Const ItemGapDip As Single = 7.0F
    Friend Const ItemRadiusDip As Single = 16.0F
    Friend Const ItemPaddingDip As Single = 10.0F
    Friend Const GlyphBoxSizeDip As Single = 30.0F
    Friend Const GlyphRadiusDip As Single = 12.0F
    Friend Const BadgeMinWidthDip As Single = 26.0F
    Friend Const BadgeHeightDip As Single = 20.0F
    ''' <summary>
    ''' A 10-dip radius is half the 20-dip badge height, which gives the badge fully rounded ends.
    ''' </summary>
    Friend Const BadgeRadiusDip As Single = 10.0F
    Friend Const SelectedRailWidthDip As Single = 3.0F
    ''' <summary>
    ''' The 84-dip compact width is below the 96-dip MinWidthDip but above both contract minimums,
    ''' 64 and 72 dip.
    ''' </summary>
    Friend Const CompactWidthDip As Single = 84.0F
    Friend Const ContractCompactMinWidthDip As Single = 64.0F
    Friend Const ContractExpandedMinWidthDip As Single = 72.0F
    Friend Const ContractMinHeightDip As Single = 160.0F
    Friend Const MaxItems As Integer = 48
    ''' <summary>
    ''' Nine visible items with eight gaps take 9 × 46 + 8 × 7 = 470 dip.
    ''' </summary>
    Friend Const MaxVisibleItems As Integer = 9
    Friend Const TextAlpha As Byte = 232
    Friend Const MutedTextAlpha As Byte = 160
    Friend Const EmptyTextAlpha As Byte = 132
    ''' <summary>
    ''' Item alpha rises from fill 20 to hover 34, pressed 58 and selected 78, with the stroke at
    ''' 46.
    ''' </summary>
    Friend Const ItemFillAlpha As Byte = 20
    Friend Const ItemHoverAlpha As Byte = 34
    Friend Const ItemPressedAlpha As Byte = 58
    Friend Const ItemSelectedAlpha As Byte = 78
    Friend Const ItemStrokeAlpha As Byte = 46
    Friend Const HeaderChipFillAlpha As Byte = 30
    Friend Const FooterFillAlpha As Byte = 14
    Friend Const GlyphFillAlpha As Byte = 32
    Friend Const BadgeFillAlpha As Byte = 46
    Friend Const DefaultTitle As String = "Navigation"
    Friend Const DefaultItemLabel As String = "Item"
    Friend Const EmptyRailText As String = "No navigation items yet"
    Friend Const BoundaryText As String = "Visual navigation rail only • app owns routing and content"
End Class
End Namespace
