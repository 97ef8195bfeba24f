' Holds fixed sizes in dip, pane width ratios, item and text limits, alpha levels and default text
' for the master/detail control, with no logic of its own.
Option Strict On
Option Explicit On
Option Infer Off

Imports System

Namespace ZenleNor.Values
''' <summary>
''' MasterDetailViewTokens
''' Chat-safe visual truth for MasterDetailView.
'''
''' Owns only master/detail geometry: master pane, detail pane, item rows, selected
''' state feedback, empty state, and caller-provided detail text. The application
''' owns data loading, list activation, routing, dirty/save state, and commands.
''' </summary>
Friend NotInheritable Class MasterDetailViewTokens
    ''' <summary>
    ''' The private constructor prevents instances; only the shared constants are used.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Const MinWidthDip As Single = 420.0F
    Friend Const PreferredWidthDip As Single = 820.0F
    Friend Const MaxWidthDip As Single = 1280.0F
    Friend Const MinHeightDip As Single = 320.0F
    ''' <summary>
    ''' The contract minimums of 260 × 200 dip sit below the regular minimums of 420 × 320 dip.
    ''' </summary>
    Friend Const ContractMinWidthDip As Single = 260.0F
    Friend Const ContractMinHeightDip As Single = 200.0F
    Friend Const PreferredHeightDip As Single = 520.0F
    Friend Const PaddingDip As Single = 16.0F
    Friend Const HeaderHeightDip As Single = 46.0F
    Friend Const FooterHeightDip As Single = 28.0F
    Friend Const PaneGapDip As Single = 12.0F
    Friend Const PanePaddingDip As Single = 10.0F
    Friend Const DetailPaddingDip As Single = 18.0F
    Friend Const DetailGapDip As Single = 14.0F
    Friend Const DetailLineHeightDip As Single = 24.0F
    Friend Const MasterMinWidthDip As Single = 220.0F
    ''' <summary>
    ''' Example: 0.34 of the 820-dip preferred width is 278.8 dip. At the 420-dip minimum width the
    ''' same ratio gives 142.8 dip, below the 220-dip MasterMinWidthDip.
    ''' </summary>
    Friend Const MasterWidthRatio As Single = 0.34F
    ''' <summary>
    ''' At 420 dip this upper ratio allows 184.8 dip, which is also below MasterMinWidthDip.
    ''' </summary>
    Friend Const MasterMaxRatio As Single = 0.44F
    Friend Const PaneRadiusDip As Single = 18.0F
    ''' <summary>
    ''' Seven visible items with six gaps take 7 × 64 + 6 × 8 = 496 dip.
    ''' </summary>
    Friend Const ItemHeightDip As Single = 64.0F
    Friend Const ItemGapDip As Single = 8.0F
    Friend Const ItemPaddingDip As Single = 12.0F
    Friend Const ItemRadiusDip As Single = 14.0F
    Friend Const BadgeMinWidthDip As Single = 40.0F
    Friend Const BadgeMaxWidthDip As Single = 86.0F
    Friend Const MaxItems As Integer = 96
    Friend Const MaxVisibleItems As Integer = 7
    ''' <summary>
    ''' Seven lines of up to 78 characters allow at most 546 characters of detail text.
    ''' </summary>
    Friend Const MaxDetailLines As Integer = 7
    Friend Const DetailLineMaxChars As Integer = 78
    Friend Const TextAlpha As Byte = 232
    Friend Const MutedTextAlpha As Byte = 158
    Friend Const DetailTextAlpha As Byte = 218
    Friend Const EmptyTextAlpha As Byte = 132
    ''' <summary>
    ''' The detail pane fill, 22, is slightly stronger than the master pane fill, 18. Item alpha
    ''' rises from 12 to 36, 54 and 70 for the hover, pressed and selected states.
    ''' </summary>
    Friend Const MasterPaneFillAlpha As Byte = 18
    Friend Const DetailPaneFillAlpha As Byte = 22
    Friend Const PaneStrokeAlpha As Byte = 46
    Friend Const ItemFillAlpha As Byte = 12
    Friend Const ItemHoverAlpha As Byte = 36
    Friend Const ItemPressedAlpha As Byte = 54
    Friend Const ItemSelectedAlpha As Byte = 70
    Friend Const ItemSelectedStrokeAlpha As Byte = 116
    Friend Const BadgeFillAlpha As Byte = 58
    Friend Const DefaultTitle As String = "Master detail"
    Friend Const DefaultItemTitle As String = "Item"
    Friend Const DefaultDetailText As String = "Select a master item to review its product-facing details. Applications own data loading and actions."
    Friend Const EmptyMasterText As String = "No master items yet"
    Friend Const EmptyDetailText As String = "Select an item to see details"
    Friend Const DetailEyebrowText As String = "Detail preview"
    Friend Const BoundaryText As String = "Visual master/detail surface only • application owns data, routing, and actions"
End Class
End Namespace
