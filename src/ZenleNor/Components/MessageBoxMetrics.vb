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

        ''' <summary>
        ''' Each auto-property below is seeded from the like-named member of Values.MessageBoxTokens
        ''' when an instance is constructed. Because Single is a value type, the instance keeps its
        ''' own copy, so later changes to the token source don't reach an existing instance, and
        ''' changes to this instance don't flow back.
        ''' </summary>
        Friend Property FixedPanelWidth As Single = Values.MessageBoxTokens.FixedPanelWidthDip
        Friend Property FixedPanelHeight As Single = Values.MessageBoxTokens.FixedPanelHeightDip
        Friend Property MaxPanelHeight As Single = Values.MessageBoxTokens.MaxPanelHeightDip
        Friend Property ViewportEdgeMargin As Single = Values.MessageBoxTokens.ViewportEdgeMarginDip

        ''' <summary>
        ''' Like every property here, this is an auto-property with no setter logic, so any Single,
        ''' including zero, negative or NaN, is stored as given and nothing is raised when it
        ''' changes.
        ''' </summary>
        Friend Property ContentTopGap As Single = Values.MessageBoxTokens.ContentTopGapDip
        Friend Property ContentBottomGap As Single = Values.MessageBoxTokens.ContentBottomGapDip
        Friend Property MessageTopInset As Single = Values.MessageBoxTokens.MessageTopInsetDip
        Friend Property DetailTopGap As Single = Values.MessageBoxTokens.DetailTopGapDip

        Friend Property ButtonsBottomGap As Single = Values.MessageBoxTokens.ButtonsBottomGapDip
        Friend Property ButtonsRowGap As Single = Values.MessageBoxTokens.ButtonsRowGapDip
        Friend Property ButtonsColumnGap As Single = Values.MessageBoxTokens.ButtonsColumnGapDip
        Friend Property SingleLineButtonsTopGap As Single = Values.MessageBoxTokens.SingleLineButtonsTopGapDip
        Friend Property MultiLineButtonsTopGap As Single = Values.MessageBoxTokens.MultiLineButtonsTopGapDip

        Friend Property ButtonHeight As Single = Values.MessageBoxTokens.ButtonHeightDip
        ''' <summary>
        ''' Setting ButtonMinWidth neither reads nor adjusts ButtonMaxWidth, so when changing both,
        ''' the order of the two assignments doesn't matter to this class.
        ''' </summary>
        Friend Property ButtonMinWidth As Single = Values.MessageBoxTokens.ButtonMinWidthDip
        Friend Property ButtonMaxWidth As Single = Values.MessageBoxTokens.ButtonMaxWidthDip
        Friend Property ButtonTextHorizontalPadding As Single = Values.MessageBoxTokens.ButtonTextHorizontalPaddingDip

        ''' <summary>
        ''' CompanyIconPreferredSize is not tied to the two bounds around it here, and no code in
        ''' this class clamps it into that range.
        ''' </summary>
        Friend Property CompanyIconMinSize As Single = Values.MessageBoxTokens.CompanyIconMinSizeDip
        Friend Property CompanyIconPreferredSize As Single = Values.MessageBoxTokens.CompanyIconPreferredSizeDip
        Friend Property CompanyIconMaxSize As Single = Values.MessageBoxTokens.CompanyIconMaxSizeDip
        Friend Property CompanyIconBottomGap As Single = Values.MessageBoxTokens.CompanyIconBottomGapDip

        Friend Property ContentMaxReadableWidth As Single = Values.MessageBoxTokens.ContentMaxReadableWidthDip
        Friend Property ContentMinViewportHeight As Single = Values.MessageBoxTokens.ContentMinViewportHeightDip
        Friend Property ContentScrollFadeHeightDip As Single = Values.MessageBoxTokens.ContentScrollFadeHeightDip

        ''' <summary>
        ''' The four check box sizes are read back exactly as last set, and this class derives none
        ''' of them from the others.
        ''' </summary>
        Friend Property CheckBoxTopGap As Single = Values.MessageBoxTokens.CheckBoxTopGapDip
        Friend Property CheckBoxHeight As Single = Values.MessageBoxTokens.CheckBoxHeightDip
        Friend Property CheckBoxBoxSize As Single = Values.MessageBoxTokens.CheckBoxBoxSizeDip
        Friend Property CheckBoxTextGap As Single = Values.MessageBoxTokens.CheckBoxTextGapDip

    End Class

End Namespace
