' Carries the event data for a context menu on one item: the entry plus a SkiaSharp pixel anchor
' rectangle and point, all fixed at construction and read-only afterwards.
Imports ZenleNor.FileSystem

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOFilePickerItemContextMenuRequestedEventArgs
        Inherits EventArgs

        Friend Sub New(entry As FileSystemEntry, anchorRectPx As SkiaSharp.SKRect, pointPx As SkiaSharp.SKPoint)
            _Entry = entry
            _AnchorRectPx = anchorRectPx
            _PointPx = pointPx
        End Sub

        Friend ReadOnly Property Entry As FileSystemEntry
        Friend ReadOnly Property AnchorRectPx As SkiaSharp.SKRect
        Friend ReadOnly Property PointPx As SkiaSharp.SKPoint
    End Class

End Namespace
