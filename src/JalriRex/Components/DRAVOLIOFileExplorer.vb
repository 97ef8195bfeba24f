' Value types for a file explorer: location kinds from a virtual root down to a single file, a
' two-member item kind, and a layout record of pixel-space rectangles. Both enums fix each
' member's integer explicitly.
Option Strict On
Option Explicit On


Namespace JalriRex.Components
#Region "Enums"
    Public Enum DRAVOLIOFileExplorerLocationKind
        Unknown = 0
        VirtualRoot = 1
        DriveRoot = 2
        SpecialFolder = 3
        Folder = 4
        FileItem = 5
    End Enum

    Public Enum DRAVOLIOFileExplorerItemKind
        Folder = 0
        FileItem = 1
    End Enum
#End Region

#Region "Layout"
    ''' <summary>
    ''' A plain data record; in a default instance every rectangle is empty and every number is
    ''' zero.
    ''' </summary>
    Friend Structure DRAVOLIOFileExplorerLayout
        Public OuterRectPx As SkiaSharp.SKRect
        Public OuterRadiusPx As Single

        Public HeaderRectPx As SkiaSharp.SKRect
        Public ContentRectPx As SkiaSharp.SKRect
        Public ToolbarRectPx As SkiaSharp.SKRect
        Public PaneHostRectPx As SkiaSharp.SKRect

        Public UsableRectPx As SkiaSharp.SKRect
        Public TreeRectPx As SkiaSharp.SKRect
        Public ListRectPx As SkiaSharp.SKRect
        Public SplitterRectPx As SkiaSharp.SKRect
        Public SplitterCenterXPx As Single
    End Structure
#End Region

#Region "Hit testing / resize"
#End Region
End Namespace
