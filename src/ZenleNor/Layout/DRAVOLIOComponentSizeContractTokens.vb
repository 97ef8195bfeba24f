Namespace ZenleNor.Layout
''' <summary>
''' Holds sizes for buttons, inputs, segmented controls, menu buttons, data grids and application
''' bars as precomputed literals, plus two resolvers that turn a size profile into a top-bar or
''' segmented-control height.
''' </summary>
Friend NotInheritable Class DRAVOLIOComponentSizeContractTokens
    ''' <summary>
    ''' 76 × 42 is the base for ButtonMinWidth and ButtonMinHeight, and the 42 height doubles to the
    ''' 84 footer default. Those results are stored as literals, so editing these two changes none
    ''' of them.
    ''' </summary>
    Friend Const ButtonDefaultWidth As Single = 76.0F
    Friend Const ButtonDefaultHeight As Single = 42.0F
    ''' <summary>
    ''' These ratios are applied to ApplicationTopBarDefaultHeight (48.6), but the per-profile
    ''' heights below are stored as precomputed literals. Changing a ratio alone does not change any
    ''' height.
    ''' </summary>
    Private Const AppChromeCompactRatio As Single = 0.900000!
    Private Const AppChromeComfortableRatio As Single = 1.035000!
    Private Const AppChromeLargeRatio As Single = 1.080000!
    Private Const AppChromeTouchRatio As Single = 1.120000!
    ''' <summary>
    ''' ApplicationSurface, footer and command-background ratios all use 0.8125 for compact and 1.25
    ''' for large, but they are separate constants.
    ''' </summary>
    Private Const ApplicationSurfaceCompactRatio As Single = 0.8125!
    Private Const ApplicationSurfaceLargeRatio As Single = 1.25!
    ''' <summary>
    ''' The footer default is ButtonDefaultHeight × 2.0, that is 42 × 2 = 84. Compact and large are
    ''' 84 × 0.8125 = 68.25 and 84 × 1.25 = 105.
    ''' </summary>
    Private Const ApplicationSurfaceFooterRatio As Single = 2.0!
    Private Const ApplicationSurfaceFooterCompactRatio As Single = 0.8125!
    Private Const ApplicationSurfaceFooterLargeRatio As Single = 1.25!
    Private Const CommandBackgroundCompactRatio As Single = 0.8125!
    Private Const CommandBackgroundLargeRatio As Single = 1.25!
    ''' <summary>
    ''' CSng rounds the Double 48.6 to Single; this value is what ResolveApplicationTopBarHeight
    ''' returns from Case Else.
    ''' </summary>
    Friend Const ApplicationTopBarDefaultHeight As Single = CSng(48.599999999999994)
    ''' <summary>
    ''' The top-bar heights are 48.6 × 0.9 = 43.74, × 1.035 = 50.301, × 1.08 = 52.488 and × 1.12 =
    ''' 54.432. Keep them in step with the AppChrome ratios.
    ''' </summary>
    Friend Const ApplicationTopBarCompactHeight As Single = 43.739998F
    Friend Const ApplicationTopBarComfortableHeight As Single = CSng(50.301000000000002)
    Friend Const ApplicationTopBarLargeHeight As Single = CSng(52.487999999999992)
    Friend Const ApplicationTopBarTouchHeight As Single = CSng(54.431999999999995)
    ''' <summary>
    ''' Bar and command background share 65.1 as the default, with 65.1 × 0.8125 = 52.89375 and 65.1
    ''' × 1.25 = 81.375. DRAVOLIOApplicationLayoutSizeTokens holds the same literals, so the two classes
    ''' must be changed together.
    ''' </summary>
    Friend Const ApplicationSurfaceBarDefaultHeight As Single = CSng(65.099999999999994)
    Friend Const ApplicationSurfaceBarCompactHeight As Single = CSng(52.893749999999997)
    Friend Const ApplicationSurfaceBarLargeHeight As Single = CSng(81.375)
    Friend Const ApplicationSurfaceFooterDefaultHeight As Single = CSng(84.0)
    Friend Const ApplicationSurfaceFooterCompactHeight As Single = CSng(68.25)
    Friend Const ApplicationSurfaceFooterLargeHeight As Single = CSng(105.0)
    Friend Const ApplicationSurfaceCommandBackgroundDefaultHeight As Single = CSng(65.099999999999994)
    Friend Const ApplicationSurfaceCommandBackgroundCompactHeight As Single = CSng(52.893749999999997)
    Friend Const ApplicationSurfaceCommandBackgroundLargeHeight As Single = CSng(81.375)
    ''' <summary>
    ''' These four paddings carry the same 12, 8, 10, 10 as DRAVOLIOApplicationLayoutSizeTokens.
    ''' That class's inset functions read its own copies, so both classes must be edited together.
    ''' </summary>
    Friend Const ApplicationSurfaceCommandBackgroundPaddingX As Single = 12.0F
    Friend Const ApplicationSurfaceCommandBackgroundPaddingY As Single = 8.0F
    Friend Const ApplicationSurfaceRegionBackgroundPaddingX As Single = 10.0F
    Friend Const ApplicationSurfaceRegionBackgroundPaddingY As Single = 10.0F
    ''' <summary>
    ''' Each ratio is a stored result over its base: 0.7631579 ≈ 58/76 and 0.6086956 ≈ 112/184.
    ''' </summary>
    Private Const ButtonMinWidthRatio As Single = 0.7631579!
    Private Const ButtonMinHeightRatio As Single = 0.85!
    Private Const InputMinWidthRatio As Single = 0.6086956!
    Private Const SegmentedMinHeightRatio As Single = 0.7777778!
    Private Const SegmentedContractMinWidthRatio As Single = 0.54545456!
    Private Const SegmentedContractMinHeightRatio As Single = 0.8888889!
    Private Const SegmentedCompactHeightRatio As Single = 0.9456522!
    Private Const SegmentedComfortableHeightRatio As Single = 1.0326087!
    Private Const SegmentedLargeHeightRatio As Single = 1.0543479!
    Private Const SegmentedTouchHeightRatio As Single = 1.076087!
    ''' <summary>
    ''' 90 × 14 / 45 = 28 and 30 × 4 / 5 = 24 give the menu button minimums.
    ''' </summary>
    Private Const MenuButtonMinimumWidthRatioNumerator As Integer = 14
    Private Const MenuButtonMinimumWidthRatioDenominator As Integer = 45
    Private Const MenuButtonMinimumHeightRatioNumerator As Integer = 4
    Private Const MenuButtonMinimumHeightRatioDenominator As Integer = 5
    ''' <summary>
    ''' 76 × 0.7631579 = 58 and 42 × 0.85 = 35.7.
    ''' </summary>
    Friend Const ButtonMinWidth As Single = CSng(58.000000000000007)
    Friend Const ButtonMinHeight As Single = CSng(35.699999999999996)
    Friend Const TextInputDefaultWidth As Single = 184.0F
    ''' <summary>
    ''' This is 184 × 0.6086956 ≈ 112. ComboBoxMinWidth repeats the same value rather than deriving
    ''' it from its own 192 default.
    ''' </summary>
    Friend Const TextInputMinWidth As Single = 111.99999F
    Friend Const TextInputHeight As Single = 34.0F
    ''' <summary>
    ''' The combo box is 8 wider by default (192 vs 184) yet keeps the same 112 minimum, which gives
    ''' it 80 of shrink room against 72 for the text input.
    ''' </summary>
    Friend Const ComboBoxDefaultWidth As Single = 192.0F
    Friend Const ComboBoxMinWidth As Single = 111.99999F
    ''' <summary>
    ''' The default segmented control of 240 × 46 is the base for the profile heights and for the
    ''' contract minimum width.
    ''' </summary>
    Friend Const SegmentedControlDefaultWidth As Single = 240.0F
    Friend Const SegmentedControlDefaultHeight As Single = 46.0F
    ''' <summary>
    ''' Each profile height is 46 × its Segmented ratio: 43.5, 47.5, 48.5 and 49.5.
    ''' </summary>
    Private Const SegmentedControlCompactHeight As Single = CSng(43.5)
    Private Const SegmentedControlComfortableHeight As Single = 47.500004F
    Private Const SegmentedControlLargeHeight As Single = 48.500004F
    Private Const SegmentedControlTouchHeight As Single = 49.5F
    ''' <summary>
    ''' The minimums derive from the compact height and default width: 43.5 × 0.7777778 ≈ 33.83, 240
    ''' × 0.54545456 ≈ 130.91 and 43.5 × 0.8888889 ≈ 38.67.
    ''' </summary>
    Friend Const SegmentedControlMinHeight As Single = CSng(33.833333333333329)
    Friend Const SegmentedControlContractMinWidth As Single = CSng(130.90909090909091)
    Friend Const SegmentedControlContractMinHeight As Single = CSng(38.666666666666671)
    ''' <summary>
    ''' Menu button sizes and paddings are Integer, unlike the Single members elsewhere; padding is
    ''' 10 on the left and right and 0 on the top and bottom.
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
    ''' Data-grid width runs from a 280 minimum to a 320 default, and row and header heights share a
    ''' 36 default and a 24 minimum.
    ''' </summary>
    Friend Const DataGridDefaultWidthDip As Single = 320.0F
    Friend Const DataGridMinimumWidthDip As Single = 280.0F
    Friend Const DataGridDefaultRowHeightDip As Single = 36.0F
    Friend Const DataGridDefaultHeaderHeightDip As Single = 36.0F
    Friend Const DataGridMinimumRowHeightDip As Single = 24.0F
    Friend Const DataGridMinimumHeaderHeightDip As Single = 24.0F
    Friend Const DataGridColumnWidthSeedDip As Single = 16.0F
    Friend Const DataGridDesiredHeightAllowanceDip As Single = 16.0F
    Friend Const DataGridMinimumHeightAllowanceDip As Single = 12.0F
    ''' <summary>
    ''' Visible rows are Integer counts from 4 to 12, while DataGridMinimumRowsForMinHeight is a
    ''' Single 3, one below the minimum visible row count.
    ''' </summary>
    Friend Const DataGridMinimumVisibleRows As Integer = 4
    Friend Const DataGridMaximumVisibleRows As Integer = 12
    Friend Const DataGridMinimumRowsForMinHeight As Single = 3.0F

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Normalizes the profile first, then picks by Kind: Compact 43.74, Comfortable 50.301, Large
    ''' 52.488, TouchFriendly 54.432. For example, a Large profile returns 52.488, which is 48.6 ×
    ''' 1.08.
    ''' </summary>
    Friend Shared Function ResolveApplicationTopBarHeight(profile As DRAVOLIOSizeProfile) As Single
        Select Case DRAVOLIOSizeProfile.Normalize(profile).Kind
            Case DRAVOLIOSizeProfileKind.Compact
                Return ApplicationTopBarCompactHeight
            Case DRAVOLIOSizeProfileKind.Comfortable
                Return ApplicationTopBarComfortableHeight
            Case DRAVOLIOSizeProfileKind.Large
                Return ApplicationTopBarLargeHeight
            Case DRAVOLIOSizeProfileKind.TouchFriendly
                Return ApplicationTopBarTouchHeight
            ' Any Kind without its own Case lands here and gets the 48.6 default, so a new profile
            ' kind needs its own Case to get a distinct height.
            Case Else
                Return ApplicationTopBarDefaultHeight
        End Select
    End Function

    ''' <summary>
    ''' Unrecognized profile kinds fall back to the 46 default height.
    ''' </summary>
    Friend Shared Function ResolveSegmentedControlHeight(profile As DRAVOLIOSizeProfile) As Single
        ' This follows the same Normalize-then-Kind shape and case order as the top-bar resolver.
        ' TouchFriendly gives 49.5, and Compact gives 43.5, the base for the segmented minimum
        ' heights. A new profile kind must be added to both resolvers.
        Select Case DRAVOLIOSizeProfile.Normalize(profile).Kind
            Case DRAVOLIOSizeProfileKind.Compact
                Return SegmentedControlCompactHeight
            Case DRAVOLIOSizeProfileKind.Comfortable
                Return SegmentedControlComfortableHeight
            Case DRAVOLIOSizeProfileKind.Large
                Return SegmentedControlLargeHeight
            Case DRAVOLIOSizeProfileKind.TouchFriendly
                Return SegmentedControlTouchHeight
            Case Else
                Return SegmentedControlDefaultHeight
        End Select
    End Function
End Class
End Namespace
