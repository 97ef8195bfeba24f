' Fixed layout sizes for the file picker: outer padding, header and footer bands with their gaps,
' the file-name row and its label, and a body minimum of 120.
Imports System.Diagnostics.CodeAnalysis

Namespace JalriRex.Values
' Hosts FilePickerComposition; FileBrowser-owned metrics stay in source.
Friend NotInheritable Class FilePickerTokens
    Friend Const OuterPad As Single = 12.0F
    Friend Const HeaderHeight As Single = 40.0F
    Friend Const HeaderBottomGap As Single = 8.0F
    Friend Const FooterHeight As Single = 52.0F
    Friend Const FooterTopGap As Single = 10.0F
    Friend Const FileNameRowHeight As Single = 40.0F
    Friend Const FileNameRowGap As Single = 8.0F
    Friend Const TitlePadX As Single = 12.0F
    ''' <summary>
    ''' Several entries are 0 (this nudge and the footer inner padding), so they add no offset at
    ''' their current values.
    ''' </summary>
    Friend Const TitleBaselineNudge As Single = 0.0F
    Friend Const BodyMinHeight As Single = 120.0F
    ''' <summary>
    ''' DividerAlpha is a Byte, so 20 is on a 0–255 scale.
    ''' </summary>
    Friend Const DividerAlpha As Byte = 20
    Friend Const FileNameLabelHeight As Single = 18.0F
    Friend Const FileNameLabelGap As Single = 6.0F
    Friend Const FooterInnerPadX As Single = 0.0F
    Friend Const FooterInnerPadY As Single = 0.0F

    Private Sub New()
    End Sub
End Class
End Namespace
