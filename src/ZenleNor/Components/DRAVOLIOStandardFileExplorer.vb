Option Strict On

Namespace ZenleNor.Components

Public Enum DRAVOLIOFileExplorerItemKind
    Folder = 0
    FileItem = 1
End Enum

Friend Structure DRAVOLIOFileExplorerLayout
    Friend OuterRectPx As SkiaSharp.SKRect
    Friend HeaderRectPx As SkiaSharp.SKRect
    Friend ContentRectPx As SkiaSharp.SKRect
    Friend ToolbarRectPx As SkiaSharp.SKRect
    Friend PaneHostRectPx As SkiaSharp.SKRect
    Friend UsableRectPx As SkiaSharp.SKRect
    Friend TreeRectPx As SkiaSharp.SKRect
    Friend ListRectPx As SkiaSharp.SKRect
    Friend SplitterRectPx As SkiaSharp.SKRect
    Friend SplitterCenterXPx As Single
End Structure

''' <summary>
''' Folder and FileItem are 4 and 5 here but 0 and 1 in DRAVOLIOFileExplorerItemKind, so casts
''' between the two enums mismatch.
''' </summary>
Public Enum DRAVOLIOFileExplorerLocationKind
    Unknown = 0
    VirtualRoot = 1
    DriveRoot = 2
    SpecialFolder = 3
    Folder = 4
    FileItem = 5
End Enum

End Namespace
