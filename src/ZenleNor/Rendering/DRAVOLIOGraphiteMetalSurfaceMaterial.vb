' Paints a rounded panel with a three-stop vertical gradient, then rules evenly spaced horizontal
' lines across it, clipped to the same rounded shape. The colours come from a palette looked up by
' this material's Id and the context. Line width, first-line offset and minimum spacing are all
' multiples of context.Dpi. One rounded rectangle is built per call, shared by the fill and the
' clip, and disposed at the end of Draw.
Imports SkiaSharp

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Graphite metal surface material with a gradient fill and a fine horizontal line texture.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOGraphiteMetalSurfaceMaterial
        Implements IMASSurfaceMaterial

        Public ReadOnly Property Id As String Implements IMASSurfaceMaterial.Id
            Get
                ' The resolver receives this string, so changing it changes which palette this
                ' material gets.
                Return "surface.material.graphite-metal"
            End Get
        End Property

        Friend Sub Draw(canvas As SKCanvas,
                        context As DRAVOLIOSurfaceMaterialContext) Implements IMASSurfaceMaterial.Draw
            If canvas Is Nothing OrElse context Is Nothing Then Return

            Dim bounds = context.BoundsPx
            Dim cornerRadius = context.CornerRadiusPx
            If bounds.Width <= 0.5F OrElse bounds.Height <= 0.5F OrElse bounds.Width <= 0.5F OrElse bounds.Height <= 0.5F Then
                Return
            End If

            Dim palette = DRAVOLIOSurfaceMaterialThemeResolver.Resolve(Id, context)
            Dim roundRect = DRAVOLIOSurfaceMaterialPaintUtils.RoundRect(bounds, cornerRadius)

            ' The gradient runs exactly from the top edge to the bottom edge, with Mid at 45% of
            ' the height. For a box with top 0 and bottom 200, Mid falls at y 90.
            Using baseShader = SKShader.CreateLinearGradient(
                New SKPoint(bounds.Left, bounds.Top),
                New SKPoint(bounds.Left, bounds.Bottom),
                New SKColor() {palette.Top, palette.Mid, palette.Bottom},
                New Single() {0.0F, 0.45F, 1.0F},
                SKShaderTileMode.Clamp)

                Using fillPaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = baseShader
                }
                    canvas.DrawRoundRect(roundRect, fillPaint)
                End Using
            End Using

            ' Clip inside so the texture never bleeds outside rounded corners.
            canvas.Save()
            Try
                canvas.ClipRoundRect(roundRect, SKClipOperation.Intersect, True)

                Using texturePaint As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, context.Dpi),
                .StrokeCap = SKStrokeCap.Square,
                .Color = palette.Line
            }
                    ' Example with Dpi 1.5 and height 200: the first line is at top + 4.5, and
                    ' spacing is max(6, 5.88) = 6, so lines fall at 4.5, 10.5, 16.5 and so on
                    ' while y is above the bottom. On tall panels the height/34 term wins and
                    ' gives about 34 lines.
                    Dim y = bounds.Top + 3.0F * context.Dpi
                    Dim spacing = Math.Max(4.0F * context.Dpi, bounds.Height / 34.0F)
                    While y < bounds.Bottom
                        canvas.DrawLine(bounds.Left, y, bounds.Right, y, texturePaint)
                        y += spacing
                    End While
                End Using
            Finally
                canvas.Restore()
                ' This runs even if a draw call throws, so the saved canvas state is always popped
                ' before roundRect is disposed. Nothing after this point may use roundRect.
                roundRect.Dispose()
            End Try
        End Sub
    End Class

End Namespace
