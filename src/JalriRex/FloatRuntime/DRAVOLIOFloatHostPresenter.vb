' Draws the hosted floats onto one canvas in the order their records were added, so later floats
' paint over earlier ones. A record is drawn only if it is in the Opening or Open state, its
' content implements IMASFloatRenderableContent, and its stored bounds are wider and taller than
' 0.5 px. Each RenderFloat call sits in its own Try, so an exception is handled inside that loop
' iteration.
Imports SkiaSharp
Imports JalriRex.Theming

Namespace JalriRex.FloatRuntime
Friend NotInheritable Class DRAVOLIOFloatHostPresenter

    Public Sub Render(host As DRAVOLIOFloatHost,
                      canvas As SkiaSharp.SKCanvas,
                      ctx As ThemeContext)

        If host Is Nothing OrElse canvas Is Nothing OrElse ctx Is Nothing Then
            Return
        End If

        For Each record In host.State.Records

            If record Is Nothing Then
                Continue For
            End If

            If record.State <> DRAVOLIOFloatLifecycleState.Open AndAlso
               record.State <> DRAVOLIOFloatLifecycleState.Opening Then
                Continue For
            End If

            Dim renderable = TryCast(record.ResolvedRequest.Request.Content, IMASFloatRenderableContent)

            If renderable Is Nothing Then
                Continue For
            End If

            Dim boundsPx As SKRect = SKRect.Empty
            If Not host.State.TryGetBoundsPx(record.Handle, boundsPx) Then
                Continue For
            End If

            If boundsPx.Width <= 0.5! OrElse boundsPx.Height <= 0.5! Then
                Continue For
            End If

            Try
                renderable.RenderFloat(canvas, ctx, boundsPx)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

        Next

    End Sub


End Class
End Namespace
