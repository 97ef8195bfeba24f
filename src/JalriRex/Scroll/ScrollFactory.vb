Imports JalriRex.SkiaScroll
Imports JalriRex.Theming
Imports JalriRex.Architecture

Namespace JalriRex.Scroll

    ''' <summary>
    ''' Factory responsible for assembling a fully configured scrollbar adapter.
    ''' Generates the ScrollMetrics instance (the single source of thickness),
    ''' the geometry calculator, and the painter, and hands them off to the adapter.
    ''' </summary>
    Friend NotInheritable Class ScrollFactory

        Private Sub New()
        End Sub

        Friend Shared Function Create(
        ctx As ThemeContext,
        Optional invalidate As Action = Nothing,
        Optional trackThicknessDip As Single = 10.0F,
        Optional thumbMinSizeDip As Single = 36.0F) As SkiaScrollAdapter

            If ctx Is Nothing Then Throw New ArgumentNullException(NameOf(ctx))

            ' A DPI that is zero, negative, NaN or infinite falls back to 1.0 before any metrics
            ' are built.
            Dim dpi = ctx.Dpi
            If dpi <= 0 OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
                dpi = 1.0F
            End If

            ' Collaborating objects.
            ' Cascade of objects built on top of the metrics object,
            ' which keeps consistent geometry, visual behavior, and painting.
            Dim metrics = New ScrollMetrics(dpi, trackThicknessDip, thumbMinSizeDip)
            Dim layout = New ScrollbarLayout(metrics)
            ' The contract is resolved again on every Create call.
            Dim painter = New ScrollbarPainter(metrics, ctx, DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOScrollBarContract)))

            ' Assemble the adapter with the fully initialized dependencies.
            Return New SkiaScrollAdapter(metrics, layout, painter, invalidate)
        End Function

    End Class

End Namespace
