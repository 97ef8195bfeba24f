Imports JalriRex.Architecture
Imports JalriRex.Controls
Imports JalriRex.Rendering
Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.Components
    ''' <summary>
    ''' Renders the shared card surface (shadow + primitives), applying the
    ''' supplied <see cref="CardVisualStyle"/> for fill and ring colors.
    ''' </summary>
    ''' <remarks>
    ''' Implements <see cref="IDisposable"/> (explicit Dispose).
    ''' Callers must dispose this painter via <c>Using</c> or explicit <c>.Dispose()</c>.
    ''' </remarks>
    Friend NotInheritable Class CardPainter
        Implements IDisposable


        ''' <summary>
        ''' Both painters are owned here and disposed in Dispose.
        ''' </summary>
        Private ReadOnly _shadow As New SurfaceShadowPainter()
        Private ReadOnly _prims As New SurfacePrimitivesPainter()
        Private _disposed As Boolean

        ' Resolve the registry contract once (static): avoids repeating the
        ' lookup on every frame.
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOCard))


        ''' <summary>
        ''' Shared field initializers run in declaration order, so _contract must stay declared
        ''' above this field.
        ''' </summary>
        Private Shared ReadOnly _scope As DRAVOLIOContractRenderScope =
            DRAVOLIOArchitectureRuntime.
            CreateRenderScopeForComponent(Of DRAVOLIOCard)("CardPainter",
                                                       _contract,
                                                       DRAVOLIORenderLayer.Surface,
                                                       DRAVOLIORenderLayer.Shadow,
                                                       DRAVOLIORenderLayer.Text)

        ''' <summary>
        ''' Draws the card shadow and surface in one pass using the resolved theme.
        ''' </summary>
        ''' <param name="canvas">Target Skia canvas.</param>
        ''' <param name="ctx">Theme context.</param>
        ''' <param name="rPx">Destination rectangle in pixels.</param>
        ''' <param name="dpi">Current DPI used by shadow and primitive painters.</param>
        ''' <param name="visualStyle">
        ''' Card visual style; <see cref="CardVisualStyle.Secondary"/> also selects
        ''' the secondary shadow.
        ''' </param>
        Public Sub Draw(canvas As SkiaSharp.SKCanvas,
                    ctx As Theming.ThemeContext,
                    rPx As SkiaSharp.SKRect,
                    dpi As Single,
                    Optional visualStyle As Theming.CardVisualStyle =
                           Theming.CardVisualStyle.Default)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            If rPx.Width <= 1.0F OrElse rPx.Height <= 1.0F Then Return
            ' Guard: the resolved contract layers must satisfy at least one of the
            ' required rendering layers.
            _scope.RequireAnyLayer(DRAVOLIORenderLayer.Surface,
                                   DRAVOLIORenderLayer.Shadow,
                                   DRAVOLIORenderLayer.Text)


            dpi = General.PixelSnap.SafeDpi(dpi)

            ' Fetch the surface theme once for the shadow.
            Dim st As IAcrylicSurfaceTheme = Nothing
            ' Without a theme, or without a Surface theme, the shadow is skipped but the surface
            ' is still drawn.
            If ctx.Theme IsNot Nothing Then st = ctx.Theme.Surface

            ' Draw shadow first.
            If st IsNot Nothing Then _shadow.DrawCardShadow(canvas, rPx, _contract, dpi, st,
                                                            visualStyle =
           Theming.CardVisualStyle.Secondary)

            _prims.DrawCardSurface(canvas, ctx, rPx, dpi, _contract, visualStyle)

        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            ' Each child is disposed in its own Try so one failure does not skip the other.
            Try
                _shadow.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
            End Try
            Try
                _prims.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
            End Try
        End Sub

    End Class
End Namespace
