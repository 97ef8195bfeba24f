' Defines tile sizes and gaps for five tiers of media buttons: preferred, dense, compact, tight
' and micro. Each tier is smaller than the one before, and the class holds constants only.
Namespace ZenleNor.Values
    Friend NotInheritable Class MediaButtonTokens

        ''' <summary>
        ''' Preferred tiles are 72 by 76 with 11 between tiles and 15.5 between groups, and dense
        ''' tiles are 68 by 72 with 9 and 13.
        ''' </summary>
        Friend Const PreferredTileWidthDip As Single = 72.0F
        Friend Const PreferredTileHeightDip As Single = 76.0F
        Friend Const PreferredTileGapDip As Single = 11.0F
        Friend Const PreferredTileGroupGapDip As Single = 15.5F

        Friend Const DenseTileWidthDip As Single = 68.0F
        Friend Const DenseTileHeightDip As Single = 72.0F
        Friend Const DenseTileGapDip As Single = 9.0F
        Friend Const DenseTileGroupGapDip As Single = 13.0F

        Friend Const CompactSizeDip As Single = 40.0F
        Friend Const CompactGapDip As Single = 2.0F
        Friend Const CompactGroupGapDip As Single = 9.0F

        ''' <summary>
        ''' The 58 threshold sits above the 40 compact size and above the 56 compact toolbar height
        ''' in MediaToolbarTokens.
        ''' </summary>
        Friend Const CompactToolbarHeightThresholdDip As Single = 58.0F

        Friend Const TightCompactSizeDip As Single = 34.0F
        Friend Const TightCompactGapDip As Single = 1.0F
        Friend Const TightCompactGroupGapDip As Single = 6.0F

        Friend Const MicroCompactSizeDip As Single = 32.0F
        Friend Const MicroCompactGapDip As Single = 1.0F
        Friend Const MicroCompactGroupGapDip As Single = 4.0F

        Private Sub New()
        End Sub

    End Class
End Namespace
