' Bundles the transfer list's two-panel sizing, row and button metrics, item limits, alphas and
' default labels as compile-time constants. Values are inlined where they are read, and the
' private constructor keeps the class from being created.
Option Strict On
Option Explicit On

Namespace ZenleNor.Values
    Friend NotInheritable Class TransferListTokens
        Friend Const MinWidthDip As Single = 520
        Friend Const PreferredWidthDip As Single = 760
        Friend Const MaxWidthDip As Single = 1180
        Friend Const MinHeightDip As Single = 260
        ''' <summary>
        ''' The contract minimums (260 by 220) are below the regular minimums (520 by 260), so the
        ''' two sets differ and both must be kept.
        ''' </summary>
        Friend Const ContractMinWidthDip As Single = 260
        Friend Const ContractMinHeightDip As Single = 220
        Friend Const PreferredHeightDip As Single = 360
        Friend Const PaddingDip As Single = 16
        Friend Const PanelPaddingDip As Single = 12
        Friend Const GapDip As Single = 12
        ''' <summary>
        ''' Two 16 dip outer paddings, two 12 dip gaps and the 72 dip center rail use 128 of the 520
        ''' minimum width, leaving 392 for the panels.
        ''' </summary>
        Friend Const CenterRailWidthDip As Single = 72
        Friend Const HeaderHeightDip As Single = 30
        Friend Const RowHeightDip As Single = 34
        Friend Const RowGapDip As Single = 4
        Friend Const ButtonHeightDip As Single = 32
        Friend Const ButtonGapDip As Single = 8
        Friend Const ButtonRadiusDip As Single = 12
        Friend Const PanelRadiusDip As Single = 16
        Friend Const FocusStrokeDip As Single = 2
        ''' <summary>
        ''' Eight 34 dip rows with 4 dip gaps only between rows span 8 × 34 + 7 × 4 = 300 dip.
        ''' MaxStoredItems at 512 caps stored items separately from visible rows.
        ''' </summary>
        Friend Const MaxVisibleRows As Integer = 8
        Friend Const MaxStoredItems As Integer = 512
        Friend Const PanelFillAlpha As Byte = 30
        Friend Const PanelStrokeAlpha As Byte = 62
        Friend Const RowHoverAlpha As Byte = 34
        Friend Const RowPressedAlpha As Byte = 54
        Friend Const RowSelectedAlpha As Byte = 74
        Friend Const ButtonFillAlpha As Byte = 36
        Friend Const ButtonHoverAlpha As Byte = 58
        Friend Const ButtonPressedAlpha As Byte = 84
        Friend Const ButtonDisabledAlpha As Byte = 28
        Friend Const TextAlpha As Byte = 232
        Friend Const MutedTextAlpha As Byte = 164
        Friend Const EmptyTextAlpha As Byte = 132
        Friend Const CountTextAlpha As Byte = 150
        Friend Const DefaultTitle As String = "Transfer list"
        Friend Const DefaultAvailableTitle As String = "Available"
        Friend Const DefaultSelectedTitle As String = "Selected"
        Friend Const EmptyAvailableText As String = "No available items"
        Friend Const EmptySelectedText As String = "No selected items"

        Private Sub New()
        End Sub
    End Class
End Namespace
