' Tracks one horizontal drag-resize gesture at a time. Begin records the target index, the pointer
' start and the normalized bounds, and starts the drag. Update converts each pointer position into
' a clamped DIP value and reports it only when it moved at least WidthChangeEpsilonDip from the
' last reported value. EndDrag stops the drag, and Cancel also resets every field. All the
' arithmetic goes through DRAVOLIOResizeInteractionPolicy.
Imports System.Runtime.CompilerServices
Imports SkiaSharp


Namespace ZenleNor.Components
Friend NotInheritable Class DRAVOLIODragResizeController
    Private _isDragging As Boolean
    ''' <summary>
    ''' -1 means no target; EndDrag and Cancel restore it.
    ''' </summary>
    Private _targetIndex As Integer = -1
    Private _startPointerXPx As Single
    Private _startValueDip As Single
    Private _minValueDip As Single
    Private _maxValueDip As Single = DRAVOLIOResizeInteractionPolicy.DefaultMaximumDip
    Private _lastValueDip As Single
    Private _directionSign As Single = 1.0F
    Friend ReadOnly Property IsDragging As Boolean
        Get
            Return _isDragging
        End Get
    End Property
    Friend ReadOnly Property TargetIndex As Integer
        Get
            Return _targetIndex
        End Get
    End Property
    Friend ReadOnly Property LastValueDip As Single
        Get
            Return _lastValueDip
        End Get
    End Property
    Friend Function Begin(targetIndex As Integer,
                          startPointerXPx As Single,
                          startValueDip As Single,
                          minValueDip As Single,
                          Optional maxValueDip As Single = DRAVOLIOResizeInteractionPolicy.DefaultMaximumDip,
                          Optional directionSign As Single = 1.0F) As Boolean
        ' A negative index is refused without touching any state, so a drag already in progress
        ' continues.
        If targetIndex < 0 Then Return False
        _targetIndex = targetIndex
        _startPointerXPx = startPointerXPx
        _minValueDip = DRAVOLIOResizeInteractionPolicy.NormalizeMinimumDip(minValueDip, DRAVOLIOResizeInteractionPolicy.DefaultMinimumDip)
        _maxValueDip = DRAVOLIOResizeInteractionPolicy.NormalizeMaximumDip(maxValueDip)
        ' The start value is clamped into the bounds (10 with a minimum of 24 starts at 24) and
        ' becomes the baseline for change detection.
        _startValueDip = DRAVOLIOResizeInteractionPolicy.ClampDip(startValueDip, _minValueDip, _maxValueDip)
        _lastValueDip = _startValueDip
        ' Any negative sign becomes -1 and anything else, zero included, becomes 1; with -1,
        ' moving the pointer left increases the value.
        _directionSign = 1.0F
        If directionSign < 0.0F Then _directionSign = -1.0F
        _isDragging = True
        Return True
    End Function
    ''' <summary>
    ''' nextValueDip is written only when True is returned; otherwise the caller's variable keeps
    ''' its value.
    ''' </summary>
    Friend Function Update(currentPointerXPx As Single, dpi As Single, ByRef nextValueDip As Single) As Boolean
        If Not _isDragging Then Return False
        Dim computedValueDip = DRAVOLIOResizeInteractionPolicy.ComputeHorizontalDip(_startValueDip, _startPointerXPx, currentPointerXPx, dpi, _minValueDip, _maxValueDip, _directionSign)
        If Not DRAVOLIOResizeInteractionPolicy.HasMeaningfulWidthChange(_lastValueDip, computedValueDip) Then
            Return False
        End If
        _lastValueDip = computedValueDip
        nextValueDip = computedValueDip
        Return True
    End Function
    ''' <summary>
    ''' Unlike Cancel, keeps the bounds and LastValueDip, so the final value stays readable after
    ''' the drag ends.
    ''' </summary>
    Friend Function EndDrag() As Boolean
        If Not _isDragging Then Return False
        _isDragging = False
        _targetIndex = -1
        Return True
    End Function
    Friend Sub Cancel()
        _isDragging = False
        _targetIndex = -1
        _startPointerXPx = 0.0F
        _startValueDip = 0.0F
        _minValueDip = DRAVOLIOResizeInteractionPolicy.DefaultMinimumDip
        _maxValueDip = DRAVOLIOResizeInteractionPolicy.DefaultMaximumDip
        _lastValueDip = 0.0F
        _directionSign = 1.0F
    End Sub
End Class
End Namespace
