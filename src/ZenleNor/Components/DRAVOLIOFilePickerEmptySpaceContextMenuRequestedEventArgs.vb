Namespace ZenleNor.Components

    ''' <summary>
    ''' Raised when the user requests a context menu on the File Picker body's empty space.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFilePickerEmptySpaceContextMenuRequestedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Carries no entry, only the anchor rectangle and the click point, both stored as given.
        ''' </summary>
        Friend Sub New(anchorRectPx As SkiaSharp.SKRect, pointPx As SkiaSharp.SKPoint)
            _AnchorRectPx = anchorRectPx
            _PointPx = pointPx
        End Sub

        Friend ReadOnly Property AnchorRectPx As SkiaSharp.SKRect
        Friend ReadOnly Property PointPx As SkiaSharp.SKPoint
    End Class

End Namespace
