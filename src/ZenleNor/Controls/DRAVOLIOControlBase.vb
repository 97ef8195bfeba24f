' Declares the per-instance state that the other partial parts read and write.
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Controls
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Partial Public MustInherit Class DRAVOLIOControlBase
        Private _host As ThemeHost
        Private _invalidate As Action
        Private _disposed As Boolean
        Private _isAttached As Boolean
        Private _visible As Boolean = True
        Private _enabled As Boolean = True
        Private _boundsL As SKRect
        Private _clipBoundsL As SKRect?
        Private _lastLayoutSlot As DRAVOLIOLayoutSlot
        Private _layoutSlotGeneration As Long
        ''' <summary>
        ''' A slot is current only while this value equals _layoutSlotGeneration; -1 means no slot
        ''' is cached.
        ''' </summary>
        Private _lastLayoutSlotGeneration As Long = -1
        Private _hasKeyboardFocus As Boolean
        ''' <summary>
        ''' Guards InvalidateVisual against reentry while the invalidate action runs.
        ''' </summary>
        Private _invalidatePending As Boolean
        Private _childLayer As ControlsLayer
        Private _runtimeServices As DRAVOLIOControlRuntimeServices
    End Class
End Namespace
