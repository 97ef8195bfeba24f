' Holds the multiline mode, word-wrap flag and vertical scroll offset for a text input. The
' setters report whether anything changed, so callers can skip relayout. The vertical offset is
' kept at zero or above; no upper limit is applied here.
Imports System
Imports SkiaSharp

Namespace ZenleNor.TextInput

    Friend NotInheritable Class DRAVOLIOTextInputMultilineController

        Friend Property Enabled As Boolean
        Friend Property WordWrap As Boolean = True
        Friend Property VerticalScrollOffsetPx As Single

        Friend Function SetEnabled(value As Boolean) As Boolean

            If Enabled = value Then Return False

            Enabled = value
            ' Switching mode in either direction starts from the top.
            VerticalScrollOffsetPx = 0.0F
            Return True

        End Function

        Friend Function SetWordWrap(value As Boolean) As Boolean

            If WordWrap = value Then Return False

            WordWrap = value
            Return True

        End Function

        Friend Sub ScrollVerticalBy(deltaPx As Single)

            If Single.IsNaN(deltaPx) OrElse Single.IsInfinity(deltaPx) Then Return

            VerticalScrollOffsetPx += deltaPx
            ' Only the lower bound is enforced here, so a large delta can scroll past the end.
            ClampVerticalToZero()

        End Sub

        Friend Function SetVerticalScrollOffset(value As Single) As Boolean

            Dim normalized = If(Single.IsNaN(value) OrElse Single.IsInfinity(value), 0.0F, value)
            normalized = Math.Max(0.0F, normalized)
            ' Differences of 0.01 px or less count as no change. Setting 10.0 while the offset is
            ' 10.005 returns False and leaves 10.005 in place.
            If Math.Abs(VerticalScrollOffsetPx - normalized) <= 0.01F Then Return False

            VerticalScrollOffsetPx = normalized
            Return True

        End Function

        Friend Sub ClampVerticalToZero()

            If VerticalScrollOffsetPx < 0.0F Then
                VerticalScrollOffsetPx = 0.0F
            End If

        End Sub

        Friend Function ResolveHorizontalScrollOffset(singleLineScrollOffsetPx As Single) As Single

            ' With word wrap on, the single-line horizontal offset is ignored and 0 is returned.
            Return If(WordWrap, 0.0F, singleLineScrollOffsetPx)

        End Function

    End Class

End Namespace
