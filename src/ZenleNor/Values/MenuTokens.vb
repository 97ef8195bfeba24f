' Collects menu metrics for three surfaces as Friend constants: the menu button, the horizontal
' menu bar, and the drop-down and context panels. The button sizes are Integer values, while the
' bar and panel sizes are Single. Each surface has its own width bounds, paddings, row heights and
' alpha levels. No state is shared, and nothing depends on call order.
Namespace ZenleNor.Values
    ' Named menu metrics. This class holds only constant tokens, no API calls
    ' and no drawing logic.
    Friend NotInheritable Class MenuTokens
        Private Sub New()
        End Sub

        ''' <summary>
        ''' These button values are Integer. In Visual Basic, combining one with a Single in
        ''' arithmetic widens the result to Single.
        ''' </summary>
        Friend Const MenuButtonDefaultWidth As Integer = 90
        Friend Const MenuButtonDefaultHeight As Integer = 30
        Friend Const MenuButtonMinimumWidth As Integer = 28
        Friend Const MenuButtonMinimumHeight As Integer = 24
        Friend Const MenuButtonPaddingLeft As Integer = 10
        Friend Const MenuButtonPaddingTop As Integer = 0
        Friend Const MenuButtonPaddingRight As Integer = 10
        Friend Const MenuButtonPaddingBottom As Integer = 0

        ''' <summary>
        ''' The bar width runs from 220 to 760 dip, and the bar height default (42) sits above
        ''' MenuBarMinHeightDip (32).
        ''' </summary>
        Friend Const MenuBarMinWidthDip As Single = 220.0F
        Friend Const MenuBarMaxWidthDip As Single = 760.0F
        Friend Const MenuBarHeightDip As Single = 42.0F
        Friend Const MenuBarMinHeightDip As Single = 32.0F
        Friend Const MenuBarPaddingHorizontalDip As Single = 7.0F
        Friend Const MenuBarPaddingVerticalDip As Single = 5.0F
        Friend Const MenuBarItemPaddingHorizontalDip As Single = 13.0F
        Friend Const MenuBarItemMinWidthDip As Single = 44.0F
        Friend Const MenuBarItemGapDip As Single = 3.0F
        Friend Const MenuBarEmptyWidthDip As Single = 92.0F
        Friend Const MenuBarRadiusDip As Single = 14.0F
        Friend Const MenuBarItemRadiusDip As Single = 10.0F
        Friend Const MenuBarStrokeDip As Single = 1.0F
        Friend Const MenuBarFocusStrokeDip As Single = 1.4F
        ''' <summary>
        ''' Unlike the Single sizes around it, this is an Integer count.
        ''' </summary>
        Friend Const MenuBarMaxTextLength As Integer = 42
        ''' <summary>
        ''' The bar alphas are Bytes. The surface (242) is nearly opaque, while hover (28), selected
        ''' (36) and pressed (44) are faint washes.
        ''' </summary>
        Friend Const MenuBarSurfaceAlpha As Byte = 242
        Friend Const MenuBarBorderAlpha As Byte = 64
        Friend Const MenuBarItemHoverAlpha As Byte = 28
        Friend Const MenuBarItemPressedAlpha As Byte = 44
        Friend Const MenuBarItemSelectedAlpha As Byte = 36
        Friend Const MenuBarFocusAlpha As Byte = 170
        Friend Const MenuBarTextAlpha As Byte = 224
        Friend Const MenuBarDisabledTextAlpha As Byte = 112
        Friend Const MenuBarEmptyTextAlpha As Byte = 150

        ''' <summary>
        ''' Drop-down panel widths run from 180 to 260. Two vertical pads plus five rows give 6 × 2
        ''' + 5 × 28 = 152 dip.
        ''' </summary>
        Friend Const DropDownPanelGapY As Single = 4.0F
        Friend Const DropDownPanelGapX As Single = 3.0F
        Friend Const DropDownSubMenuOverlap As Single = 2.0F
        Friend Const DropDownPanelMinWidth As Single = 180.0F
        Friend Const DropDownPanelMaxWidth As Single = 260.0F
        Friend Const DropDownPanelPadX As Single = 9.0F
        Friend Const DropDownPanelPadY As Single = 6.0F
        Friend Const DropDownRowHeight As Single = 28.0F
        Friend Const DropDownSeparatorHeight As Single = 1.0F
        Friend Const DropDownRowCorner As Single = 7.0F
        Friend Const DropDownTextSize As Single = 12.0F
        Friend Const DropDownRightGlyphReserve As Single = 22.0F
        Friend Const DropDownRowSeparatorAlpha As Byte = 40

        ''' <summary>
        ''' Context panel widths run from 176 to 320, a wider range than the drop-down panel. Each
        ''' context row (30) is 2 dip taller than a drop-down row (28).
        ''' </summary>
        Friend Const ContextPanelMinWidth As Single = 176.0F
        Friend Const ContextPanelMaxWidth As Single = 320.0F
        Friend Const ContextPanelPadX As Single = 9.0F
        Friend Const ContextPanelPadY As Single = 6.0F
        Friend Const ContextScreenGap As Single = 4.0F
        Friend Const ContextSubMenuGapX As Single = 2.0F
        ''' <summary>
        ''' Context submenus have no vertical overlap (0), unlike DropDownSubMenuOverlap (2).
        ''' </summary>
        Friend Const ContextSubMenuOverlapY As Single = 0.0F
        Friend Const ContextRowHeight As Single = 30.0F
        Friend Const ContextSeparatorHeight As Single = 1.0F
        Friend Const ContextItemMinWidth As Single = 160.0F
        ''' <summary>
        ''' The left glyph lane, both text pads and the right glyph reserve add up to 22 + 10 × 2 +
        ''' 22 = 64 dip outside the text itself.
        ''' </summary>
        Friend Const ContextLeftGlyphLaneWidth As Single = 22.0F
        Friend Const ContextRightGlyphReserve As Single = 22.0F
        Friend Const ContextItemTextPadX As Single = 10.0F
        Friend Const ContextTextMeasureSlack As Single = 20.0F
    End Class
End Namespace
