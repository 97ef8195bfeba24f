' Event data for a context menu requested on an item: the item plus an anchor rectangle and a
' point, both SkiaSharp values, all stored unchanged without checks.
Option Strict On
Option Explicit On
Option Infer On

Imports System

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOFileExplorerItemContextMenuRequestedEventArgs
        Inherits EventArgs

        Friend Sub New(ByVal item As DRAVOLIOFileExplorerItem, ByVal anchorRectPx As SkiaSharp.SKRect, ByVal pointPx As SkiaSharp.SKPoint)

            Me.Item = item
            Me.AnchorRectPx = anchorRectPx
            Me.PointPx = pointPx

        End Sub

        Friend ReadOnly Property Item As DRAVOLIOFileExplorerItem

        Friend ReadOnly Property AnchorRectPx As SkiaSharp.SKRect

        Friend ReadOnly Property PointPx As SkiaSharp.SKPoint
    End Class
End Namespace
