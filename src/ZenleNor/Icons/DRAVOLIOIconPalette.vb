' Holds four immutable icon colours: primary, secondary, detail and highlight. They are given
' directly, derived from one base colour, or taken from the folder, file and drive presets. The
' presets use the three-argument SKColor constructor, so every preset colour except the highlight
' is fully opaque.
Imports SkiaSharp

Namespace ZenleNor.Icons
Public NotInheritable Class DRAVOLIOIconPalette

    Public ReadOnly Property Primary As SKColor
    Public ReadOnly Property Secondary As SKColor
    Public ReadOnly Property Detail As SKColor
    Public ReadOnly Property Highlight As SKColor

    Public Sub New(primary As SKColor, secondary As SKColor, detail As SKColor, highlight As SKColor)
        Me.Primary = primary
        Me.Secondary = secondary
        Me.Detail = detail
        Me.Highlight = highlight
    End Sub

    ''' <summary>
    ''' Keeps the base RGB and sets alpha to 92 for Secondary and 150 for Detail, while Primary
    ''' keeps the base alpha. Example: base (40, 120, 200, 255) gives Secondary (40, 120, 200, 92)
    ''' and Detail (40, 120, 200, 150). Highlight is white at alpha 26 for any base.
    ''' </summary>
    Public Shared Function FromColor(baseColor As SKColor) As DRAVOLIOIconPalette
        Return New DRAVOLIOIconPalette(
            baseColor,
            New SKColor(baseColor.Red, baseColor.Green, baseColor.Blue, 92),
            New SKColor(baseColor.Red, baseColor.Green, baseColor.Blue, 150),
            New SKColor(255, 255, 255, 26))
    End Function

    Public Shared Function FolderDefault() As DRAVOLIOIconPalette
        Return New DRAVOLIOIconPalette(
            New SKColor(232, 176, 72),
            New SKColor(198, 139, 48),
            New SKColor(122, 86, 34),
            New SKColor(255, 255, 255, 24))
    End Function

    Public Shared Function FileDefault() As DRAVOLIOIconPalette
        Return New DRAVOLIOIconPalette(
            New SKColor(244, 247, 251),
            New SKColor(188, 198, 213),
            New SKColor(112, 126, 148),
            New SKColor(255, 255, 255, 28))
    End Function

    Public Shared Function DriveDefault() As DRAVOLIOIconPalette
        Return New DRAVOLIOIconPalette(
            New SKColor(128, 143, 164),
            New SKColor(84, 99, 121),
            New SKColor(86, 214, 150),
            New SKColor(255, 255, 255, 22))
    End Function

End Class
End Namespace
