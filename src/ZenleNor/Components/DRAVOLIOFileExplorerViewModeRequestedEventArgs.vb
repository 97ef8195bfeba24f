Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Components

    ''' <summary>
    ''' DRAVOLIOFileExplorerViewModeRequestedEventArgs
    ''' 
    ''' Responsibility
    ''' - Carry FileExplorer view-mode popup anchor geometry and the current view mode.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFileExplorerViewModeRequestedEventArgs
        Inherits EventArgs

        Friend Sub New(anchorRectPx As SKRect, currentViewMode As DRAVOLIOListViewMode)
            Me.AnchorRectPx = anchorRectPx
            Me.CurrentViewMode = currentViewMode
        End Sub

        Friend ReadOnly Property AnchorRectPx As SKRect
        Friend ReadOnly Property CurrentViewMode As DRAVOLIOListViewMode
        ''' <summary>
        ''' The anchor and mode are fixed at construction. Only Handled can change after the event
        ''' is raised.
        ''' </summary>
        Friend Property Handled As Boolean

    End Class

End Namespace
