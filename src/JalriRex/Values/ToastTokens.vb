' Toast size limits, padding, stacking and margin, action and close-button metrics, a cap on body
' lines, and open and close animation values.
Imports System.Diagnostics.CodeAnalysis

Namespace JalriRex.Values
' Tokens owned by Toast composition.
Friend NotInheritable Class ToastTokens
    ''' <summary>
    ''' Width ranges from 280 to 420, with a minimum height of 76.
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
    ''' <summary>
    ''' MaxBodyLines is an Integer count of 4, unlike the Single dimensions around it.
    ''' </summary>
    Friend Const MaxBodyLines As Integer = 4
    Friend Const CloseButtonSize As Single = 18.0F
    Friend Const CloseGap As Single = 8.0F
    Friend Const ActionHeight As Single = 28.0F
    Friend Const ActionMinWidth As Single = 76.0F
    Friend Const ActionPaddingX As Single = 10.0F
    Friend Const LifetimeBarHeight As Single = 3.0F
    Friend Const EnterSlide As Single = 12.0F
    ''' <summary>
    ''' The durations are Single milliseconds. Opening (180) takes longer than closing (150), and
    ''' the enter slide is 12.
    ''' </summary>
    Friend Const OpenDurationMs As Single = 180.0F
    Friend Const CloseDurationMs As Single = 150.0F

    Private Sub New()
    End Sub
End Class
End Namespace
