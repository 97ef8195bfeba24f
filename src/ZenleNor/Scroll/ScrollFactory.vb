' Builds a SkiaScrollAdapter from a theme context. One ScrollMetrics, made from the context's DPI
' and the two DIP sizes, is shared by the layout, the painter and the adapter. The painter also
' gets the context and the scrollbar contract, and the optional invalidate callback goes to the
' adapter.
Imports ZenleNor.SkiaScroll
Imports ZenleNor.Theming

Namespace ZenleNor.Scroll
    Friend NotInheritable Class ScrollFactory
        Private Sub New()
        End Sub
        Friend Shared Function Create(
            ctx As JalriRexContext,
            Optional invalidate As Action = Nothing,
            Optional trackThicknessDip As Single = 10.0F,
            Optional thumbMinSizeDip As Single = 36.0F
        ) As SkiaScrollAdapter
            If ctx Is Nothing Then Throw New ArgumentNullException(NameOf(ctx))
            Dim dpi = ctx.Dpi
            ' A zero, negative, NaN or infinite DPI falls back to 1, so the metrics never scale by
            ' an unusable factor.
            If dpi <= 0 OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F
            Dim metrics As New ScrollMetrics(dpi, trackThicknessDip, thumbMinSizeDip)
            Dim layout As New ScrollbarLayout(metrics)
            ' The contract is keyed by the marker type, so a missing registration surfaces here,
            ' before any painter is built.
            Dim contract = Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOScrollBarContract))
            Dim painter As New ScrollbarPainter(metrics, ctx, contract)
            Return New SkiaScrollAdapter(metrics, layout, painter, invalidate)
        End Function

    End Class

End Namespace
