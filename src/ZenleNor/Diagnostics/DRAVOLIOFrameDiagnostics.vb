' Measures each rendered frame and reports it alongside the shared performance counters.
' BeginFrame records the start and returns a tick, RecordRenderStage adds each stage's elapsed
' time into module-level accumulators, and EndFrame totals the frame and forwards it. When
' diagnostics are on, EndFrame also writes one Trace line built from those accumulators plus a
' snapshot of DRAVOLIOPerformanceSystem. For each frame, call BeginFrame, then the stages, then
' EndFrame, because BeginFrame zeroes the accumulators and EndFrame only reads them. The on/off
' flag and the slow-frame threshold are read from environment variables once, when the module is
' first used.
Imports System.Globalization
Imports System.Threading
Imports OpenTK.Graphics.OpenGL
Imports ZenleNor.Performance

Namespace ZenleNor.Diagnostics

''' <summary>
''' Counters are always forwarded to DRAVOLIOPerformanceSystem. Per-stage timing and Trace output happen
''' only when frame diagnostics are enabled.
''' </summary>
Friend Module DRAVOLIOFrameDiagnostics

    ''' <summary>
    ''' Read once during module initialization, so changing ZENLENOR_FRAME_DIAGNOSTICS later in the
    ''' process has no effect.
    ''' </summary>
    Private ReadOnly _enabled As Boolean = ReadEnabledFlag()
    ''' <summary>
    ''' Frames at or above this many milliseconds are always logged. A missing, unparsable or
    ''' non-positive value falls back to 16.7: "8" gives 8, but "0" or "abc" gives 16.7.
    ''' </summary>
    Private ReadOnly _slowFrameMs As Double = ReadDouble("ZENLENOR_SLOW_FRAME_MS", 16.7R)

    ''' <summary>
    ''' Counts completed frames seen while diagnostics are enabled. EndFrame increments it
    ''' atomically and uses it both as the logged frame number and to pick every 120th frame.
    ''' </summary>
    Private _frames As Long
    ''' <summary>
    ''' Stays 0 until the GPU info line has been attempted, then becomes 1. It is an Integer so that
    ''' Interlocked.Exchange can flip it.
    ''' </summary>
    Private _openGlInfoLogged As Integer
    ''' <summary>
    ''' These accumulators hold per-stage times for the frame in progress. BeginFrame zeroes them,
    ''' RecordRenderStage adds to them and EndFrame prints them, and they change only while
    ''' diagnostics are enabled.
    ''' </summary>
    Private _currentClearMs As Double
    Private _currentBeforeContentMs As Double
    Private _currentControlsMs As Double
    Private _currentCompositionMs As Double
    Private _currentAfterControlsMs As Double
    Private _currentBeforeOverlayMs As Double
    Private _currentFloatRuntimeMs As Double
    Private _currentAfterOverlayMs As Double

    Friend ReadOnly Property Enabled As Boolean
        Get
            Return _enabled
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the performance system, so every start tick handed back to this module comes
    ''' from the same clock that ElapsedMs measures against.
    ''' </summary>
    Friend Function Timestamp() As Long
        Return DRAVOLIOPerformanceSystem.Timestamp()
    End Function

    Friend Function ElapsedMs(ByVal startTick As Long) As Double
        Return DRAVOLIOPerformanceSystem.ElapsedMs(startTick)
    End Function

    Friend Sub RecordInvalidateRequest(ByVal isImmediateInteraction As Boolean)
        DRAVOLIOPerformanceSystem.RecordInvalidateRequest(isImmediateInteraction)
    End Sub

    Friend Sub RecordCoalescedInvalidateRequest()
        DRAVOLIOPerformanceSystem.RecordCoalescedInvalidateRequest()
    End Sub

    Friend Sub RecordSurfaceInvalidate()
        DRAVOLIOPerformanceSystem.RecordSurfaceInvalidate()
    End Sub

    Friend Sub RecordSchedulerDispatcherPost()
        DRAVOLIOPerformanceSystem.RecordSchedulerDispatcherPost()
    End Sub

    Friend Sub RecordSchedulerCoalescedSurfacePending()
        DRAVOLIOPerformanceSystem.RecordSchedulerCoalescedSurfacePending()
    End Sub

    Friend Sub RecordSchedulerCoalescedDuringPaint()
        DRAVOLIOPerformanceSystem.RecordSchedulerCoalescedDuringPaint()
    End Sub

    Friend Sub RecordSchedulerPaintCompleted()
        DRAVOLIOPerformanceSystem.RecordSchedulerPaintCompleted()
    End Sub

    Friend Sub RecordNativeControlSyncSkipped()
        DRAVOLIOPerformanceSystem.RecordNativeControlSyncSkipped()
    End Sub

    Friend Sub RecordNativeControlSyncExecuted()
        DRAVOLIOPerformanceSystem.RecordNativeControlSyncExecuted()
    End Sub

    ''' <summary>
    ''' Both top bar wrappers target the TopBarStatic cache kind, so callers never have to name it.
    ''' </summary>
    Friend Sub RecordTopBarStaticCacheHit()
        DRAVOLIOPerformanceSystem.RecordCacheHit(DRAVOLIOPerformanceCacheKind.TopBarStatic)
    End Sub

    Friend Sub RecordTopBarStaticCacheMiss()
        DRAVOLIOPerformanceSystem.RecordCacheMiss(DRAVOLIOPerformanceCacheKind.TopBarStatic)
    End Sub


    Friend Sub RecordMotionFramePressure(ByVal activeConsumerCount As Integer, ByVal advanceElapsedMs As Double)
        If Not _enabled Then Return
    End Sub

    ''' <summary>
    ''' The frame start is recorded before the enabled check, so the performance system counts
    ''' frames even with diagnostics off. Pass the returned tick to EndFrame later.
    ''' </summary>
    Friend Function BeginFrame(ByVal widthPx As Integer, ByVal heightPx As Integer) As Long
        Dim startTick = DRAVOLIOPerformanceSystem.Timestamp()
        DRAVOLIOPerformanceSystem.RecordFrameStarted(widthPx, heightPx)

        If Not _enabled Then Return startTick

        ' The one-time GPU query runs on the first enabled frame. Because startTick was taken
        ' above, any time the query takes falls inside that frame's total.
        RecordOpenGLInfoOnce()

        ' Resetting here stops stage times from one frame leaking into the next frame's log line.
        _currentClearMs = 0R
        _currentBeforeContentMs = 0R
        _currentControlsMs = 0R
        _currentCompositionMs = 0R
        _currentAfterControlsMs = 0R
        _currentBeforeOverlayMs = 0R
        _currentFloatRuntimeMs = 0R
        _currentAfterOverlayMs = 0R

        Return startTick
    End Function

    ''' <summary>
    ''' Each stage is timed from its own start tick. A tick of zero or below is treated as not
    ''' started and skips even the forwarding.
    ''' </summary>
    Friend Sub RecordRenderStage(ByVal stageName As String, ByVal startTick As Long)
        If startTick <= 0 Then
            Return
        End If

        Dim elapsed = ElapsedMs(startTick)
        DRAVOLIOPerformanceSystem.RecordRenderStage(stageName, elapsed)

        If Not _enabled Then
            Return
        End If

        ' Nothing is mapped to an empty string, which, like any unrecognized name, is still
        ' forwarded above but adds to no accumulator. A stage name seen twice in one frame is
        ' summed: Controls at 1.2 ms and 0.8 ms prints controls=2.
        Select Case If(stageName, String.Empty)
            Case "Clear"
                _currentClearMs += elapsed
            Case "BeforeContent"
                _currentBeforeContentMs += elapsed
            Case "Controls"
                _currentControlsMs += elapsed
            Case "Composition"
                _currentCompositionMs += elapsed
            Case "AfterControls"
                _currentAfterControlsMs += elapsed
            Case "BeforeOverlay"
                _currentBeforeOverlayMs += elapsed
            Case "FloatRuntime"
                _currentFloatRuntimeMs += elapsed
            Case "AfterOverlay"
                _currentAfterOverlayMs += elapsed
        End Select
    End Sub


    ''' <summary>
    ''' Logs one input dispatch, and only when enabled, if it took at least 0.35 ms or asked for a
    ''' repaint: 0.2 ms without invalidation is dropped, while 0.2 ms with invalidation is logged.
    ''' Nothing is forwarded to the performance system here.
    ''' </summary>
    Friend Sub RecordInputRoute(ByVal participantName As String,
                                ByVal startTick As Long,
                                ByVal handled As Boolean,
                                ByVal requiresInvalidate As Boolean)
        If Not _enabled OrElse startTick <= 0 Then
            Return
        End If

        Dim elapsed = ElapsedMs(startTick)
        If elapsed < 0.35R AndAlso Not requiresInvalidate Then
            Return
        End If

        Trace.WriteLine(
            "[DRAVOLIOFrame input] participant=" & If(participantName, "<unknown>") &
            " handled=" & handled.ToString() &
            " invalidates=" & requiresInvalidate.ToString() &
            " ms=" & elapsed.ToString("0.###", CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>
    ''' A startTick of zero or below skips the frame entirely, so the performance system sees no
    ''' completion for it.
    ''' </summary>
    Friend Sub EndFrame(ByVal startTick As Long, ByVal widthPx As Integer, ByVal heightPx As Integer)
        If startTick <= 0 Then
            Return
        End If

        Dim totalMs = ElapsedMs(startTick)
        DRAVOLIOPerformanceSystem.RecordFrameCompleted(widthPx, heightPx, totalMs)

        If Not _enabled Then
            Return
        End If

        ' Increment returns the new value, so the first frame logged is #1.
        Dim frame = Interlocked.Increment(_frames)
        ' A frame is logged if it is slow or if it is every 120th frame. At the default threshold,
        ' 10 ms on frame 119 is skipped, 10 ms on frame 120 is logged, and 20 ms on frame 7 is
        ' logged. A total exactly equal to the threshold counts as slow.
        If totalMs < _slowFrameMs AndAlso (frame Mod 120L) <> 0L Then
            Return
        End If

        ' The snapshot is built only after the filter, so skipped frames don't pay for it. Its
        ' counters show whatever the performance system holds at this moment.
        Dim snapshot = DRAVOLIOPerformanceSystem.CreateSnapshot()
        Dim invalidateRequests = snapshot.InvalidateRequests
        Dim immediateRequests = snapshot.ImmediateInvalidateRequests
        Dim coalescedRequests = snapshot.CoalescedInvalidateRequests
        Dim surfaceInvalidates = snapshot.SurfaceInvalidates
        Dim schedulerDispatcherPosts = snapshot.SchedulerDispatcherPosts
        Dim schedulerSurfacePendingCoalesces = snapshot.SchedulerSurfacePendingCoalesces
        Dim schedulerPaintPendingCoalesces = snapshot.SchedulerPaintPendingCoalesces
        Dim schedulerPaintCompletions = snapshot.SchedulerPaintCompletions
        Dim nativeControlSyncSkipped = snapshot.NativeControlSyncSkipped
        Dim nativeControlSyncExecuted = snapshot.NativeControlSyncExecuted
        Dim topBarStaticCacheHits = snapshot.TopBarStaticCacheHits
        Dim topBarStaticCacheMisses = snapshot.TopBarStaticCacheMisses
        Dim motionClockAdvances = snapshot.MotionClockAdvances
        Dim motionClockSlowAdvances = snapshot.MotionClockSlowAdvances
        Dim activeMotionConsumers = snapshot.ActiveMotionConsumers
        Dim consumerPressureEvents = snapshot.ConsumerPressureEvents
        Dim consumerInvalidationRequests = snapshot.ConsumerInvalidationRequests
        Dim lastConsumerKind = snapshot.LastConsumerKind.ToString()
        Dim lastConsumerOperation = snapshot.LastConsumerOperation
        ' Numbers use the invariant culture with at most three decimals, so the line reads the
        ' same under any machine locale, for example 16.7 rather than 16,7.
        Trace.WriteLine(
            "[DRAVOLIOFrame] #" & frame.ToString(CultureInfo.InvariantCulture) &
            " size=" & widthPx.ToString(CultureInfo.InvariantCulture) & "x" & heightPx.ToString(CultureInfo.InvariantCulture) &
            " total=" & totalMs.ToString("0.###", CultureInfo.InvariantCulture) & "ms" &
            " clear=" & _currentClearMs.ToString("0.###", CultureInfo.InvariantCulture) &
            " before=" & _currentBeforeContentMs.ToString("0.###", CultureInfo.InvariantCulture) &
            " controls=" & _currentControlsMs.ToString("0.###", CultureInfo.InvariantCulture) &
            " composition=" & _currentCompositionMs.ToString("0.###", CultureInfo.InvariantCulture) &
            " afterControls=" & _currentAfterControlsMs.ToString("0.###", CultureInfo.InvariantCulture) &
            " beforeOverlay=" & _currentBeforeOverlayMs.ToString("0.###", CultureInfo.InvariantCulture) &
            " float=" & _currentFloatRuntimeMs.ToString("0.###", CultureInfo.InvariantCulture) &
            " afterOverlay=" & _currentAfterOverlayMs.ToString("0.###", CultureInfo.InvariantCulture) &
            " invalidateRequests=" & invalidateRequests.ToString(CultureInfo.InvariantCulture) &
            " immediateRequests=" & immediateRequests.ToString(CultureInfo.InvariantCulture) &
            " coalescedRequests=" & coalescedRequests.ToString(CultureInfo.InvariantCulture) &
            " surfaceInvalidates=" & surfaceInvalidates.ToString(CultureInfo.InvariantCulture) &
            " schedulerPosts=" & schedulerDispatcherPosts.ToString(CultureInfo.InvariantCulture) &
            " schedulerSurfacePending=" & schedulerSurfacePendingCoalesces.ToString(CultureInfo.InvariantCulture) &
            " schedulerPaintPending=" & schedulerPaintPendingCoalesces.ToString(CultureInfo.InvariantCulture) &
            " schedulerPaints=" & schedulerPaintCompletions.ToString(CultureInfo.InvariantCulture) &
            " nativeSyncSkipped=" & nativeControlSyncSkipped.ToString(CultureInfo.InvariantCulture) &
            " nativeSyncExecuted=" & nativeControlSyncExecuted.ToString(CultureInfo.InvariantCulture) &
            " topBarStaticCacheHits=" & topBarStaticCacheHits.ToString(CultureInfo.InvariantCulture) &
            " topBarStaticCacheMisses=" & topBarStaticCacheMisses.ToString(CultureInfo.InvariantCulture) &
            " iconResolverCacheHits=" & snapshot.IconResolverCacheHits.ToString(CultureInfo.InvariantCulture) &
            " iconResolverCacheMisses=" & snapshot.IconResolverCacheMisses.ToString(CultureInfo.InvariantCulture) &
            " dataGridCacheHits=" & snapshot.DataGridCacheHits.ToString(CultureInfo.InvariantCulture) &
            " dataGridCacheMisses=" & snapshot.DataGridCacheMisses.ToString(CultureInfo.InvariantCulture) &
            " textInputLayoutCacheHits=" & snapshot.TextInputLayoutCacheHits.ToString(CultureInfo.InvariantCulture) &
            " textInputLayoutCacheMisses=" & snapshot.TextInputLayoutCacheMisses.ToString(CultureInfo.InvariantCulture) &
            " virtualizationPlanUpdates=" & snapshot.VirtualizationPlanUpdates.ToString(CultureInfo.InvariantCulture) &
            " asyncLoadStarts=" & snapshot.AsyncLoadStarts.ToString(CultureInfo.InvariantCulture) &
            " asyncLoadFinishes=" & snapshot.AsyncLoadFinishes.ToString(CultureInfo.InvariantCulture) &
            " consumerPressureEvents=" & consumerPressureEvents.ToString(CultureInfo.InvariantCulture) &
            " consumerInvalidations=" & consumerInvalidationRequests.ToString(CultureInfo.InvariantCulture) &
            " scrollConsumerEvents=" & snapshot.ScrollConsumerEvents.ToString(CultureInfo.InvariantCulture) &
            " dropDownConsumerEvents=" & snapshot.DropDownConsumerEvents.ToString(CultureInfo.InvariantCulture) &
            " dataGridConsumerEvents=" & snapshot.DataGridConsumerEvents.ToString(CultureInfo.InvariantCulture) &
            " floatRuntimeConsumerEvents=" & snapshot.FloatRuntimeConsumerEvents.ToString(CultureInfo.InvariantCulture) &
            " lastConsumer=" & lastConsumerKind & ":" & lastConsumerOperation &
            " motionClockAdvances=" & motionClockAdvances.ToString(CultureInfo.InvariantCulture) &
            " motionClockSlowAdvances=" & motionClockSlowAdvances.ToString(CultureInfo.InvariantCulture) &
            " motionClockActiveConsumers=" & activeMotionConsumers.ToString(CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>
    ''' Exchange stores 1 and returns the old value, so only the first caller ever sees 0 and runs
    ''' the query, even when several threads race.
    ''' </summary>
    Private Sub RecordOpenGLInfoOnce()
        If Interlocked.Exchange(_openGlInfoLogged, 1) <> 0 Then
            Return
        End If

        ' Any exception from the GL queries goes to Trace instead of escaping into frame
        ' rendering. The flag stays at 1, so the query is not retried.
        Try
            Dim vendor = GL.GetString(StringName.Vendor)
            Dim renderer = GL.GetString(StringName.Renderer)
            Dim version = GL.GetString(StringName.Version)

            ' A Nothing result from GetString prints as <unknown>.
            Trace.WriteLine(
                "[DRAVOLIOFrame GPU] vendor=" & If(vendor, "<unknown>") &
                " renderer=" & If(renderer, "<unknown>") &
                " version=" & If(version, "<unknown>"))
        Catch ex As Exception
            Trace.WriteLine("[DRAVOLIOFrame GPU] OpenGL diagnostics unavailable: " & ex.GetType().FullName & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The value is trimmed and compared ignoring case. " TRUE ", "on" and "1" enable diagnostics,
    ''' while "2", "enable" or an unset variable do not.
    ''' </summary>
    Private Function ReadEnabledFlag() As Boolean
        Dim raw = Environment.GetEnvironmentVariable("ZENLENOR_FRAME_DIAGNOSTICS")
        If String.IsNullOrWhiteSpace(raw) Then
            Return False
        End If

        raw = raw.Trim()
        Return String.Equals(raw, "1", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(raw, "true", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(raw, "yes", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(raw, "on", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function ReadDouble(ByVal name As String, ByVal fallback As Double) As Double
        Dim raw = Environment.GetEnvironmentVariable(name)
        If String.IsNullOrWhiteSpace(raw) Then
            Return fallback
        End If

        Dim parsed As Double
        ' Parsing uses the invariant culture with NumberStyles.Float, so "16.7" and "1.5e1" parse,
        ' while "16,7" does not and falls back.
        If Double.TryParse(raw.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, parsed) AndAlso parsed > 0.0R Then
            Return parsed
        End If

        Return fallback
    End Function

End Module

End Namespace
