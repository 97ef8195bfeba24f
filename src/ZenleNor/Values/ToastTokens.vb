' Holds the toast's width and height bounds, margins, paddings, button and action sizes, body line
' limit, lifetime bar height and animation timings as Friend constants.
Namespace ZenleNor.Values
    ' ── Toast control token set ──
    Friend NotInheritable Class ToastTokens
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Toast widths run from 280 to 420, with MinHeight at 76.
        ''' </summary>
        Friend Const MinWidth As Single = 280.0F
        Friend Const MaxWidth As Single = 420.0F
        Friend Const MinHeight As Single = 76.0F
        Friend Const OuterMargin As Single = 18.0F
        Friend Const StackGap As Single = 10.0F
        Friend Const PaddingX As Single = 14.0F
        Friend Const PaddingY As Single = 12.0F
        Friend Const AccentStripWidth As Single = 5.0F
        Friend Const TitleGap As Single = 4.0F
        Friend Const BodyGap As Single = 10.0F
        Friend Const MaxBodyLines As Integer = 4
        ''' <summary>
        ''' The glyph button and the close button are the same size, 26 dip.
        ''' </summary>
        Friend Const ToastGlyphButtonSize As Single = 26.0F
        Friend Const ToastGlyphIconPadding As Single = 4.5F
        Friend Const CloseButtonSize As Single = 26.0F
        Friend Const CloseGap As Single = 7.0F
        Friend Const ToastGlyphButtonGap As Single = 6.0F
        Friend Const ActionHeight As Single = 28.0F
        Friend Const ActionMinWidth As Single = 76.0F
        Friend Const ActionPaddingX As Single = 10.0F
        Friend Const LifetimeBarHeight As Single = 3.0F
        Friend Const EnterSlide As Single = 12.0F
        ''' <summary>
        ''' These durations are in milliseconds and are stored as Single. Opening (180) runs longer
        ''' than closing (150).
        ''' </summary>
        Friend Const OpenDurationMs As Single = 180.0F
        Friend Const CloseDurationMs As Single = 150.0F
    End Class
End Namespace
