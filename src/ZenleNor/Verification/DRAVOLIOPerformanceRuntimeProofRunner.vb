' Executes performance proof scenes and collects one result per non-null scene into a proof
' report. Each scene runs through the scenario harness with a render capture as its workload.
' Invalid scenes and exceptions caught here become results with no scenario result plus a message,
' so the remaining scenes still run. The baseline later turns such results into Fail.
Imports ZenleNor.Performance

Namespace ZenleNor.Verification
    Friend NotInheritable Class DRAVOLIOPerformanceRuntimeProofRunner
        Private Sub New()
        End Sub

        Friend Shared Function RunAll() As DRAVOLIOPerformanceRuntimeProofReport
            Return RunScenes(DRAVOLIOPerformanceRuntimeProofCatalog.CreateScenes())
        End Function

        Friend Shared Function RunScenes(scenes As IEnumerable(Of DRAVOLIOPerformanceRuntimeProofScene)) As DRAVOLIOPerformanceRuntimeProofReport
            Dim results As New List(Of DRAVOLIOPerformanceRuntimeProofSceneResult)()
            If scenes IsNot Nothing Then
                For Each scene As DRAVOLIOPerformanceRuntimeProofScene In scenes
                    If scene IsNot Nothing Then
                        results.Add(RunScene(scene))
                    End If
                Next
            End If
            Return New DRAVOLIOPerformanceRuntimeProofReport(results)
        End Function

        Private Shared Function RunScene(scene As DRAVOLIOPerformanceRuntimeProofScene) As DRAVOLIOPerformanceRuntimeProofSceneResult
            ' This check cannot trigger from RunScenes, which already filters nulls, so it only
            ' guards direct callers.
            If scene Is Nothing Then
                Throw New ArgumentNullException(NameOf(scene))
            End If

            If Not scene.IsValid Then
                Return New DRAVOLIOPerformanceRuntimeProofSceneResult(scene, Nothing, "Performance proof scene is not valid.")
            End If

            Try
                Dim scenarioResult As DRAVOLIOPerformanceScenarioResult = DRAVOLIOPerformanceScenarioHarness.Run(
                    scene.ScenarioKind,
                    scene.DisplayName,
                    Sub() ExecuteRenderProofScene(scene))
                Return New DRAVOLIOPerformanceRuntimeProofSceneResult(scene, scenarioResult, String.Empty)
            Catch ex As Exception
                ' The message takes the form TypeName: text and is never empty, which is exactly
                ' what ResolveVerdict tests to force Fail.
                Return New DRAVOLIOPerformanceRuntimeProofSceneResult(scene, Nothing, ex.GetType().Name & ": " & ex.Message)
            End Try
        End Function

        Private Shared Sub ExecuteRenderProofScene(scene As DRAVOLIOPerformanceRuntimeProofScene)
            Dim renderScenario As DRAVOLIORenderVerificationScenario = scene.RenderScenario
            Dim bitmap As SkiaSharp.SKBitmap = Nothing

            DRAVOLIOPerformanceSystem.RecordConsumerStateRefresh(scene.ConsumerKind, scene.OperationName & ".Begin")
            DRAVOLIOPerformanceSystem.RecordFrameStarted(renderScenario.WidthPx, renderScenario.HeightPx)
            ' The finally block records the stage and frame completion and disposes the bitmap
            ' even if Capture throws, so each recorded frame start gets a matching completion. The
            ' exception itself still propagates out of this method.
            Try
                bitmap = DRAVOLIORenderVerificationShowcaseCapture.Capture(renderScenario)
                DRAVOLIOPerformanceSystem.RecordConsumerRenderRefresh(scene.ConsumerKind, scene.OperationName & ".Capture")
            Finally
                DRAVOLIOPerformanceSystem.RecordRenderStage("PerformanceProof." & scene.Kind.ToString(), 0.0R)
                DRAVOLIOPerformanceSystem.RecordFrameCompleted(renderScenario.WidthPx, renderScenario.HeightPx, 0.0R)
                If bitmap IsNot Nothing Then
                    bitmap.Dispose()
                End If
            End Try
        End Sub
    End Class
End Namespace
