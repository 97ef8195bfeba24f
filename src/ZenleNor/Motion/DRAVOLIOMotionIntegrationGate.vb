' Checks the motion consumer catalog against a fixed list of required consumer types and tokens,
' and packages the result as a report. EvaluateCurrentConsumers fetches the bindings once and runs
' three kinds of requirement. The first is a plain match on consumer type and primary token, the
' second also needs the frame-clock flag, and the third also needs the timeline-runner flag. Each
' unmet requirement appends one finding with a stable code and a message that names the type and
' token. The report keeps the full binding list next to the findings and counts as ready when no
' finding was added.
Imports ZenleNor
Imports ZenleNor.Components
Imports ZenleNor.Components.ListPopup
Imports ZenleNor.Controls

Namespace ZenleNor.Motion
    ''' <summary>
    ''' Audits the active integration inventory against token-driven motion ownership.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMotionIntegrationGate

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Requirements are independent, so one type can produce several findings. For example,
        ''' DRAVOLIOComboBox must have a FloatOpen binding and also a PressDown binding that is both
        ''' frame-clock and timeline-runner driven. Because each binding carries a single
        ''' PrimaryToken, that type needs at least two catalog entries to pass. The order of the
        ''' calls sets the order of the findings.
        ''' </summary>
        Friend Shared Function EvaluateCurrentConsumers() As DRAVOLIOMotionIntegrationReport
            Dim bindings = DRAVOLIOMotionConsumerCatalog.GetCurrentConsumers()
            Dim findings As New List(Of DRAVOLIOMotionIntegrationFinding)()

            RequireBinding(bindings, GetType(DRAVOLIOButton), DRAVOLIOMotionTokenId.PressDown, findings)
            RequireBinding(bindings, GetType(DRAVOLIOCheckBox), DRAVOLIOMotionTokenId.PressRelease, findings)
            RequireBinding(bindings, GetType(DRAVOLIORadioButton), DRAVOLIOMotionTokenId.PressRelease, findings)
            RequireBinding(bindings, GetType(DRAVOLIOToggleSwitch), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireBinding(bindings, GetType(DRAVOLIOListBox), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireBinding(bindings, GetType(DRAVOLIOListView), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireBinding(bindings, GetType(DRAVOLIOTreeView), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireBinding(bindings, GetType(DRAVOLIOTileBox), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireBinding(bindings, GetType(DRAVOLIODataGrid), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireBinding(bindings, GetType(DRAVOLIOComboBox), DRAVOLIOMotionTokenId.FloatOpen, findings)
            RequireBinding(bindings, GetType(DRAVOLIODropDownListFloatContent), DRAVOLIOMotionTokenId.FloatOpen, findings)
            RequireBinding(bindings, GetType(FloatRuntime.DRAVOLIOFloatTransitionEngine), DRAVOLIOMotionTokenId.FloatOpen, findings)
            RequireBinding(bindings, GetType(DRAVOLIOToastFloatContent), DRAVOLIOMotionTokenId.FloatOpen, findings)
            RequireBinding(bindings, GetType(TopBarEngine), DRAVOLIOMotionTokenId.MenuButtonMorph, findings)

            RequireBinding(bindings, GetType(DRAVOLIOContentCarousel), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireFrameClockBinding(bindings, GetType(DRAVOLIOComboBox), DRAVOLIOMotionTokenId.PressDown, findings)
            RequireFrameClockBinding(bindings, GetType(SegmentedControlBox), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireFrameClockBinding(bindings, GetType(DRAVOLIOTooltip), DRAVOLIOMotionTokenId.HoverEnter, findings)
            RequireFrameClockBinding(bindings, GetType(DRAVOLIOToastFloatContent), DRAVOLIOMotionTokenId.FloatOpen, findings)
            RequireFrameClockBinding(bindings, GetType(DRAVOLIOTabControl), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireFrameClockBinding(bindings, GetType(DRAVOLIOContentCarousel), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireFrameClockBinding(bindings, GetType(FloatRuntime.DRAVOLIOFloatTransitionEngine), DRAVOLIOMotionTokenId.FloatOpen, findings)
            RequireFrameClockBinding(bindings, GetType(TopBarEngine), DRAVOLIOMotionTokenId.MenuButtonMorph, findings)
            RequireTimelineRunnerBinding(bindings, GetType(DRAVOLIOComboBox), DRAVOLIOMotionTokenId.PressDown, findings)
            RequireTimelineRunnerBinding(bindings, GetType(SegmentedControlBox), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireTimelineRunnerBinding(bindings, GetType(DRAVOLIOTabControl), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireTimelineRunnerBinding(bindings, GetType(DRAVOLIOContentCarousel), DRAVOLIOMotionTokenId.SelectionMove, findings)
            RequireTimelineRunnerBinding(bindings, GetType(FloatRuntime.DRAVOLIOFloatTransitionEngine), DRAVOLIOMotionTokenId.FloatOpen, findings)
            RequireTimelineRunnerBinding(bindings, GetType(TopBarEngine), DRAVOLIOMotionTokenId.MenuButtonMorph, findings)

            Return New DRAVOLIOMotionIntegrationReport(bindings, findings)
        End Function

        ''' <summary>
        ''' Passes when any non-Nothing binding has exactly this Type and this primary token. Types
        ''' are compared by reference, so a binding for a subclass does not count. Nothing entries
        ''' in the list are skipped rather than failing the check.
        ''' </summary>
        Private Shared Sub RequireBinding(bindings As IReadOnlyList(Of DRAVOLIOMotionConsumerBinding), consumerType As Type, tokenId As DRAVOLIOMotionTokenId, findings As List(Of DRAVOLIOMotionIntegrationFinding))
            If bindings.Any(Function(binding) binding IsNot Nothing AndAlso binding.ConsumerType Is consumerType AndAlso binding.PrimaryToken = tokenId) Then Return
            findings.Add(New DRAVOLIOMotionIntegrationFinding("DRAVOLIOMotion.MissingRequiredConsumerCode", consumerType.FullName & " is not registered with token " & tokenId.ToString()))
        End Sub

        ''' <summary>
        ''' Type, token and the ConsumesFrameClock flag must all hold on the same binding. A
        ''' frame-clock binding for another token of the same type does not satisfy it, and a
        ''' failure here is reported apart from RequireBinding.
        ''' </summary>
        Private Shared Sub RequireFrameClockBinding(bindings As IReadOnlyList(Of DRAVOLIOMotionConsumerBinding), consumerType As Type, tokenId As DRAVOLIOMotionTokenId, findings As List(Of DRAVOLIOMotionIntegrationFinding))
            If bindings.Any(Function(binding) binding IsNot Nothing AndAlso binding.ConsumerType Is consumerType AndAlso binding.PrimaryToken = tokenId AndAlso binding.ConsumesFrameClock) Then Return
            findings.Add(New DRAVOLIOMotionIntegrationFinding("DRAVOLIOMotion.MissingFrameClockConsumer", consumerType.FullName & " is not registered as a DRAVOLIOMotionFrameClock consumer for token " & tokenId.ToString()))
        End Sub

        ''' <summary>
        ''' Same shape as RequireFrameClockBinding but tests UsesTimelineRunner, so a binding that
        ''' consumes the frame clock without the timeline runner passes that check and fails this
        ''' one.
        ''' </summary>
        Private Shared Sub RequireTimelineRunnerBinding(bindings As IReadOnlyList(Of DRAVOLIOMotionConsumerBinding), consumerType As Type, tokenId As DRAVOLIOMotionTokenId, findings As List(Of DRAVOLIOMotionIntegrationFinding))
            If bindings.Any(Function(binding) binding IsNot Nothing AndAlso binding.ConsumerType Is consumerType AndAlso binding.PrimaryToken = tokenId AndAlso binding.UsesTimelineRunner) Then Return
            findings.Add(New DRAVOLIOMotionIntegrationFinding("DRAVOLIOMotion.MissingTimelineRunnerConsumer", consumerType.FullName & " is not registered as a DRAVOLIOMotionTimelineRunner consumer for token " & tokenId.ToString()))
        End Sub

    End Class

    ''' <summary>
    ''' Carries a machine-readable code and a readable message; Nothing for either becomes an empty
    ''' string, so readers need no null checks.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMotionIntegrationFinding
        Friend Sub New(code As String, message As String)
            Me.Code = If(code, String.Empty)
            Me.Message = If(message, String.Empty)
        End Sub

        Friend ReadOnly Property Code As String
        Friend ReadOnly Property Message As String
    End Class

    ''' <summary>
    ''' Nothing for either list is replaced by an empty list, so ConsumerCount and IsReady stay
    ''' usable; a report built with no findings is ready.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMotionIntegrationReport
        Friend Sub New(bindings As IReadOnlyList(Of DRAVOLIOMotionConsumerBinding), findings As IReadOnlyList(Of DRAVOLIOMotionIntegrationFinding))
            Me.Bindings = If(bindings, New List(Of DRAVOLIOMotionConsumerBinding)())
            Me.Findings = If(findings, New List(Of DRAVOLIOMotionIntegrationFinding)())
        End Sub

        Friend ReadOnly Property Bindings As IReadOnlyList(Of DRAVOLIOMotionConsumerBinding)
        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOMotionIntegrationFinding)
        ''' <summary>
        ''' Counts every entry in Bindings, including Nothing entries that the requirement checks
        ''' skip.
        ''' </summary>
        Friend ReadOnly Property ConsumerCount As Integer
            Get
                Return Bindings.Count
            End Get
        End Property

        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Not Findings.Any()
            End Get
        End Property
    End Class
End Namespace
