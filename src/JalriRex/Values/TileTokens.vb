Imports System.Diagnostics.CodeAnalysis

' Theme-level definitions for control classes in Theme/Controls/.
Namespace JalriRex.Values
'8==================================================================================
' Owner of Tile geometry and rendering.
'8==================================================================================
Friend NotInheritable Class TileTokens
    ''' <summary>
    ''' Values are dp, like the IconSize entry below.
    ''' </summary>
    Friend Const CaptionGap        As Single = 7.0F
    Friend Const CaptionMaxWidthInset As Single = 8.0F
    Friend Const IconSize          As Single = 24.0F    ' default tile icon size in dp

    Private Sub New()
    End Sub
End Class
End Namespace
