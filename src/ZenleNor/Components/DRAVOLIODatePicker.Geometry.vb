' Sizing helpers for intrinsic measurement. One measures a single line of label text in the
' selection style. The other turns a layout measure context into a size context, supplying a
' default when none is given.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Components
Partial Public NotInheritable Class DRAVOLIODatePicker
    Inherits DRAVOLIOControlBase

    ''' <summary>
    ''' Measures with an unbounded width, so the result is the natural single-line width. A null
    ''' context or null text is passed on as no integration context or an empty string.
    ''' </summary>
    Private Shared Function MeasureIntrinsicText(context As DRAVOLIOSizeContext, text As String) As Single
        Dim measured As DRAVOLIOTextMeasureResult = DRAVOLIOLayoutTextMeasureGateway.Measure(
            If(context Is Nothing, Nothing, context.IntegrationContext),
            If(text, String.Empty),
            ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.SelectionText,
            Single.PositiveInfinity,
            False)
        ' Clamped at zero, so a negative measurement never shrinks the size.
        Return Math.Max(0.0F, measured.Size.Width)
    End Function

    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        ' A missing layout context falls back to the default size context rather than failing.
        If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        Return context.ToSizeContext()
    End Function

End Class
End Namespace
