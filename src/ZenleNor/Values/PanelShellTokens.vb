' Declares two constant-only classes. PanelShellTokens sets padding and header metrics in compact,
' normal and comfortable steps. OperationProgressBoxTokens sets the layout metrics for a progress
' box and builds its default size. Only OperationProgressBoxTokens has a member that runs code,
' the DefaultSize property, and it reads the DefaultWidth constant declared above it.
Namespace ZenleNor.Values
    ' ── Dialog / Card widget token set ──
    Friend NotInheritable Class PanelShellTokens
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each density step adds 4 dip on both axes: 16×12, then 20×16, then 24×20.
        ''' </summary>
        Friend Const PaddingXCompactDip As Single = 16.0F
        Friend Const PaddingYCompactDip As Single = 12.0F
        Friend Const PaddingXNormalDip As Single = 20.0F
        Friend Const PaddingYNormalDip As Single = 16.0F
        Friend Const PaddingXComfortableDip As Single = 24.0F
        Friend Const PaddingYComfortableDip As Single = 20.0F

        Friend Const SelectionDialogPaddingXDip As Single = 14.0F
        Friend Const SelectionDialogPaddingTopDip As Single = 22.0F
        Friend Const SelectionDialogPaddingBottomDip As Single = 14.0F

        ''' <summary>
        ''' Header heights rise from thin to hero: 34, 42, 52, 62, 76.
        ''' </summary>
        Friend Const HeaderThinHeightDip As Single = 34.0F
        Friend Const HeaderCompactHeightDip As Single = 42.0F
        Friend Const HeaderNormalHeightDip As Single = 52.0F
        Friend Const HeaderComfortableHeightDip As Single = 62.0F
        Friend Const HeaderHeroHeightDip As Single = 76.0F
        ''' <summary>
        ''' Header edges (14, 18, 22) and gaps (9, 11, 14) grow with density.
        ''' </summary>
        Friend Const HeaderEdgeCompactDip As Single = 14.0F
        Friend Const HeaderEdgeNormalDip As Single = 18.0F
        Friend Const HeaderEdgeComfortableDip As Single = 22.0F
        Friend Const HeaderGapCompactDip As Single = 9.0F
        Friend Const HeaderGapNormalDip As Single = 11.0F
        Friend Const HeaderGapComfortableDip As Single = 14.0F
    End Class

    ' ── Dialog / OperationProgress / Message widget token set ──
    Friend NotInheritable Class OperationProgressBoxTokens
        Private Sub New()
        End Sub

        Friend Const DefaultWidth As Single = 420.0F
        Friend Const MinWidth As Single = 260.0F
        Friend Const PaddingLeft As Single = 20.0F
        Friend Const PaddingTop As Single = 16.0F
        Friend Const PaddingRight As Single = 20.0F
        Friend Const PaddingBottom As Single = 16.0F
        Friend Const TitleHeight As Single = 22.0F
        Friend Const StatusHeight As Single = 20.0F
        Friend Const ProgressHeight As Single = 30.0F
        Friend Const TitleToProgressGap As Single = 12.0F
        Friend Const ProgressToStatusGap As Single = 10.0F
        ''' <summary>
        ''' MinContentWidth (160) plus PaddingLeft and PaddingRight (20 + 20) gives 200, which is
        ''' under MinWidth (260).
        ''' </summary>
        Friend Const MinContentWidth As Single = 160.0F
        Friend Const MinProgressHeight As Single = 18.0F
        Friend Const PercentLabelMinWidth As Single = 52.0F
        Friend Const VisualOverflowDip As Single = 8.0F

        ' Default box size.
        Friend Shared ReadOnly Property DefaultSize() As SkiaSharp.SKSize
            Get
                ' The literal height 126 equals PaddingTop 16 + TitleHeight 22 +
                ' TitleToProgressGap 12 + ProgressHeight 30 + ProgressToStatusGap 10 +
                ' StatusHeight 20 + PaddingBottom 16. It is not calculated from those constants,
                ' so changing any of them leaves this number unchanged. Every read builds a new
                ' SKSize structure.
                Return New SkiaSharp.SKSize(DefaultWidth, 126.0F)
            End Get
        End Property
    End Class
End Namespace
