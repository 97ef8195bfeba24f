' Sets the paddings, gaps, fixed and maximum panel sizes, button bounds, icon sizes, checkbox
' metrics and viewport margins for the message box as Friend constants. No value is computed at
' run time.
Namespace ZenleNor.Values
    ' ── MessageBox widget token set ──
    Friend NotInheritable Class MessageBoxTokens
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The fixed panel width (468) minus the left and right body padding (22 × 2) leaves 424,
        ''' which is above ContentMaxReadableWidthDip (396).
        ''' </summary>
        Friend Const BodyPaddingLeftDip As Single = 22.0F
        Friend Const BodyPaddingTopDip As Single = 12.0F
        Friend Const BodyPaddingRightDip As Single = 22.0F
        Friend Const BodyPaddingBottomDip As Single = 14.0F
        Friend Const ContentTopPadDip As Single = 0.0F
        Friend Const MessageLeadingDip As Single = 1.35F
        Friend Const DetailLeadingDip As Single = 1.28F
        Friend Const FixedPanelWidthDip As Single = 468.0F
        ''' <summary>
        ''' The fixed panel height (188) stays below MaxPanelHeightDip (420).
        ''' </summary>
        Friend Const FixedPanelHeightDip As Single = 188.0F
        Friend Const ContentTopGapDip As Single = 4.0F
        Friend Const MaxPanelHeightDip As Single = 420.0F
        ''' <summary>
        ''' ViewportEdgeMarginMinDip, declared at the end of the class, is half of this margin: 12
        ''' against 24.
        ''' </summary>
        Friend Const ViewportEdgeMarginDip As Single = 24.0F
        Friend Const ContentBottomGapDip As Single = 10.0F
        Friend Const MessageTopInsetDip As Single = 4.0F
        Friend Const DetailTopGapDip As Single = 6.0F
        Friend Const ButtonsRowGapDip As Single = 6.0F
        Friend Const ButtonsColumnGapDip As Single = 8.0F
        Friend Const ButtonsBottomGapDip As Single = 0.0F
        ''' <summary>
        ''' Buttons get an 8 dip top gap after single-line content and 12 dip after multi-line
        ''' content.
        ''' </summary>
        Friend Const SingleLineButtonsTopGapDip As Single = 8.0F
        Friend Const MultiLineButtonsTopGapDip As Single = 12.0F
        Friend Const ButtonHeightDip As Single = 32.0F
        ''' <summary>
        ''' Button widths are bounded from 84 to 150 dip, with a fixed height of 32.
        ''' </summary>
        Friend Const ButtonMinWidthDip As Single = 84.0F
        Friend Const ButtonMaxWidthDip As Single = 150.0F
        Friend Const ButtonTextHorizontalPaddingDip As Single = 16.0F
        ''' <summary>
        ''' The company icon size runs from 0 to 34 dip, with 24 preferred.
        ''' </summary>
        Friend Const CompanyIconMinSizeDip As Single = 0.0F
        Friend Const CompanyIconPreferredSizeDip As Single = 24.0F
        Friend Const CompanyIconMaxSizeDip As Single = 34.0F
        Friend Const CompanyIconBottomGapDip As Single = 8.0F
        Friend Const ContentMaxReadableWidthDip As Single = 396.0F
        Friend Const ContentMinViewportHeightDip As Single = 52.0F
        Friend Const ContentScrollFadeHeightDip As Single = 12.0F
        Friend Const CheckBoxTopGapDip As Single = 6.0F
        Friend Const CheckBoxHeightDip As Single = 24.0F
        Friend Const CheckBoxBoxSizeDip As Single = 16.0F
        Friend Const CheckBoxTextGapDip As Single = 8.0F
        ''' <summary>
        ''' This pair bounds the text width from 360 to 620 dip.
        ''' </summary>
        Friend Const CompanyIconTextWidthMinDip As Single = 360.0F
        Friend Const CompanyIconTextWidthMaxDip As Single = 620.0F
        Friend Const MessageTextMinWidthDip As Single = 24.0F
        Friend Const ScrollBottomGapCapDip As Single = 3.0F
        Friend Const ViewportEdgeMarginMinDip As Single = 12.0F
    End Class
End Namespace
