' Holds the horizontal scroll offset of a single-line text input and delegates the scrolling
' decisions to the layout engine. Every stored value passes through Normalize, and each ensure
' method returns whether the offset moved by at least 0.01 px, which callers can use to decide on
' a repaint.
Imports System
Imports SkiaSharp

Namespace ZenleNor.TextInput

    Friend NotInheritable Class DRAVOLIOTextScrollEngine

        Private _offsetPx As Single

        Friend Property OffsetPx As Single
            Get
                Return _offsetPx
            End Get
            Set(value As Single)
                ' Values assigned through the property are normalized as well, so NaN or infinity
                ' can never be stored.
                _offsetPx = Normalize(value)
            End Set
        End Property

        Friend Sub Reset()

            _offsetPx = 0.0F

        End Sub

        Friend Function EnsureCaretVisible(layoutEngine As DRAVOLIOTextInputLayoutEngine,
                                           contentR As SKRect,
                                           paint As SKPaint,
                                           caretIndex As Integer,
                                           isRtl As Boolean,
                                           displayText As String,
                                           Optional crispRendering As Boolean = True) As Boolean

            If layoutEngine Is Nothing Then Return False

            Dim oldOffset = _offsetPx
            ' The layout engine computes the new offset from the current one; a Nothing engine
            ' leaves the offset unchanged and returns False.
            _offsetPx = layoutEngine.EnsureCaretVisible(contentR,
                                                        paint,
                                                        _offsetPx,
                                                        caretIndex,
                                                        isRtl,
                                                        displayText,
                                                        crispRendering)
            _offsetPx = Normalize(_offsetPx)

            ' For example, moving from 12.0 to 12.005 is reported as unchanged, even though the
            ' new value is stored.
            Return Math.Abs(oldOffset - _offsetPx) >= 0.01F

        End Function

        Friend Function EnsureInRange(layoutEngine As DRAVOLIOTextInputLayoutEngine,
                                      contentR As SKRect,
                                      paint As SKPaint,
                                      isRtl As Boolean,
                                      displayText As String) As Boolean

            If layoutEngine Is Nothing Then Return False

            Dim oldOffset = _offsetPx
            _offsetPx = layoutEngine.EnsureScrollInRange(contentR, paint, _offsetPx, isRtl, displayText)
            _offsetPx = Normalize(_offsetPx)

            Return Math.Abs(oldOffset - _offsetPx) >= 0.01F

        End Function

        Private Shared Function Normalize(value As Single) As Single

            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 0.0F
            End If

            ' Snaps tiny offsets to exactly zero; for example, 0.004 and -0.009 both become 0,
            ' while 0.01 is kept.
            Return If(Math.Abs(value) < 0.01F, 0.0F, value)

        End Function

    End Class

End Namespace
