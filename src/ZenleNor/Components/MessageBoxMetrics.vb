Option Strict On
Option Explicit On

Namespace ZenleNor.Components

    ''' <summary>
    ''' Message box layout sizes. Every property is settable, so changing an instance that several
    ''' boxes share changes all of them. ButtonMinWidth/ButtonMaxWidth and
    ''' CompanyIconMinSize/CompanyIconMaxSize are lower and upper bounds; keep each minimum at or
    ''' below its maximum.
    ''' </summary>
    Friend NotInheritable Class MessageBoxMetrics

        Friend Property FixedPanelWidth As Single = 468.0F
        Friend Property FixedPanelHeight As Single = 188.0F
        Friend Property MaxPanelHeight As Single = 420.0F
        Friend Property ViewportEdgeMargin As Single = 24.0F

        Friend Property ContentTopGap As Single = 4.0F
        Friend Property ContentBottomGap As Single = 10.0F
        Friend Property MessageTopInset As Single = 4.0F
        Friend Property DetailTopGap As Single = 6.0F

        Friend Property ButtonsBottomGap As Single = 0.0F
        Friend Property ButtonsRowGap As Single = 6.0F
        Friend Property ButtonsColumnGap As Single = 8.0F
        Friend Property SingleLineButtonsTopGap As Single = 8.0F
        Friend Property MultiLineButtonsTopGap As Single = 12.0F

        Friend Property ButtonHeight As Single = 32.0F
        Friend Property ButtonMinWidth As Single = 84.0F
        Friend Property ButtonMaxWidth As Single = 150.0F
        Friend Property ButtonTextHorizontalPadding As Single = 16.0F

        Friend Property CompanyIconMinSize As Single = 0.0F
        Friend Property CompanyIconPreferredSize As Single = 24.0F
        Friend Property CompanyIconMaxSize As Single = 34.0F
        Friend Property CompanyIconBottomGap As Single = 8.0F

        Friend Property ContentMaxReadableWidth As Single = 396.0F
        Friend Property ContentMinViewportHeight As Single = 52.0F
        Friend Property ContentScrollFadeHeightDip As Single = 12.0F

        Friend Property CheckBoxTopGap As Single = 6.0F
        Friend Property CheckBoxHeight As Single = 24.0F
        Friend Property CheckBoxBoxSize As Single = 16.0F
        Friend Property CheckBoxTextGap As Single = 8.0F

    End Class

End Namespace
