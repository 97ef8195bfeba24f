Option Strict On
Option Explicit On

Namespace ZenleNor.Values
    ''' <summary>
    ''' A NotInheritable holder of Const panel strings, sizes and alphas, with no instances.
    ''' </summary>
    Friend NotInheritable Class NotificationPanelTokens
        Friend Const DefaultPanelTitle As String = "Notifications"
        Friend Const DefaultEmptyTitle As String = "All clear"
        Friend Const DefaultEmptyMessage As String = "No notifications to show"
        Friend Const DefaultNotificationTitle As String = "Notification"
        Friend Const DefaultNotificationMessage As String = "Notification message"

        ''' <summary>
        ''' 320 by 220 matches the FileBrowserTokens minimum size.
        ''' </summary>
        Friend Const MinWidthDip As Single = 320
        Friend Const MinHeightDip As Single = 220
        Friend Const DefaultWidthDip As Single = 430

        ''' <summary>
        ''' Left and right padding total 32, which leaves 288 inside MinWidthDip 320 and 398 inside
        ''' DefaultWidthDip 430.
        ''' </summary>
        Friend Const PaddingLeftDip As Single = 16
        Friend Const PaddingTopDip As Single = 14
        Friend Const PaddingRightDip As Single = 16
        Friend Const PaddingBottomDip As Single = 16

        ''' <summary>
        ''' Header 34 plus gap 10 takes 44 dip. The 24-dip badge is 10 less than the header.
        ''' </summary>
        Friend Const HeaderHeightDip As Single = 34
        Friend Const HeaderContentGapDip As Single = 10
        Friend Const HeaderBadgeHeightDip As Single = 24

        ''' <summary>
        ''' Top padding 14, header 34, gap 10, two rows of 156 and bottom padding 16 sum to 230,
        ''' which is above MinHeightDip 220.
        ''' </summary>
        Friend Const MinimumVisibleRows As Integer = 2
        ''' <summary>
        ''' Four rows of 74 with three 8-dip gaps take 320 dip. The two-row minimum takes 2 × 74 + 8
        ''' = 156.
        ''' </summary>
        Friend Const DefaultVisibleRows As Integer = 4
        ''' <summary>
        ''' With four rows, the same sum is 14 + 34 + 10 + 320 + 16 = 394.
        ''' </summary>
        Friend Const RowHeightDip As Single = 74
        Friend Const RowGapDip As Single = 8
        Friend Const RowRadiusDip As Single = 14
        Friend Const RowAccentPanelWidthDip As Single = 30
        ''' <summary>
        ''' Text starts 20 dip past the 30-dip accent panel.
        ''' </summary>
        Friend Const RowTextLeftDip As Single = 50
        Friend Const RowPaddingRightDip As Single = 12
        ''' <summary>
        ''' Dot center x 18 plus UnreadDotRadiusDip 4.2 reaches 22.2, inside the 30-dip accent
        ''' panel. Text begins at 50.
        ''' </summary>
        Friend Const RowDotCenterXDip As Single = 18
        Friend Const RowDotCenterYDip As Single = 25
        Friend Const UnreadDotRadiusDip As Single = 4.2
        Friend Const ReadDotRadiusDip As Single = 2.8
        Friend Const RowTitleTopDip As Single = 12
        Friend Const RowTitleHeightDip As Single = 19
        Friend Const RowMessageGapDip As Single = 4
        ''' <summary>
        ''' Title top 12, title 19, gap 4 and message 23 end at 58 of the 74-dip row.
        ''' </summary>
        Friend Const RowMessageHeightDip As Single = 23
        ''' <summary>
        ''' Timestamp top 11 plus height 17 reaches 28. The 74-dip slot width equals RowHeightDip.
        ''' </summary>
        Friend Const RowTimestampTopDip As Single = 11
        Friend Const TimestampHeightDip As Single = 17
        Friend Const TimestampSlotWidthDip As Single = 74
        ''' <summary>
        ''' The action slot is 82 wide, 8 more than TimestampSlotWidthDip, and that 8 equals
        ''' MetaGapDip.
        ''' </summary>
        Friend Const ActionSlotWidthDip As Single = 82
        Friend Const ActionHeightDip As Single = 23
        Friend Const ActionBottomDip As Single = 10
        Friend Const MetaGapDip As Single = 8

        ''' <summary>
        ''' Icon top 16, icon 38, gap 12, title 22, gap 4 and message 24 sum to 116 of this 150.
        ''' </summary>
        Friend Const EmptyStateHeightDip As Single = 150
        ''' <summary>
        ''' Icon top 16 plus half of 38 puts the icon center at 35.
        ''' </summary>
        Friend Const EmptyIconDiameterDip As Single = 38
        Friend Const EmptyIconTopDip As Single = 16
        Friend Const EmptyTitleGapDip As Single = 12
        Friend Const EmptyTitleHeightDip As Single = 22
        Friend Const EmptyMessageGapDip As Single = 4
        Friend Const EmptyMessageHeightDip As Single = 24

        ''' <summary>
        ''' Text alphas step down from title 246 to message 212 to muted 176.
        ''' </summary>
        Friend Const TitleTextAlpha As Byte = 246
        Friend Const MessageTextAlpha As Byte = 212
        Friend Const MutedTextAlpha As Byte = 176
        Friend Const CountPillFillAlpha As Byte = 34
        Friend Const CountPillStrokeAlpha As Byte = 88
        ''' <summary>
        ''' Unread and read values pair up as fill 82/42, stroke 126/54 and dot 236/138, with dot
        ''' radius 4.2/2.8.
        ''' </summary>
        Friend Const UnreadRowFillAlpha As Byte = 82
        Friend Const ReadRowFillAlpha As Byte = 42
        Friend Const UnreadRowStrokeAlpha As Byte = 126
        Friend Const ReadRowStrokeAlpha As Byte = 54
        ''' <summary>
        ''' Going from 106 to 28, the accent panel's end alpha is about a quarter of its fill alpha.
        ''' </summary>
        Friend Const RowAccentPanelFillAlpha As Byte = 106
        Friend Const RowAccentPanelEndAlpha As Byte = 28
        Friend Const UnreadDotAlpha As Byte = 236
        Friend Const ReadDotAlpha As Byte = 138
        Friend Const ActionFillAlpha As Byte = 42
        ''' <summary>
        ''' The empty icon fill is 28 and its stroke is 160, so the outline is far stronger than the
        ''' fill.
        ''' </summary>
        Friend Const EmptyIconFillAlpha As Byte = 28
        Friend Const EmptyIconStrokeAlpha As Byte = 160

        ''' <summary>
        ''' The private constructor rules out instances.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class
End Namespace
