' Holds a text input's scroll offset in pixels and leaves the geometry to
' DRAVOLIOTextInputLayoutEngine. EnsureCaretVisible and EnsureInRange pass the current offset to
' the layout engine and store its answer. They then report whether the offset moved by at least
' 0.01 pixels, so callers can repaint only when scrolling happened. Every stored value passes
' through Normalize, which maps NaN, infinities and magnitudes below 0.01 to zero.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace JalriRex.TextInput
    Friend NotInheritable Class DRAVOLIOTextScrollEngine

        Private _offsetPx As Single

        Public Property OffsetPx As Single
            Get
                Return _offsetPx
            End Get
            Set(value As Single)
                ' The setter also normalizes, so values written from outside obey the same rules
                ' as the engine's results.
                _offsetPx = Normalize(value)
            End Set
        End Property

        Public Sub Reset()
            _offsetPx = 0.0F
        End Sub

        Public Function EnsureCaretVisible(layoutEngine As DRAVOLIOTextInputLayoutEngine,
                                           contentR As SKRect,
                                           paint As SKPaint,
                                           caretIndex As Integer,
                                           isRtl As Boolean,
                                           displayText As String) As Boolean
            ' Without a layout engine the offset is left untouched and no change is reported.
            If layoutEngine Is Nothing Then
                Return False
            End If

            Dim before = _offsetPx
            _offsetPx = layoutEngine.EnsureCaretVisible(contentR,
                                                        paint,
                                                        _offsetPx,
                                                        caretIndex,
                                                        isRtl,
                                                        displayText)
            ' Example: with a previous offset of 12.0 and an engine result of 12.005, the stored
            ' value changes but the 0.005 difference is below 0.01, so False is returned.
            _offsetPx = Normalize(_offsetPx)
            Return Math.Abs(before - _offsetPx) >= 0.01F
        End Function

        Public Function EnsureInRange(layoutEngine As DRAVOLIOTextInputLayoutEngine,
                                      contentR As SKRect,
                                      paint As SKPaint,
                                      isRtl As Boolean,
                                      displayText As String) As Boolean
            If layoutEngine Is Nothing Then
                Return False
            End If

            Dim before = _offsetPx
            _offsetPx = layoutEngine.EnsureScrollInRange(contentR, paint, _offsetPx, isRtl, displayText)
            _offsetPx = Normalize(_offsetPx)
            ' Same change test as EnsureCaretVisible, applied to the engine's range clamp instead
            ' of caret tracking.
            Return Math.Abs(before - _offsetPx) >= 0.01F
        End Function

        Private Shared Function Normalize(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 0.0F
            End If

            ' Tiny offsets snap to exactly zero, so a value such as 0.004 reads as unscrolled.
            If Math.Abs(value) < 0.01F Then
                Return 0.0F
            End If

            Return value
        End Function

    End Class
End Namespace
