' Gathers the fixed sizes, spacings, alpha levels and literal strings for single avatars, avatar
' groups and the group's overflow popup as Friend constants. Friend keeps them visible only inside
' this assembly, and none of them is computed at run time. Lengths carry a Dip suffix, and the
' Byte values are alphas, so each lies between 0 and 255. There is no shared state and no call
' order; every member is read straight through the class name.
Imports SkiaSharp

Namespace ZenleNor.Values
    ' ── Avatar widget token set ──
    Friend NotInheritable Class AvatarTokens
        ''' <summary>
        ''' The private constructor, together with NotInheritable, keeps the class from being
        ''' created or subclassed, so it serves only as a holder of shared constants.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The three single-avatar sizes rise in order (32, then 44, then 56). Any change should
        ''' keep MinSizeDip at or below the other two.
        ''' </summary>
        Friend Const MinSizeDip As Single = 32.0F
        Friend Const DefaultSizeDip As Single = 44.0F
        Friend Const LargeSizeDip As Single = 56.0F
        Friend Const GroupDefaultHeightDip As Single = 52.0F
        ''' <summary>
        ''' GroupMinWidthDip (132) stays below GroupPreferredWidthDip (260).
        ''' </summary>
        Friend Const GroupMinWidthDip As Single = 132.0F
        Friend Const GroupPreferredWidthDip As Single = 260.0F
        Friend Const GroupPaddingHorizontalDip As Single = 6.0F
        Friend Const GroupPaddingVerticalDip As Single = 4.0F
        Friend Const GroupOverlapDip As Single = 12.0F
        Friend Const GroupExtraMinWidthDip As Single = 38.0F
        Friend Const GroupMaxVisibleDefault As Integer = 5

        ''' <summary>
        ''' DefaultInitials, a single character, fits within this three-character limit.
        ''' </summary>
        Friend Const MaxInitialsLength As Integer = 3
        Friend Const MaxDisplayNameLength As Integer = 96
        ''' <summary>
        ''' This is a ratio, not a length. At DefaultSizeDip it works out to 44 × 0.28 = 12.32 dip.
        ''' </summary>
        Friend Const PresenceSizeRatio As Single = 0.28F
        Friend Const PresenceBorderDip As Single = 2.0F

        Friend Const RingStrokeDip As Single = 1.5F
        Friend Const FocusStrokeDip As Single = 1.6F
        Friend Const VisualHitSlopDip As Single = 1.0F

        ''' <summary>
        ''' The top fill alpha (235) is set above the bottom one (215).
        ''' </summary>
        Friend Const FillTopAlpha As Byte = 235
        Friend Const FillBottomAlpha As Byte = 215
        Friend Const TextAlpha As Byte = 235
        Friend Const MutedTextAlpha As Byte = 185
        Friend Const DisabledAlpha As Byte = 88
        Friend Const HoverAlpha As Byte = 38
        Friend Const PressedAlpha As Byte = 64
        Friend Const SelectedAlpha As Byte = 96
        Friend Const RingAlpha As Byte = 128
        Friend Const FocusAlpha As Byte = 176
        Friend Const SelectedIntegratedStrokeAlpha As Byte = 190
        Friend Const SurfaceAlpha As Byte = 30

        Friend Const DefaultInitials As String = "?"
        Friend Const GroupExtraPrefix As String = "+"

        ''' <summary>
        ''' The four presence values are distinct lowercase literal strings.
        ''' </summary>
        Friend Const OnlinePresence As String = "online"
        Friend Const BusyPresence As String = "busy"
        Friend Const AwayPresence As String = "away"
        Friend Const OfflinePresence As String = "offline"

        Friend Const OverflowPopupContentName As String = "DRAVOLIO.AvatarGroup.Overflow"
        Friend Const OverflowPopupTitle As String = "People"
        Friend Const OverflowPopupDefaultDetail As String = "Participant"
        Friend Const OverflowPopupWidthDip As Single = 248.0F
        Friend Const OverflowPopupPaddingDip As Single = 10.0F
        Friend Const OverflowPopupHeaderHeightDip As Single = 22.0F
        Friend Const OverflowPopupHeaderGapDip As Single = 4.0F
        Friend Const OverflowPopupRowHeightDip As Single = 42.0F
        Friend Const OverflowPopupAvatarSizeDip As Single = 30.0F
        Friend Const OverflowPopupRowPaddingDip As Single = 8.0F
        Friend Const OverflowPopupTextGapDip As Single = 10.0F
        Friend Const OverflowPopupRadiusDip As Single = 16.0F
        Friend Const OverflowPopupRowRadiusDip As Single = 12.0F
        Friend Const OverflowPopupGapDip As Single = 8.0F
        Friend Const OverflowPopupStrokeDip As Single = 1.0F
        Friend Const OverflowPopupScrollTrackWidthDip As Single = 3.0F
        Friend Const OverflowPopupScrollMinThumbDip As Single = 18.0F
        ''' <summary>
        ''' Six rows at OverflowPopupRowHeightDip come to 6 × 42 = 252 dip of rows, before the
        ''' header, gaps and padding.
        ''' </summary>
        Friend Const OverflowPopupMaxVisibleRows As Integer = 6
        Friend Const OverflowPopupSurfaceAlpha As Byte = 246
        Friend Const OverflowPopupStrokeAlpha As Byte = 116
        Friend Const OverflowPopupScrollAlpha As Byte = 92
    End Class
End Namespace
