Option Strict On
Option Explicit On

Namespace ZenleNor.Values
    ''' <summary>
    ''' A NotInheritable Const holder that cannot be instantiated, like the other token classes.
    ''' </summary>
    Friend NotInheritable Class FilePickerTokens
        Friend Const OuterPad As Single = 12
        Friend Const HeaderBottomGap As Single = 8
        Friend Const FooterHeight As Single = 52
        Friend Const FooterTopGap As Single = 10
        ''' <summary>
        ''' Label 18, label gap 6 and row 40 add up to 64 dip. With FileNameRowGap the total is 72.
        ''' </summary>
        Friend Const FileNameRowHeight As Single = 40
        Friend Const FileNameRowGap As Single = 8
        ''' <summary>
        ''' 120 dip is ten times OuterPad 12.
        ''' </summary>
        Friend Const BodyMinHeight As Single = 120
        Friend Const FileNameLabelHeight As Single = 18
        Friend Const FileNameLabelGap As Single = 6
        Friend Const FooterInnerPadX As Single = 0
        Friend Const FooterInnerPadY As Single = 0
        Friend Const NavigationBarHeight As Single = 34
        Friend Const NavigationToolbarHorizontalPadding As Single = 10
        Friend Const NavigationToolbarVerticalInset As Single = 3
        Friend Const NavigationToolbarGap As Single = 8
        ''' <summary>
        ''' A 28-dip item plus two 3-dip insets equals NavigationBarHeight 34.
        ''' </summary>
        Friend Const NavigationToolbarItemHeight As Single = 28
        ''' <summary>
        ''' This path minimum of 220 is 60 more than ExplorerPathMinWidth 160 in FileBrowserTokens.
        ''' </summary>
        Friend Const NavigationPathMinWidth As Single = 220
        Friend Const FooterButtonOuterInsetX As Single = 18
        Friend Const FooterButtonGap As Single = 10
        ''' <summary>
        ''' A 42-dip button leaves 10 dip of FooterHeight 52.
        ''' </summary>
        Friend Const FooterButtonHeight As Single = 42
        ''' <summary>
        ''' Two 118-dip buttons, one 10-dip gap and two 18-dip outer insets take 282 dip.
        ''' </summary>
        Friend Const FooterButtonWidth As Single = 118
        ''' <summary>
        ''' The label padding of 18 equals FooterButtonOuterInsetX.
        ''' </summary>
        Friend Const FooterLabelPadX As Single = 18
        Friend Const FooterLabelSideGap As Single = 12
        Friend Const FooterLabelMinWidth As Single = 40
        ''' <summary>
        ''' Applied to OuterPad 12, 0.35 gives 4.2 and 0.18 gives 2.16, just over ShellSideInsetMin
        ''' 2.
        ''' </summary>
        Friend Const ShellOuterPadScale As Single = 0.35F
        Friend Const ShellSideInsetMin As Single = 2
        Friend Const ShellSideInsetOuterPadScale As Single = 0.18F
        Friend Const BrowserTopGapScale As Single = 0.45F
        ''' <summary>
        ''' 0.42 applied to OuterPad 12 would give 5.04.
        ''' </summary>
        Friend Const FooterBottomInsetScale As Single = 0.42F
        Friend Const FooterInnerPadYScale As Single = 0.72F

        Private Sub New()
        End Sub
    End Class
End Namespace
