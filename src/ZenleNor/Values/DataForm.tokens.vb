' Collects the fixed dimensions, alphas, texts and field limit for a data form surface as
' compile-time constants. The private constructor leaves the type as a holder for these values,
' which are read through the type name.
Option Strict On
Option Explicit On

Namespace ZenleNor.Values
    Friend NotInheritable Class DataFormTokens
        Friend Const MinWidthDip As Single = 360
        ''' <summary>
        ''' The width values keep 360 &lt;= 720 &lt;= 920. ContractMinWidthDip, at 240, is lower
        ''' than MinWidthDip, so the two minimums hold different values and cannot be swapped for
        ''' each other.
        ''' </summary>
        Friend Const PreferredWidthDip As Single = 720
        Friend Const MaxWidthDip As Single = 920
        Friend Const MinHeightDip As Single = 96
        Friend Const ContractMinWidthDip As Single = 240
        Friend Const PaddingHorizontalDip As Single = 18
        Friend Const PaddingVerticalDip As Single = 16
        Friend Const HeaderGapDip As Single = 5
        Friend Const HeaderBottomGapDip As Single = 14
        Friend Const SummaryGapDip As Single = 6
        Friend Const SummaryHeightDip As Single = 16
        Friend Const RowGapDip As Single = 8
        Friend Const RowHeightDip As Single = 48
        ''' <summary>
        ''' DenseRowHeightDip is 8 below RowHeightDip. Twice RowPaddingVerticalDip is 14, which
        ''' leaves 34 inside a standard row and 26 inside a dense one.
        ''' </summary>
        Friend Const DenseRowHeightDip As Single = 40
        Friend Const HelperHeightDip As Single = 17
        Friend Const LabelColumnWidthDip As Single = 190
        Friend Const RowPaddingHorizontalDip As Single = 12
        Friend Const RowPaddingVerticalDip As Single = 7
        Friend Const RadiusDip As Single = 16
        Friend Const RowRadiusDip As Single = 12
        Friend Const StatusRadiusDip As Single = 4
        Friend Const BorderStrokeDip As Single = 1
        Friend Const DividerStrokeDip As Single = 1
        Friend Const RowFocusStrokeDip As Single = 1.4
        Friend Const SurfaceAlpha As Byte = 30
        Friend Const BorderAlpha As Byte = 42
        ''' <summary>
        ''' Alpha bytes run from 0 to 255. The row fills rise from 20 to 28 to 42 for plain,
        ''' alternate and focused rows, so each state is more opaque than the one before it.
        ''' </summary>
        Friend Const RowFillAlpha As Byte = 20
        Friend Const RowAltFillAlpha As Byte = 28
        Friend Const RowFocusedFillAlpha As Byte = 42
        Friend Const RowFocusAlpha As Byte = 132
        Friend Const TextAlpha As Byte = 226
        Friend Const MutedTextAlpha As Byte = 160
        Friend Const DisabledTextAlpha As Byte = 110
        Friend Const StatusAlpha As Byte = 205
        Friend Const EmptyText As String = "No form fields"
        Friend Const DefaultTitle As String = "Data form"
        Friend Const DefaultDescription As String = "Application-owned fields shown through a ZenleNor visual form surface."
        Friend Const MaxFields As Integer = 80

        Private Sub New()
        End Sub
    End Class
End Namespace
