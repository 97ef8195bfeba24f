' Holds the shared geometry and alpha constants for icons designed in a 24-unit square, plus
' helpers for derived rectangles, alpha-adjusted colours and DPI checking.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace JalriRex.Icons
    Public NotInheritable Class DRAVOLIOIconMetrics

        Public Const ViewBoxSize As Single = 24.0F
        Public Const ContentInset As Single = 3.0F
        Public Const StrokeNormal As Single = 1.82F
        Public Const StrokeSupportExtra As Single = 0.58F
        Public Const StrokeSupportAlpha As Byte = 46
        Public Const FillShadowAlpha As Byte = 34
        Public Const FillHighlightAlpha As Byte = 38

        Private Sub New()
        End Sub

        Public Shared Function ViewBox() As SKRect
            Return New SKRect(0.0F, 0.0F, ViewBoxSize, ViewBoxSize)
        End Function

        Public Shared Function ContentBox() As SKRect
            ' Insetting by 3 on every side gives the rectangle (3,3)-(21,21), which is an 18-unit
            ' drawing area.
            Return New SKRect(ContentInset, ContentInset, ViewBoxSize - ContentInset, ViewBoxSize - ContentInset)
        End Function

        Public Shared Function Shrink(box As SKRect, amount As Single) As SKRect
            ' Moves all four edges inward by amount; a negative amount grows the box, and an
            ' amount over half the width gives Left greater than Right.
            Return New SKRect(box.Left + amount, box.Top + amount, box.Right - amount, box.Bottom - amount)
        End Function

        Public Shared Function WithAlpha(color As SKColor, alpha As Byte) As SKColor
            ' Keeps the RGB channels and replaces only alpha; for example, WithAlpha(color,
            ' FillShadowAlpha) gives the same colour at alpha 34 of 255.
            Return New SKColor(color.Red, color.Green, color.Blue, alpha)
        End Function

        Public Shared Function SafeDpi(dpi As Single) As Single
            ' NaN fails the <= test, so it needs its own check; 0, -2, NaN and +Infinity all
            ' return 1, while 1.5 passes through unchanged.
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
                Return 1.0F
            End If

            Return dpi
        End Function

    End Class
End Namespace
