Namespace ZenleNor.Values

''' <summary>
''' Fixed DIP sizes, radii, byte alphas and a row cap for a command palette. The constants have no
''' behaviour, and the private constructor prevents instances.
''' </summary>
Friend NotInheritable Class CommandPaletteTokens
    ''' <summary>
    ''' The desired size of 520 × 420 is above the 360 × 260 minimum on both axes.
    ''' </summary>
    Friend Const DesiredWidthDip As Single = 520
    Friend Const DesiredHeightDip As Single = 420
    Friend Const MinWidthDip As Single = 360
    Friend Const MinHeightDip As Single = 260
    Friend Const PaddingDip As Single = 16
    ''' <summary>
    ''' Header, header gap, search box and results gap add up to 28 + 10 + 44 + 12 = 94 DIP.
    ''' </summary>
    Friend Const HeaderHeightDip As Single = 28
    Friend Const SearchHeightDip As Single = 44
    Friend Const HeaderSearchGapDip As Single = 10
    Friend Const SearchResultsGapDip As Single = 12
    ''' <summary>
    ''' A row plus its gap takes 56 + 6 = 62 DIP.
    ''' </summary>
    Friend Const RowHeightDip As Single = 56
    Friend Const RowGapDip As Single = 6
    Friend Const RowPaddingHorizontalDip As Single = 14
    Friend Const RowPaddingVerticalDip As Single = 8
    Friend Const CategoryWidthDip As Single = 112
    Friend Const ShortcutWidthDip As Single = 76
    Friend Const CornerRadiusDip As Single = 18
    Friend Const SearchRadiusDip As Single = 12
    Friend Const RowRadiusDip As Single = 12
    Friend Const StrokeDip As Single = 1.0F
    Friend Const FocusStrokeDip As Single = 2.0F
    Friend Const TitleAlpha As Byte = 245
    Friend Const BodyAlpha As Byte = 222
    Friend Const MutedAlpha As Byte = 166
    Friend Const DisabledAlpha As Byte = 104
    Friend Const SurfaceAlpha As Byte = 244
    Friend Const SearchFillAlpha As Byte = 82
    Friend Const RowHoverAlpha As Byte = 28
    Friend Const RowSelectedAlpha As Byte = 48
    Friend Const BorderAlpha As Byte = 74
    Friend Const FocusAlpha As Byte = 190
    Friend Const EmptyAlpha As Byte = 176
    ''' <summary>
    ''' Caps the row count at 48; at 62 DIP per row that is up to 2,976 DIP.
    ''' </summary>
    Friend Const MaxRenderedRows As Integer = 48

    Private Sub New()
    End Sub

End Class

End Namespace
