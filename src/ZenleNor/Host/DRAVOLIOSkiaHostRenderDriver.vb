' Paints one frame onto a SkiaSharp GL surface. It takes the pixel size from the paint event, or
' from the canvas device clip bounds when the event reports zero, and brackets the frame with a
' diagnostics begin/end pair. Between them it runs a fixed sequence: the measured-size callback,
' the theme host surface sync, the context fetch, the input sync, a white clear, and then the
' before, content and after stages. Each callback and stage runs inside its own try/catch, and
' each failure is reported only once per context name and exception type. A failure in the host
' sync or the context fetch ends the frame early; failures in callbacks and stages let later steps
' run.
Imports System
Imports System.Collections.Generic
Imports ZenleNor.Diagnostics
Imports ZenleNor.Host
Imports ZenleNor.Theming
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Namespace ZenleNor.Host
    Friend NotInheritable Class DRAVOLIOSkiaHostRenderDriver
        ''' <summary>
        ''' The control's ClientSize goes to the theme host together with the surface pixel size, so
        ''' the host receives both measures.
        ''' </summary>
        Private ReadOnly _sk As SkiaSharp.Views.Desktop.SKGLControl
        Private ReadOnly _host As ThemeHost
        Private ReadOnly _syncInputBeforeRender As System.Action
        Private ReadOnly _onSurfaceMeasured As System.Action(Of SkiaSharp.SKSizeI)

        Private ReadOnly _beforeContent As RenderStage
        Private ReadOnly _renderContent As RenderStage
        Private ReadOnly _afterContent As RenderStage

        ''' <summary>
        ''' Keys have the form "context|exception type full name", compared ordinally. Nothing in
        ''' this class removes entries, so each distinct pair is reported at most once for the life
        ''' of the driver.
        ''' </summary>
        Private ReadOnly _reportedRenderFailures As New HashSet(Of String)(StringComparer.Ordinal)

        ''' <summary>
        ''' Only sk and host are required. Any callback or stage left as Nothing is skipped at
        ''' render time.
        ''' </summary>
        Friend Sub New(
                sk As SkiaSharp.Views.Desktop.SKGLControl,
                host As ThemeHost,
                Optional syncInputBeforeRender As System.Action = Nothing,
                Optional onSurfaceMeasured As System.Action(Of SkiaSharp.SKSizeI) = Nothing,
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

        ''' <summary>
        ''' All three stages share this signature and receive the same canvas, the info resized to
        ''' the effective pixel size, and the context fetched for this frame.
        ''' </summary>
        Friend Delegate Sub RenderStage(
            canvas As SkiaSharp.SKCanvas,
            info As SkiaSharp.SKImageInfo,
            ctx As ZenleNor.Theming.JalriRexContext)

        Friend Sub OnPaintSurface(e As SkiaSharp.Views.Desktop.SKPaintGLSurfaceEventArgs)
            ' A missing event, surface or canvas returns before BeginFrame, so such calls leave no
            ' diagnostics frame.
            If e Is Nothing OrElse e.Surface Is Nothing OrElse e.Surface.Canvas Is Nothing Then Return

            Dim canvas As SkiaSharp.SKCanvas = e.Surface.Canvas
            ' Negative sizes are clamped to zero so that one check below covers both the negative
            ' and the zero case.
            Dim effectiveWidthPx As Integer = Math.Max(0, e.Info.Width)
            Dim effectiveHeightPx As Integer = Math.Max(0, e.Info.Height)

            ' Falls back to the canvas device clip bounds when the event info is degenerate. For
            ' example, info of 0x0 with clip bounds of 800x600 renders at 800x600.
            If effectiveWidthPx <= 0 OrElse effectiveHeightPx <= 0 Then
                Dim bounds As SkiaSharp.SKRectI = canvas.DeviceClipBounds
                effectiveWidthPx = Math.Max(0, bounds.Width)
                effectiveHeightPx = Math.Max(0, bounds.Height)
            End If

            ' If both sources give zero, the frame is skipped entirely, with no clear and no
            ' diagnostics.
            If effectiveWidthPx <= 0 OrElse effectiveHeightPx <= 0 Then Return

            ' The token from BeginFrame must be handed back to EndFrame. The Finally block closes
            ' the frame even when rendering throws.
            Dim state As Long = DRAVOLIOFrameDiagnostics.BeginFrame(effectiveWidthPx, effectiveHeightPx)
            Try
                ' Resizing the info means the stages see the effective size rather than the
                ' possibly zero size in the event.
                Call RenderSurfaceCore(canvas, e.Info.WithSize(effectiveWidthPx, effectiveHeightPx), effectiveWidthPx, effectiveHeightPx)
            Finally
                Call DRAVOLIOFrameDiagnostics.EndFrame(state, effectiveWidthPx, effectiveHeightPx)
            End Try
        End Sub

        Private Sub RenderSurfaceCore(canvas As SkiaSharp.SKCanvas, info As SkiaSharp.SKImageInfo, wPx As Integer, hPx As Integer)
            Dim surfacePx As New SkiaSharp.SKSizeI(wPx, hPx)

            ' Runs before the host sync so the consumer learns the new size first. A failure here
            ' is reported, but the frame continues.
            If _onSurfaceMeasured IsNot Nothing Then
                Try
                    _onSurfaceMeasured(surfacePx)
                Catch ex As Exception
                    ReportRenderFailureOnce("Render.OnSurfaceMeasured", ex)
                End Try
            End If

            Dim sw As Integer = _sk.ClientSize.Width
            Dim sh As Integer = _sk.ClientSize.Height

            Try
                ' If the host cannot adapt to the surface, the frame returns before the clear, so
                ' the canvas is left untouched this frame.
                _host.EnsureFromSurface(sw, sh, surfacePx.Width, surfacePx.Height)
            Catch ex As Exception
                ReportRenderFailureOnce("ThemeHost.EnsureFromSurface", ex)
                Return
            End Try

            Dim ctx As JalriRexContext = Nothing
            Try
                ctx = _host.Context
            Catch ex As Exception
                ReportRenderFailureOnce("ThemeHost.Context", ex)
                ' Without a context no stage can run, so the frame ends here before the clear.
                Return
            End Try
            If ctx Is Nothing Then Return

            ' Input is synchronized after a context exists and before any drawing, so the stages
            ' render against current input state. A failure is reported and drawing still
            ' proceeds.
            If _syncInputBeforeRender IsNot Nothing Then
                Try
                    _syncInputBeforeRender()
                Catch ex As Exception
                    ReportRenderFailureOnce("Render.SyncInputBeforeRender", ex)
                End Try
            End If

            ' Only Clear and BeforeContent are timed as diagnostics stages. Content and
            ' AfterContent run untimed.
            Dim stageTimestamp As Long = DRAVOLIOFrameDiagnostics.Timestamp()
            ' Each frame starts from opaque white, so stages draw over a fresh background rather
            ' than over the previous frame.
            canvas.Clear(SkiaSharp.SKColors.White)
            Call DRAVOLIOFrameDiagnostics.RecordRenderStage("Clear", stageTimestamp)

            stageTimestamp = DRAVOLIOFrameDiagnostics.Timestamp()
            InvokeRenderStageOnce("Render.BeforeContent", _beforeContent, canvas, info, ctx)
            Call DRAVOLIOFrameDiagnostics.RecordRenderStage("BeforeContent", stageTimestamp)

            ' The order matters: content is drawn after BeforeContent, and AfterContent overlays
            ' both.
            InvokeRenderStageOnce("Render.Content", _renderContent, canvas, info, ctx)
            InvokeRenderStageOnce("Render.AfterContent", _afterContent, canvas, info, ctx)
        End Sub

        Private Sub InvokeRenderStageOnce(context As String,
                                          stage As RenderStage,
                                          canvas As SkiaSharp.SKCanvas,
                                          info As SkiaSharp.SKImageInfo,
                                          ctx As ZenleNor.Theming.JalriRexContext)

            If stage Is Nothing Then Return

            ' Catching per stage means a throwing stage cannot stop the stages after it.
            Try
                stage(canvas, info, ctx)
            Catch ex As Exception
                ReportRenderFailureOnce(context, ex)
            End Try
        End Sub

        Private Sub ReportRenderFailureOnce(context As String, ex As Exception)
            If ex Is Nothing Then Return

            ' For example, "Render.Content|System.NullReferenceException" is reported the first
            ' time only, while a different exception type in the same context is reported
            ' separately.
            Dim key As String = context & "|" & ex.GetType().FullName
            If _reportedRenderFailures.Contains(key) Then Return

            _reportedRenderFailures.Add(key)
            Call DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, context, NameOf(ReportRenderFailureOnce))
        End Sub


    End Class

End Namespace
