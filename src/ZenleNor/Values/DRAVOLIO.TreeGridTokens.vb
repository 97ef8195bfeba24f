' Defines fixed sizes, limits, alpha bytes and captions for a tree grid with an indented label
' column and value columns. It does nothing at run time, and the private constructor keeps it from
' being instantiated.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Values

    Friend NotInheritable Class TreeGridTokens
        Friend Const MinWidthDip As Single = 600.0F
        Friend Const PreferredWidthDip As Single = 900.0F
        Friend Const MaxWidthDip As Single = 1360.0F
        Friend Const MinHeightDip As Single = 340.0F
        Friend Const PreferredHeightDip As Single = 500.0F
        Friend Const PaddingDip As Single = 16.0F
        Friend Const HeaderHeightDip As Single = 42.0F
        Friend Const FooterHeightDip As Single = 26.0F
        Friend Const GridHeaderHeightDip As Single = 34.0F
        Friend Const RowHeightDip As Single = 36.0F
        Friend Const RowGapDip As Single = 4.0F
        Friend Const RowRadiusDip As Single = 12.0F
        Friend Const GridRadiusDip As Single = 18.0F
        Friend Const CellPaddingDip As Single = 12.0F
        ''' <summary>
        ''' At 18 per step, three steps of indent come to 3 × 18 = 54.
        ''' </summary>
        Friend Const TreeIndentDip As Single = 18.0F
        Friend Const ExpanderSizeDip As Single = 14.0F
        Friend Const LabelColumnMinWidthDip As Single = 230.0F
        ''' <summary>
        ''' At the preferred 900 width this ratio gives 0.38 × 900 = 342, above the 230 floor. At
        ''' the 600 minimum it gives 228, just under that floor.
        ''' </summary>
        Friend Const LabelColumnPreferredRatio As Single = 0.38F
        Friend Const MaxVisibleValueColumns As Integer = 4
        ''' <summary>
        ''' Nine visible rows of 36 with eight gaps of 4 take 356, while up to 384 rows and 12
        ''' columns may be held.
        ''' </summary>
        Friend Const MaxVisibleRows As Integer = 9
        Friend Const MaxColumns As Integer = 12
        Friend Const MaxRows As Integer = 384
        Friend Const TextAlpha As Byte = 232
        Friend Const MutedTextAlpha As Byte = 164
        Friend Const EmptyTextAlpha As Byte = 132
        Friend Const GridFillAlpha As Byte = 18
        Friend Const GridStrokeAlpha As Byte = 48
        Friend Const HeaderFillAlpha As Byte = 24
        Friend Const HeaderStrokeAlpha As Byte = 50
        ''' <summary>
        ''' Row alphas rise through 34, 58 and 78 for hover, pressed and selected.
        ''' </summary>
        Friend Const RowHoverAlpha As Byte = 34
        Friend Const RowPressedAlpha As Byte = 58
        Friend Const RowSelectedAlpha As Byte = 78
        Friend Const RowStrokeAlpha As Byte = 42
        Friend Const DividerAlpha As Byte = 34
        Friend Const DefaultTitle As String = "Tree grid"
        Friend Const DefaultColumnHeader As String = "Column"
        Friend Const DefaultRowLabel As String = "Untitled row"
        Friend Const LabelHeaderText As String = "Item"
        Friend Const EmptyTreeText As String = "No rows yet"

        Private Sub New()
        End Sub
    End Class

End Namespace
