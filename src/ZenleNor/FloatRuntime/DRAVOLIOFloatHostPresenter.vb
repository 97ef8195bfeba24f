' Draws each float in a host's lifecycle records, in record order, so later records paint over
' earlier ones. Only records that are opening, open or closing are drawn, and only when the
' content can render itself and the host reports bounds larger than half a pixel in each
' dimension. A float with an active transition is drawn with an offset, then a scale around an
' origin, then an opacity layer, and all canvas changes are restored afterwards. An exception from
' one float is swallowed, so the remaining floats still draw.
Imports ZenleNor.Theming
Imports SkiaSharp
Imports ZenleNor.Diagnostics

Namespace ZenleNor.FloatRuntime
    Friend NotInheritable Class DRAVOLIOFloatHostPresenter

        Friend Sub Render(host As DRAVOLIOFloatHost, canvas As SKCanvas, ctx As JalriRexContext)
            If host Is Nothing OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return

            For Each record As DRAVOLIOFloatLifecycleRecord In host.State.Records
                If record Is Nothing Then Continue For
                ' Records in any other lifecycle state are skipped.
                If record.State <> DRAVOLIOFloatLifecycleState.Open AndAlso
                    record.State <> DRAVOLIOFloatLifecycleState.Opening AndAlso
                    record.State <> DRAVOLIOFloatLifecycleState.Closing Then
                    Continue For
                End If

                Dim renderable As IMASFloatRenderableContent = TryCast(record.ResolvedRequest.Request.Content, IMASFloatRenderableContent)
                If renderable Is Nothing Then Continue For

                Dim bounds As SKRect = SKRect.Empty
                If Not host.State.TryGetBoundsPx(record.Handle, bounds) Then Continue For
                ' Near-empty bounds are skipped, for example a width of 0.4 pixels.
                If bounds.Width <= 0.5F OrElse bounds.Height <= 0.5F Then Continue For

                Try
                    RenderFloatWithTransition(record, renderable, canvas, ctx, bounds)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "Render", , 102)
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Without an active transition, the content draws directly. Otherwise an opacity of 0.001
        ''' or less skips drawing entirely, and Save with RestoreToCount keeps the transition
        ''' transforms from leaking into later floats.
        ''' </summary>
        Private Shared Sub RenderFloatWithTransition(record As DRAVOLIOFloatLifecycleRecord,
                                                   content As IMASFloatRenderableContent,
                                                   canvas As SKCanvas,
                                                   ctx As JalriRexContext,
                                                   boundsPx As SKRect)
            If record Is Nothing OrElse content Is Nothing OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return

            If Not record.HasActiveTransitionVisual Then
                content.RenderFloat(canvas, ctx, boundsPx)
                Return
            End If

            Dim opacity As Single = Clamp01(record.TransitionOpacity)
            If opacity <= 0.001F Then Return

            Dim stateSave As Integer = canvas.Save()
            Try
                Dim scale As Single = ClampScale(record.TransitionScale)
                Dim translateX As Single = record.TransitionOffsetXPx
                Dim translateY As Single = record.TransitionOffsetYPx

                ' The offset is applied before the scale, so it moves the float in unscaled pixels
                ' while the scaling happens around the origin.
                If Math.Abs(translateX) > 0.01F OrElse Math.Abs(translateY) > 0.01F Then
                    canvas.Translate(translateX, translateY)
                End If

                ' Moves to the origin, scales, then moves back. With a scale of 0.9 and origin
                ' (200, 100), the point (300, 100) ends up at (290, 100).
                If Math.Abs(scale - 1.0F) > 0.0001F Then
                    Dim originX As Single = ResolveTransitionOriginX(record, boundsPx)
                    Dim originY As Single = ResolveTransitionOriginY(record, boundsPx)
                    canvas.Translate(originX, originY)
                    canvas.Scale(scale, scale)
                    canvas.Translate(-originX, -originY)
                End If

                If opacity < 0.999F Then
                    Using opacityPaint As New SKPaint()
                        ' Converts opacity to the layer's alpha, so 0.5 becomes CInt(127.5), which
                        ' is 128. SaveLayer draws the content off-screen and blends it in at that
                        ' alpha on Restore.
                        opacityPaint.Color = New SKColor(255, 255, 255, CByte(Math.Max(0, Math.Min(255, CInt(opacity * 255.0F)))))
                        canvas.SaveLayer(opacityPaint)
                        Try
                            content.RenderFloat(canvas, ctx, boundsPx)
                        Finally
                            canvas.Restore()
                        End Try
                    End Using
                    Return
                End If

                content.RenderFloat(canvas, ctx, boundsPx)
            Finally
                canvas.RestoreToCount(stateSave)
            End Try
        End Sub

        ''' <summary>
        ''' Uses the record's origin when it is finite, and otherwise the centre of the bounds.
        ''' </summary>
        Private Shared Function ResolveTransitionOriginX(record As DRAVOLIOFloatLifecycleRecord, boundsPx As SKRect) As Single
            If record IsNot Nothing AndAlso
               Not Single.IsNaN(record.TransitionOriginXPx) AndAlso
               Not Single.IsInfinity(record.TransitionOriginXPx) Then
                Return record.TransitionOriginXPx
            End If
            Return boundsPx.Left + boundsPx.Width * 0.5F
        End Function

        Private Shared Function ResolveTransitionOriginY(record As DRAVOLIOFloatLifecycleRecord, boundsPx As SKRect) As Single
            If record IsNot Nothing AndAlso
               Not Single.IsNaN(record.TransitionOriginYPx) AndAlso
               Not Single.IsInfinity(record.TransitionOriginYPx) Then
                Return record.TransitionOriginYPx
            End If
            Return boundsPx.Top + boundsPx.Height * 0.5F
        End Function

        ''' <summary>
        ''' A NaN or infinite opacity counts as fully visible.
        ''' </summary>
        Private Shared Function Clamp01(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 1.0F
            If value < 0.0F Then Return 0.0F
            If value > 1.0F Then Return 1.0F
            Return value
        End Function

        ''' <summary>
        ''' Keeps the transition scale between 0.85 and 1.1. A NaN or infinite scale counts as no
        ''' scaling.
        ''' </summary>
        Private Shared Function ClampScale(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 1.0F
            If value < 0.85F Then Return 0.85F
            If value > 1.1F Then Return 1.1F
            Return value
        End Function

    End Class
End Namespace
