' Holds sizing tokens for floating surfaces: drop-down menus and lists, tooltips, toast stacks,
' message boxes, file pickers and file explorers, plus a fallback set. Each group mixes preferred
' sizes, minimums, maximums and ratios, but not every group has every kind. Only the drop-down
' menu and the message box carry a maximum. The class has no methods, so the code that reads these
' tokens decides how ratios and bounds combine.
Namespace ZenleNor.Layout
Friend NotInheritable Class DRAVOLIOFloatSurfaceSizeTokens

    ''' <summary>
    ''' Only the tooltip, toast stack, message box, file picker and file explorer groups declare
    ''' their own overflow, ranging from 4 to 16. The drop-down groups and the fallback set declare
    ''' none here.
    ''' </summary>
    Friend Const DefaultVisualOverflowDip As Single = 6.0F

    Friend Const DropDownMenuPreferredWidthDip As Single = 260.0F
    ''' <summary>
    ''' The preferred height of 280 lies between the 80 minimum and the 420 maximum.
    ''' </summary>
    Friend Const DropDownMenuPreferredHeightDip As Single = 280.0F
    Friend Const DropDownMenuMinHeightDip As Single = 80.0F
    Friend Const DropDownMenuMaxHeightDip As Single = 420.0F
    Friend Const DropDownMenuContentInsetDip As Single = 8.0F
    Friend Const DropDownMenuWidthRatio As Single = 0.72F
    Friend Const DropDownMenuHeightRatio As Single = 0.72F

    ''' <summary>
    ''' The list group has a preferred width but no preferred, minimum or maximum height, only a
    ''' height ratio of 0.64.
    ''' </summary>
    Friend Const DropDownListPreferredWidthDip As Single = 260.0F
    Friend Const DropDownListContentInsetDip As Single = 6.0F
    Friend Const DropDownListWidthRatio As Single = 0.72F
    Friend Const DropDownListHeightRatio As Single = 0.64F

    ''' <summary>
    ''' The tooltip and toast stack groups give only ratios and overflow, with no fixed sizes.
    ''' </summary>
    Friend Const TooltipWidthRatio As Single = 0.52F
    Friend Const TooltipHeightRatio As Single = 0.30F
    Friend Const TooltipVisualOverflowDip As Single = 4.0F

    Friend Const ToastStackWidthRatio As Single = 0.42F
    Friend Const ToastStackHeightRatio As Single = 0.70F
    Friend Const ToastStackVisualOverflowDip As Single = 10.0F

    Friend Const MessageBoxPreferredWidthDip As Single = 520.0F
    Friend Const MessageBoxPreferredHeightDip As Single = 260.0F
    Friend Const MessageBoxMinWidthDip As Single = 360.0F
    Friend Const MessageBoxMinHeightDip As Single = 170.0F
    ''' <summary>
    ''' Width has a 720 maximum above the 520 preferred width, but height has only a 170 minimum.
    ''' </summary>
    Friend Const MessageBoxMaxWidthDip As Single = 720.0F
    Friend Const MessageBoxWidthRatio As Single = 0.72F
    Friend Const MessageBoxHeightRatio As Single = 0.72F
    Friend Const MessageBoxVisualOverflowDip As Single = 12.0F

    ''' <summary>
    ''' File pickers and file explorers have no maximum. Their preferred sizes sit above their
    ''' minimums: 620 by 720 over 460 by 520 for the picker, and 1040 by 620 over 760 by 480 for the
    ''' explorer.
    ''' </summary>
    Friend Const FilePickerPreferredWidthDip As Single = 620.0F
    Friend Const FilePickerPreferredHeightDip As Single = 720.0F
    Friend Const FilePickerMinWidthDip As Single = 460.0F
    Friend Const FilePickerMinHeightDip As Single = 520.0F
    Friend Const FilePickerWidthRatio As Single = 0.42F
    Friend Const FilePickerHeightRatio As Single = 0.82F
    Friend Const FilePickerVisualOverflowDip As Single = 14.0F

    Friend Const FileExplorerPreferredWidthDip As Single = 1040.0F
    Friend Const FileExplorerPreferredHeightDip As Single = 620.0F
    Friend Const FileExplorerMinWidthDip As Single = 760.0F
    Friend Const FileExplorerMinHeightDip As Single = 480.0F
    Friend Const FileExplorerWidthRatio As Single = 0.78F
    Friend Const FileExplorerHeightRatio As Single = 0.82F
    Friend Const FileExplorerVisualOverflowDip As Single = 16.0F

    ''' <summary>
    ''' DRAVOLIOSurfaceLayoutSizeTokens uses the same names with different values: minimum height 96
    ''' instead of 80, and ratios of 0.80 instead of 0.60. Choose between the two classes on
    ''' purpose.
    ''' </summary>
    Friend Const FallbackPreferredWidthDip As Single = 240.0F
    Friend Const FallbackPreferredHeightDip As Single = 160.0F
    Friend Const FallbackMinWidthDip As Single = 120.0F
    Friend Const FallbackMinHeightDip As Single = 80.0F
    Friend Const FallbackWidthRatio As Single = 0.60F
    Friend Const FallbackHeightRatio As Single = 0.60F

    ''' <summary>
    ''' The Private constructor on a NotInheritable class means the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

End Class
End Namespace
