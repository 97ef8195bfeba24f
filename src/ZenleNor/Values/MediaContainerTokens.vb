' Holds size limits, density breakpoints and preview-frame insets for a media container. Insets
' are given per tier: normal, dense, compact and emergency. There is no logic; consumers read each
' value directly.
Namespace ZenleNor.Values
    Friend NotInheritable Class MediaContainerTokens

        ''' <summary>
        ''' Width runs from 320 to 1240 with 920 preferred. Height has no maximum here, only a 220
        ''' minimum and 636 preferred.
        ''' </summary>
        Friend Const MinWidthDip As Single = 320.0F
        Friend Const PreferredWidthDip As Single = 920.0F
        Friend Const MaxWidthDip As Single = 1240.0F
        Friend Const MinHeightDip As Single = 220.0F
        Friend Const PreferredHeightDip As Single = 636.0F

        ' Intrinsic padding is intentionally zero. The host parent owns this
        ' control's outer margin, while the container owns only internal chrome,
        ' scroll, viewport, and geometry-probe inset.
        Friend Const PaddingDip As Single = 0.0F
        ''' <summary>
        ''' Breakpoints shrink from dense 720 by 500 to compact 560 by 390 and minimal chrome 330 by
        ''' 260. The 320 minimum width is below even the minimal chrome width.
        ''' </summary>
        Friend Const DenseWidthBreakpointDip As Single = 720.0F
        Friend Const DenseHeightBreakpointDip As Single = 500.0F
        Friend Const CompactWidthBreakpointDip As Single = 560.0F
        Friend Const CompactHeightBreakpointDip As Single = 390.0F
        Friend Const MinimalChromeWidthDip As Single = 330.0F
        Friend Const MinimalChromeHeightDip As Single = 260.0F
        ''' <summary>
        ''' Preview height floors drop from 118 for minimal to 82 for emergency.
        ''' </summary>
        Friend Const MinimalPreviewHeightDip As Single = 118.0F
        Friend Const EmergencyPreviewHeightDip As Single = 82.0F

        ''' <summary>
        ''' Frame side inset, top gap and bottom inset are 18, 11 and 20 at normal; 14, 8 and 15
        ''' dense; 9, 5 and 9 compact; and 4, 2 and 4 emergency. Each tier's top gap plus bottom
        ''' inset therefore totals 31, 23, 14 and 6.
        ''' </summary>
        Friend Const DensePreviewFrameInsetDip As Single = 14.0F
        Friend Const CompactPreviewFrameInsetDip As Single = 9.0F
        Friend Const EmergencyPreviewFrameInsetDip As Single = 4.0F
        Friend Const DensePreviewFrameTopGapAfterToolbarDip As Single = 8.0F
        Friend Const CompactPreviewFrameTopGapAfterToolbarDip As Single = 5.0F
        Friend Const EmergencyPreviewFrameTopGapAfterToolbarDip As Single = 2.0F
        Friend Const DensePreviewFrameBottomInsetDip As Single = 15.0F
        Friend Const CompactPreviewFrameBottomInsetDip As Single = 9.0F
        Friend Const EmergencyPreviewFrameBottomInsetDip As Single = 4.0F
        Friend Const PanelShellHostInsetDip As Single = 4.0F
        Friend Const PanelShellContentPaddingDip As Single = 1.0F
        Friend Const PreviewFrameInsetDip As Single = 18.0F
        Friend Const PreviewFrameTopGapAfterToolbarDip As Single = 11.0F
        Friend Const PreviewFrameBottomInsetDip As Single = 20.0F
        Friend Const PreviewFrameStrokeSafeInsetDip As Single = 1.0F
        Friend Const PreviewFrameRadiusDip As Single = 16.0F
        Friend Const PreviewFrameOutlineStrokeDip As Single = 1.0F
        ''' <summary>
        ''' Alphas are bytes, and the outline at 118 is stronger than the footer divider at 68.
        ''' </summary>
        Friend Const PreviewFrameOutlineAlpha As Byte = 118
        Friend Const PreviewFrameFooterDividerStrokeDip As Single = 1.0F
        Friend Const PreviewFrameFooterDividerAlpha As Byte = 68

        Private Sub New()
        End Sub

    End Class
End Namespace
