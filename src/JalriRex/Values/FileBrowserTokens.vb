' Fixed sizes for the file browser: a minimum of 320 by 220, rows of 36 under a header of 38 and a
' breadcrumb bar of 34, and padding and column gap of 10.
Imports System.Diagnostics.CodeAnalysis

Namespace JalriRex.Values
' Owner of FileBrowser composition structure and visual treatment.
Friend NotInheritable Class FileBrowserTokens
    Friend Const MinWidth As Single = 320.0F
    Friend Const MinHeight As Single = 220.0F
    Friend Const RowHeight As Single = 36.0F
    Friend Const HeaderHeight As Single = 38.0F
    Friend Const BreadcrumbHeight As Single = 34.0F
    Friend Const ContentPadX As Single = 10.0F
    Friend Const ContentPadY As Single = 10.0F
    Friend Const IconSize As Single = 16.0F
    Friend Const ColumnGap As Single = 10.0F

    Private Sub New()
    End Sub
End Class
End Namespace
