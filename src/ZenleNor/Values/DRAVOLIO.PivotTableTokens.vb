' Collects the fixed sizes, limits, alpha bytes and header captions for a pivot table grid with a
' row-header column, value columns and a total column. The class holds constants only and blocks
' instantiation through its private constructor.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Values

    Friend NotInheritable Class PivotTableTokens
        Friend Const MinWidthDip As Single = 620.0F
        Friend Const PreferredWidthDip As Single = 920.0F
        Friend Const MaxWidthDip As Single = 1400.0F
        Friend Const MinHeightDip As Single = 340.0F
        Friend Const PreferredHeightDip As Single = 500.0F
        Friend Const PaddingDip As Single = 16.0F
        Friend Const HeaderHeightDip As Single = 42.0F
        Friend Const FooterHeightDip As Single = 26.0F
        Friend Const GridHeaderHeightDip As Single = 34.0F
        Friend Const RowHeightDip As Single = 36.0F
        Friend Const RowGapDip As Single = 4.0F
        Friend Const GridRadiusDip As Single = 18.0F
        Friend Const CellRadiusDip As Single = 12.0F
        Friend Const CellPaddingDip As Single = 12.0F
        Friend Const RowHeaderMinWidthDip As Single = 210.0F
        ''' <summary>
        ''' This is a fraction of the width, not a size. At the preferred 920 it gives 0.32 × 920 =
        ''' 294.4, above the 210 floor; at the minimum 620 it gives 198.4, below that floor.
        ''' </summary>
        Friend Const RowHeaderPreferredRatio As Single = 0.32F
        Friend Const TotalColumnWidthDip As Single = 118.0F
        Friend Const MaxVisibleColumns As Integer = 5
        ''' <summary>
        ''' Nine visible rows of 36 with eight gaps of 4 take 9×36 + 8×4 = 356, out of up to 256
        ''' stored rows.
        ''' </summary>
        Friend Const MaxVisibleRows As Integer = 9
        Friend Const MaxRows As Integer = 256
        Friend Const MaxColumns As Integer = 24
        Friend Const TextAlpha As Byte = 232
        Friend Const MutedTextAlpha As Byte = 164
        Friend Const EmptyTextAlpha As Byte = 132
        Friend Const GridFillAlpha As Byte = 18
        Friend Const GridStrokeAlpha As Byte = 48
        Friend Const HeaderFillAlpha As Byte = 24
        Friend Const HeaderStrokeAlpha As Byte = 50
        ''' <summary>
        ''' Cell alphas step through 34, 58 and 78 for hover, pressed and selected, over a grid fill
        ''' of 18.
        ''' </summary>
        Friend Const CellHoverAlpha As Byte = 34
        Friend Const CellPressedAlpha As Byte = 58
        Friend Const CellSelectedAlpha As Byte = 78
        Friend Const CellStrokeAlpha As Byte = 38
        Friend Const TotalFillAlpha As Byte = 32
        Friend Const DividerAlpha As Byte = 34
        Friend Const DefaultTitle As String = "Pivot table"
        Friend Const DefaultColumnHeader As String = "Column"
        Friend Const DefaultRowLabel As String = "Row"
        Friend Const RowHeaderText As String = "Group"
        Friend Const TotalHeaderText As String = "Total"
        Friend Const EmptyPivotText As String = "No pivot rows yet"

        Private Sub New()
        End Sub
    End Class

End Namespace
