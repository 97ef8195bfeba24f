' Drives one paint pass of an SKGLControl. It measures the drawable surface, brings the ThemeHost
' up to date and obtains a ThemeContext, then clears to white and runs three optional
' caller-supplied stages in a fixed order. Each optional hook runs inside its own Try, so one
' failing hook does not stop the later ones, and failures go through ReportRenderFailureOnce. The
' host update and context lookup behave differently: if either throws, or the context is Nothing,
' the frame is abandoned before anything is drawn.
Imports SkiaSharp.Views.Desktop
Imports SkiaSharp
Imports JalriRex.Theming
Imports JalriRex.Diagnostics

Namespace JalriRex.Host

    Friend NotInheritable Class DRAVOLIOSkiaHostRenderDriver

        Private ReadOnly _sk As SKGLControl
        Private ReadOnly _host As ThemeHost

        Private ReadOnly _syncInputBeforeRender As Action
        Private ReadOnly _onSurfaceMeasured As Action(Of SKSizeI)
        Private ReadOnly _beforeContent As RenderStage
        Private ReadOnly _renderContent As RenderStage
        Private ReadOnly _afterContent As RenderStage

        ''' <summary>
        ''' Keys have the form "context|exception full type name" and are compared ordinally. The
        ''' same failure at the same step is passed on only the first time for the life of this
        ''' driver, because entries are only ever added.
        ''' </summary>
        Private ReadOnly _reportedRenderFailures As New HashSet(Of String)(StringComparer.Ordinal)

        ''' <summary>
        ''' Shared signature of the three stages. Info carries the measured surface size, which is
        ''' not necessarily the size in the paint event's own Info.
        ''' </summary>
        Public Delegate Sub RenderStage(canvas As SKCanvas, info As SKImageInfo, ctx As ThemeContext)

        ''' <summary>
        ''' Only sk and host are required. Any callback left as Nothing is simply skipped while
        ''' painting.
        ''' </summary>
        Public Sub New(sk As SKGLControl, host As ThemeHost,
                       Optional syncInputBeforeRender As Action = Nothing,
                       Optional onSurfaceMeasured As Action(Of SKSizeI) = Nothing,
                       Optional beforeContent As RenderStage = Nothing,
                       Optional renderContent As RenderStage = Nothing,
                       Optional afterContent As RenderStage = Nothing)
            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            If host Is Nothing Then Throw New ArgumentNullException(NameOf(host))

            _sk = sk
            _host = host
            _syncInputBeforeRender = syncInputBeforeRender
            _onSurfaceMeasured = onSurfaceMeasured
            _beforeContent = beforeContent
            _renderContent = renderContent
            _afterContent = afterContent
        End Sub

        Public Sub OnPaintSurface(e As SKPaintGLSurfaceEventArgs)
            If e Is Nothing OrElse e.Surface Is Nothing Then Return
            Dim canvas = e.Surface.Canvas
            If canvas Is Nothing Then Return

            ' The size comes from e.Info first. If either dimension is zero or negative, the
            ' device clip bounds are tried instead, e.g. Info 0x0 with a clip of 800x600 gives
            ' 800x600. If both sources are empty, nothing is drawn, not even the clear.
            Dim surfaceW = Math.Max(0, e.Info.Width)
            Dim surfaceH = Math.Max(0, e.Info.Height)
            If surfaceW <= 0 OrElse surfaceH <= 0 Then
                Dim clip = canvas.DeviceClipBounds
                surfaceW = Math.Max(0, clip.Width)
                surfaceH = Math.Max(0, clip.Height)
            End If
            If surfaceW <= 0 OrElse surfaceH <= 0 Then Return

            Dim surfaceSize As New SKSizeI(surfaceW, surfaceH)

            ' The physical pixel size is reported before the host is updated. A failure here is
            ' reported, but painting continues.
            If _onSurfaceMeasured IsNot Nothing Then
                Try
                    _onSurfaceMeasured(surfaceSize)
                Catch ex As Exception
                    ReportRenderFailureOnce("Render.OnSurfaceMeasured", ex)
                End Try
            End If

            ' The logical size is the control's client area and is passed alongside the pixel
            ' size. The two may differ, e.g. 400x300 logical against 800x600 pixels.
            Dim logicalW = _sk.ClientSize.Width
            Dim logicalH = _sk.ClientSize.Height

            ' Unlike the optional hooks, a failure here ends the frame before any drawing takes
            ' place.
            Try
                _host.EnsureFromSurface(logicalW, logicalH, surfaceW, surfaceH)
            Catch ex As Exception
                ReportRenderFailureOnce("ThemeHost.EnsureFromSurface", ex)
                Return
            End Try

            Dim ctx As ThemeContext = Nothing
            Try
                ctx = _host.Context
            Catch ex As Exception
                ReportRenderFailureOnce("ThemeHost.Context", ex)
                Return
            End Try

            If ctx Is Nothing Then Return

            ' Runs only after a usable context exists and before the clear. A failure is reported
            ' and drawing still proceeds.
            If _syncInputBeforeRender IsNot Nothing Then
                Try
                    _syncInputBeforeRender()
                Catch ex As Exception
                    ReportRenderFailureOnce("Render.SyncInputBeforeRender", ex)
                End Try
            End If

            ' Every frame that gets this far starts from a white background, so the stages never
            ' draw over the previous frame.
            canvas.Clear(SKColors.White)

            ' Stages receive e.Info resized to the measured size, which matters when that size
            ' came from the clip-bounds fallback. The order is always before, content, after, and
            ' each stage is isolated so a throw in one does not skip the rest.
            Dim stageInfo As SKImageInfo = e.Info.WithSize(surfaceW, surfaceH)
            InvokeRenderStageOnce("Render.BeforeContent", _beforeContent, canvas, stageInfo, ctx)
            InvokeRenderStageOnce("Render.Content", _renderContent, canvas, stageInfo, ctx)
            InvokeRenderStageOnce("Render.AfterContent", _afterContent, canvas, stageInfo, ctx)
        End Sub

        Private Sub InvokeRenderStageOnce(context As String,
                                          stage As RenderStage,
                                          canvas As SKCanvas,
                                          info As SKImageInfo,
                                          ctx As ThemeContext)
            If stage Is Nothing Then Return

            Try
                stage(canvas, info, ctx)
            Catch ex As Exception
                ReportRenderFailureOnce(context, ex)
            End Try
        End Sub

        Private Sub ReportRenderFailureOnce(context As String, ex As Exception)
            If ex Is Nothing Then Return

            ' The key combines the step with the exception type, so a different exception type at
            ' the same step is still reported once, e.g.
            ' "Render.Content|System.NullReferenceException" and
            ' "Render.Content|System.InvalidOperationException" are separate entries.
            Dim key As String = context & "|" & ex.GetType().FullName
            If _reportedRenderFailures.Contains(key) Then Return
            _reportedRenderFailures.Add(key)

            DRAVOLIOExceptionSilencer.Swallow(ex, context)
        End Sub
    End Class
End Namespace
