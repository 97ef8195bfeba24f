Imports System.Windows.Forms
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Layout
Imports SkiaSharp

Namespace ZenleNor.Components
    Partial Public NotInheritable Class DRAVOLIOTreeGrid

        ''' <summary>
        ''' Preferred and minimum sizes both run the full intrinsic measure with the control's
        ''' SizeIntent and keep one part of the same result, so they share its padding and caps.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            ' A caller that needs both sizes runs the measure twice, once through each method.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Turns a layout-measure context into the size context that MeasureIntrinsicSize takes.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A missing context falls back to the default that EnsureContext produces.
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            ' Normalising again here covers callers that reach MeasureIntrinsicSize directly with
            ' a Nothing context.
            Dim metrics As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' These sizes are fixed and do not depend on row or column count. Content changes
            ' request a layout refresh but do not change these numbers.
            Dim desired As New SKSize(Values.TreeGridTokens.PreferredWidthDip, Values.TreeGridTokens.PreferredHeightDip)
            Dim minimum As New SKSize(Values.TreeGridTokens.MinWidthDip, Values.TreeGridTokens.MinHeightDip)

            ' The maximum caps width at MaxWidthDip while PositiveInfinity leaves height without
            ' an upper bound here. The padding inset uses PaddingDip on all four sides, and the
            ' next two insets are empty.
            Return DRAVOLIOSizeResolver.FromMeasured(
                desired,
                minimum,
                New SKSize(Values.TreeGridTokens.MaxWidthDip, Single.PositiveInfinity),
                intent,
                metrics,
                True,
                True,
                New DRAVOLIOLayoutInset(Values.TreeGridTokens.PaddingDip, Values.TreeGridTokens.PaddingDip, Values.TreeGridTokens.PaddingDip, Values.TreeGridTokens.PaddingDip),
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

    End Class
End Namespace
