Imports System.Windows.Forms
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Layout
Imports SkiaSharp

Namespace ZenleNor.Components
    Partial Public NotInheritable Class DRAVOLIOTreeGrid

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A missing context falls back to the default that EnsureContext produces.
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim metrics As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' These sizes are fixed and do not depend on row or column count. Content changes
            ' request a layout refresh but do not change these numbers.
            Dim desired As New SKSize(900.0F, 500.0F)
            Dim minimum As New SKSize(600.0F, 340.0F)

            Return DRAVOLIOSizeResolver.FromMeasured(
                desired,
                minimum,
                New SKSize(1360.0F, Single.PositiveInfinity),
                intent,
                metrics,
                True,
                True,
                New DRAVOLIOLayoutInset(16.0F, 16.0F, 16.0F, 16.0F),
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

    End Class
End Namespace
