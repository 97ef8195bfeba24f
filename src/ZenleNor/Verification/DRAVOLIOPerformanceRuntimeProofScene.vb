' Defines performance proof scenes, their per-run results and a summary report, plus a catalog
' that builds a fixed list of ten scenes. Each scene pairs a performance scenario kind and
' consumer kind with a render-verification scenario. The catalog finds that scenario by searching
' the showcase render targets for a component key and state key, and it throws if any pair has no
' match. A scene result combines an optional scenario result with an execution-error string to
' decide pass, fail and warning. The report drops null results and computes its counts once, at
' construction.
Imports System
Imports ZenleNor.Application
Imports ZenleNor.Performance
Imports ZenleNor.Verification

Namespace ZenleNor.Verification

    ''' <summary>
    ''' Immutable description of one proof scene. The constructor rejects a missing render scenario
    ''' but accepts blank names, which IsValid reports as invalid instead of throwing.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceRuntimeProofScene

        Friend Sub New(kind As DRAVOLIOPerformanceRuntimeProofSceneKind, scenarioKind As DRAVOLIOPerformanceScenarioKind, displayName As String, operationName As String, consumerKind As DRAVOLIOPerformanceConsumerKind, renderScenario As DRAVOLIORenderVerificationScenario)
            If renderScenario Is Nothing Then Throw New ArgumentNullException(NameOf(renderScenario))
            _Kind = kind
            _ScenarioKind = scenarioKind
            ' A null or whitespace-only name becomes an empty string, so "  " is stored as "" and
            ' later makes IsValid return False.
            _DisplayName = If(displayName, String.Empty).Trim()
            _OperationName = If(operationName, String.Empty).Trim()
            _ConsumerKind = consumerKind
            _RenderScenario = renderScenario
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOPerformanceRuntimeProofSceneKind

        Friend ReadOnly Property ScenarioKind As DRAVOLIOPerformanceScenarioKind

        Friend ReadOnly Property DisplayName As String

        Friend ReadOnly Property OperationName As String

        Friend ReadOnly Property ConsumerKind As DRAVOLIOPerformanceConsumerKind

        Friend ReadOnly Property RenderScenario As DRAVOLIORenderVerificationScenario

        Friend ReadOnly Property IsValid As Boolean
            Get
                ' A scene is valid only when both trimmed names are non-blank and the attached
                ' render scenario also reports itself valid.
                Return Not String.IsNullOrWhiteSpace(DisplayName) AndAlso
                       Not String.IsNullOrWhiteSpace(OperationName) AndAlso
                       RenderScenario IsNot Nothing AndAlso
                       RenderScenario.IsValid
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Outcome of running one scene. A missing scenario result is allowed and counts as a failure.
    ''' A null execution error is stored as an empty string, so Passed, HasWarning and Message can
    ''' test its Length without a null check.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceRuntimeProofSceneResult

        Friend Sub New(scene As DRAVOLIOPerformanceRuntimeProofScene, scenarioResult As DRAVOLIOPerformanceScenarioResult, executionError As String)
            If scene Is Nothing Then Throw New ArgumentNullException(NameOf(scene))
            _Scene = scene
            _ScenarioResult = scenarioResult
            _ExecutionError = If(executionError, String.Empty)
        End Sub

        Friend ReadOnly Property Scene As DRAVOLIOPerformanceRuntimeProofScene

        Friend ReadOnly Property ScenarioResult As DRAVOLIOPerformanceScenarioResult

        Friend ReadOnly Property ExecutionError As String

        Friend ReadOnly Property Passed As Boolean
            Get
                ' Any execution error fails the scene even when a scenario result exists and did
                ' not fail; for example, an error of "timeout" with a passing result gives Passed
                ' = False.
                Return ExecutionError.Length = 0 AndAlso ScenarioResult IsNot Nothing AndAlso Not ScenarioResult.Failed
            End Get
        End Property

        Friend ReadOnly Property Failed As Boolean
            Get
                ' Exact complement of Passed, so a result with no scenario result counts as
                ' failed.
                Return Not Passed
            End Get
        End Property

        Friend ReadOnly Property HasWarning As Boolean
            Get
                ' A warning needs the same preconditions as a pass except the Failed check. A
                ' passing scene with a warning is therefore counted in both PassedCount and
                ' WarningCount.
                Return ExecutionError.Length = 0 AndAlso ScenarioResult IsNot Nothing AndAlso ScenarioResult.HasWarning
            End Get
        End Property

        Friend ReadOnly Property Message As String
            Get
                ' Precedence: the execution error wins, then a fixed message for a missing
                ' scenario result, and only then the scenario result's own message.
                If ExecutionError.Length > 0 Then Return ExecutionError
                If ScenarioResult Is Nothing Then Return "Performance proof scene did not produce a scenario result."
                Return ScenarioResult.Message
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Summary of a set of scene results, with counts fixed when it is constructed.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceRuntimeProofReport

        Private ReadOnly _results As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOPerformanceRuntimeProofSceneResult)

        Friend Sub New(results As System.Collections.Generic.IEnumerable(Of DRAVOLIOPerformanceRuntimeProofSceneResult))
            ' The input is copied into a private list with Nothing entries removed. A null
            ' sequence yields an empty report instead of throwing.
            Dim values As New System.Collections.Generic.List(Of DRAVOLIOPerformanceRuntimeProofSceneResult)()
            If results IsNot Nothing Then
                For Each result As DRAVOLIOPerformanceRuntimeProofSceneResult In results
                    If result IsNot Nothing Then values.Add(result)
                Next
            End If
            ' Callers get a read-only wrapper over the private copy. Later changes to the caller's
            ' original sequence do not reach the report.
            _results = New System.Collections.ObjectModel.ReadOnlyCollection(Of DRAVOLIOPerformanceRuntimeProofSceneResult)(values)

            ' Passed and Failed are complements, so PassedCount + FailedCount always equals
            ' SceneCount, while warnings overlap passes. Example: one result with an error, one
            ' passing with a warning and one plain pass give passed 2, failed 1, warnings 1.
            Dim passed As Integer = 0
            Dim warnings As Integer = 0
            Dim failed As Integer = 0
            For Each result As DRAVOLIOPerformanceRuntimeProofSceneResult In _results
                If result.Passed Then passed += 1
                If result.HasWarning Then warnings += 1
                If result.Failed Then failed += 1
            Next
            _PassedCount = passed
            _WarningCount = warnings
            _FailedCount = failed
        End Sub

        Friend ReadOnly Property Results As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOPerformanceRuntimeProofSceneResult)
            Get
                Return _results
            End Get
        End Property

        Friend ReadOnly Property SceneCount As Integer
            Get
                Return _results.Count
            End Get
        End Property

        Friend ReadOnly Property PassedCount As Integer

        Friend ReadOnly Property WarningCount As Integer

        Friend ReadOnly Property FailedCount As Integer

        Friend ReadOnly Property Passed As Boolean
            Get
                ' An empty report never counts as passed, even though it has zero failures.
                Return SceneCount > 0 AndAlso FailedCount = 0
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Static-only catalog; the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceRuntimeProofCatalog

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each call builds a new read-only list and resolves every render scenario on the spot. If
        ''' any component/state pair below has no registered render scenario, the whole call throws
        ''' InvalidOperationException from FindRenderScenario.
        ''' </summary>
        Friend Shared Function CreateScenes() As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOPerformanceRuntimeProofScene)
            ' Several scenes share one render scenario. Both TileBox scenes use tiles, three
            ' scenes use DRAVOLIOTextInputs inputs, and the TopBar and motion scenes both use
            ' standard.
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of DRAVOLIOPerformanceRuntimeProofScene)(New System.Collections.Generic.List(Of DRAVOLIOPerformanceRuntimeProofScene) From {
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.TileBoxSelection, DRAVOLIOPerformanceScenarioKind.TileBoxSelection, "TileBox selection proof", "PerformanceProof.TileBox.Selection", DRAVOLIOPerformanceConsumerKind.TileBox, "DRAVOLIOTileBox", "tiles"),
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.TileBoxScroll, DRAVOLIOPerformanceScenarioKind.TileBoxScroll, "TileBox scroll proof", "PerformanceProof.TileBox.Scroll", DRAVOLIOPerformanceConsumerKind.TileBox, "DRAVOLIOTileBox", "tiles"),
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.DropDownOpen, DRAVOLIOPerformanceScenarioKind.DropDownOpen, "DropDown open proof", "PerformanceProof.DropDown.Open", DRAVOLIOPerformanceConsumerKind.DropDownList, "DRAVOLIOTextInputs", "inputs"),
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.ComboBoxScroll, DRAVOLIOPerformanceScenarioKind.ComboBoxScroll, "ComboBox scroll proof", "PerformanceProof.ComboBox.Scroll", DRAVOLIOPerformanceConsumerKind.ComboBox, "DRAVOLIOTextInputs", "inputs"),
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.DataGridScroll, DRAVOLIOPerformanceScenarioKind.DataGridScroll, "DataGrid scroll proof", "PerformanceProof.DataGrid.Scroll", DRAVOLIOPerformanceConsumerKind.DataGrid, "DRAVOLIODataGrid", "large-virtualized"),
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.TextInputTyping, DRAVOLIOPerformanceScenarioKind.TextInputTyping, "TextInput typing proof", "PerformanceProof.TextInput.Typing", DRAVOLIOPerformanceConsumerKind.TextInput, "DRAVOLIOTextInputs", "inputs"),
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.FileExplorerLoad, DRAVOLIOPerformanceScenarioKind.FileExplorerLoad, "FileExplorer load proof", "PerformanceProof.FileExplorer.Load", DRAVOLIOPerformanceConsumerKind.FileExplorer, "DRAVOLIOFileExplorer", "details"),
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.VirtualizationJump, DRAVOLIOPerformanceScenarioKind.VirtualizationJump, "Virtualization jump proof", "PerformanceProof.Virtualization.Jump", DRAVOLIOPerformanceConsumerKind.VirtualizationConsumer, "DRAVOLIOListView", "details"),
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.TopBarMenuMorph, DRAVOLIOPerformanceScenarioKind.TopBarMenuMorph, "TopBar menu morph proof", "PerformanceProof.TopBar.MenuMorph", DRAVOLIOPerformanceConsumerKind.TopBar, "DRAVOLIOTopBar", "standard"),
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.MotionTransition, DRAVOLIOPerformanceScenarioKind.MotionTransition, "Motion transition proof", "PerformanceProof.Motion.Transition", DRAVOLIOPerformanceConsumerKind.MotionConsumer, "DRAVOLIOTopBar", "standard")
            })
        End Function

        Private Shared Function CreateScene(kind As DRAVOLIOPerformanceRuntimeProofSceneKind,
                                            scenarioKind As DRAVOLIOPerformanceScenarioKind,
                                            displayName As String,
                                            operationName As String,
                                            consumerKind As DRAVOLIOPerformanceConsumerKind,
                                            componentKey As String,
                                            stateKey As String) As DRAVOLIOPerformanceRuntimeProofScene
            ' The render lookup runs here, during scene creation, not when the scene is later
            ' executed.
            Return New DRAVOLIOPerformanceRuntimeProofScene(kind, scenarioKind, displayName, operationName, consumerKind, FindRenderScenario(componentKey, stateKey))
        End Function

        ''' <summary>
        ''' Linear search over the showcase targets in their order, returning the first scenario
        ''' whose component and state keys match after trimming, ignoring case ordinally. For
        ''' example, "DRAVOLIOTileBox"/"tiles" matches a scenario keyed "dravoliotilebox"/"TILES".
        ''' </summary>
        Private Shared Function FindRenderScenario(componentKey As String, stateKey As String) As DRAVOLIORenderVerificationScenario
            Dim normalizedComponentKey As String = If(componentKey, String.Empty).Trim()
            Dim normalizedStateKey As String = If(stateKey, String.Empty).Trim()

            For Each target As DRAVOLIORenderVerificationTarget In DRAVOLIORenderVerificationTargetCatalog.CreateShowcaseTargets()
                ' Null targets and null scenarios are skipped rather than treated as errors.
                If target Is Nothing Then Continue For
                For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                    If scenario Is Nothing Then Continue For
                    If String.Equals(scenario.ComponentKey, normalizedComponentKey, StringComparison.OrdinalIgnoreCase) AndAlso
                       String.Equals(scenario.StateKey, normalizedStateKey, StringComparison.OrdinalIgnoreCase) Then
                        Return scenario
                    End If
                Next
            Next

            ' Reached only when no scenario matched. The message quotes the trimmed keys that were
            ' searched for.
            Throw New InvalidOperationException("No Render Verification scenario is registered for performance proof component '" & normalizedComponentKey & "' and state '" & normalizedStateKey & "'.")
        End Function

    End Class

End Namespace
