' Static stepper policy: text and enum normalization, clamping of the current index, the displayed
' state of each step derived from its declared state and position, and keyboard navigation.
' Navigation walks to the nearest step that a caller-supplied predicate accepts, taking
' orientation and right-to-left layout into account. Next and previous return the unchanged
' current index when no step qualifies, while first and last return -1. A readiness manifest
' bundles a status and six flags: three come from constant True properties of the policy and three
' are literal True. It reports ready only when all of them hold.
Imports ZenleNor.Layout
Imports ZenleNor.Localization

Namespace ZenleNor.Controls

    Friend NotInheritable Class DRAVOLIOStepperFlowPolicy

        ''' <summary>
        ''' The private constructor prevents instances; every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function NormalizeStepTitle(value As String) As String
            ' A blank title becomes "Step", and longer titles are cut to 72 characters.
            ' Descriptions fall back to empty and are cut to 120.
            Return NormalizeText(value, "Step", 72)
        End Function

        Friend Shared Function NormalizeStepDescription(value As String) As String
            Return NormalizeText(value, String.Empty, 120)
        End Function

        Friend Shared Function NormalizeOrientation(value As DRAVOLIOStepperOrientation) As DRAVOLIOStepperOrientation
            ' Undefined values, such as an out-of-range integer cast to the enum, map to
            ' Horizontal.
            If [Enum].IsDefined(GetType(DRAVOLIOStepperOrientation), value) Then Return value
            Return DRAVOLIOStepperOrientation.Horizontal
        End Function

        Friend Shared Function NormalizeState(value As DRAVOLIOStepperStepState) As DRAVOLIOStepperStepState
            ' The five listed states pass through unchanged, and any other numeric value becomes
            ' Pending.
            Select Case value
                Case DRAVOLIOStepperStepState.Pending,
                     DRAVOLIOStepperStepState.Current,
                     DRAVOLIOStepperStepState.Completed,
                     DRAVOLIOStepperStepState.Error,
                     DRAVOLIOStepperStepState.Disabled
                    Return value
                Case Else
                    Return DRAVOLIOStepperStepState.Pending
            End Select
        End Function

        ''' <summary>
        ''' Clamps into 0 to stepCount-1, and an empty stepper yields -1. With 5 steps, 9 becomes 4
        ''' and -3 becomes 0.
        ''' </summary>
        Friend Shared Function NormalizeCurrentIndex(value As Integer, stepCount As Integer) As Integer
            If stepCount <= 0 Then Return -1
            If value < 0 Then Return 0
            If value >= stepCount Then Return stepCount - 1
            Return value
        End Function

        ''' <summary>
        ''' Example with current index 2: index 0 declared Pending shows Completed, index 1 declared
        ''' Error shows Error, index 2 declared Pending shows Current, and index 3 declared
        ''' Completed stays Completed. A Disabled step at index 2 stays Disabled.
        ''' </summary>
        Friend Shared Function ResolveRenderState(index As Integer,
                                                  currentIndex As Integer,
                                                  explicitState As DRAVOLIOStepperStepState) As DRAVOLIOStepperStepState
            Dim normalized As DRAVOLIOStepperStepState = NormalizeState(explicitState)

            ' Stepper follows canonical completed/current/pending order. Disabled and
            ' Error are explicit source states and never derive from current index.

            If normalized = DRAVOLIOStepperStepState.Disabled OrElse normalized = DRAVOLIOStepperStepState.Error Then
                Return normalized
            End If

            ' Current and derived Completed are render-policy views over the source
            ' model; they must not be stored back into the consumer's step declaration.
            If index = currentIndex Then Return DRAVOLIOStepperStepState.Current
            If index < currentIndex AndAlso normalized = DRAVOLIOStepperStepState.Pending Then Return DRAVOLIOStepperStepState.Completed

            Return normalized
        End Function

        Friend Shared Function ResolveNextEnabledIndex(currentIndex As Integer,
                                                       stepCount As Integer,
                                                       canUseStep As Func(Of Integer, Boolean)) As Integer
            If stepCount <= 0 OrElse canUseStep Is Nothing Then Return -1

            ' A negative current index starts the search at 0. Example: current 1 with 5 steps,
            ' where steps 2 and 3 are unusable and step 4 is usable, gives 4.
            Dim start As Integer = Math.Max(0, currentIndex + 1)
            For index As Integer = start To stepCount - 1
                If canUseStep(index) Then Return index
            Next

            ' When nothing ahead is usable, the current index comes back unchanged, which callers
            ' see as no move.
            Return currentIndex
        End Function

        Friend Shared Function ResolvePreviousEnabledIndex(currentIndex As Integer,
                                                           stepCount As Integer,
                                                           canUseStep As Func(Of Integer, Boolean)) As Integer
            If stepCount <= 0 OrElse canUseStep Is Nothing Then Return -1

            ' A negative current index starts from the last step, so moving back with no selection
            ' lands on the last usable step. A current index of 0 gives start -1, the loop does
            ' not run, and 0 is returned.
            Dim start As Integer = If(currentIndex < 0, stepCount - 1, currentIndex - 1)
            For index As Integer = start To 0 Step -1
                If canUseStep(index) Then Return index
            Next

            Return currentIndex
        End Function

        Friend Shared Function ResolveFirstEnabledIndex(stepCount As Integer,
                                                        canUseStep As Func(Of Integer, Boolean)) As Integer
            ' Unlike the next and previous searches, the first and last searches return -1 rather
            ' than the current index when no step is usable.
            If stepCount <= 0 OrElse canUseStep Is Nothing Then Return -1

            For index As Integer = 0 To stepCount - 1
                If canUseStep(index) Then Return index
            Next

            Return -1
        End Function

        Friend Shared Function ResolveLastEnabledIndex(stepCount As Integer,
                                                       canUseStep As Func(Of Integer, Boolean)) As Integer
            If stepCount <= 0 OrElse canUseStep Is Nothing Then Return -1

            For index As Integer = stepCount - 1 To 0 Step -1
                If canUseStep(index) Then Return index
            Next

            Return -1
        End Function

        Friend Shared Function ResolveKeyboardStepIndex(keyCode As Keys,
                                                        currentIndex As Integer,
                                                        stepCount As Integer,
                                                        orientation As DRAVOLIOStepperOrientation,
                                                        isRtl As Boolean,
                                                        canUseStep As Func(Of Integer, Boolean)) As Integer

            ' Home and End ignore the current index and orientation. Up and Down move only in
            ' vertical orientation, and Left and Right only in horizontal. In right-to-left
            ' layout, Right goes to the previous step and Left to the next.
            Select Case keyCode
                Case Keys.Home
                    Return ResolveFirstEnabledIndex(stepCount, canUseStep)

                Case Keys.End
                    Return ResolveLastEnabledIndex(stepCount, canUseStep)

                Case Keys.Down
                    Return If(orientation = DRAVOLIOStepperOrientation.Vertical,
                        ResolveNextEnabledIndex(currentIndex, stepCount, canUseStep),
                        currentIndex)

                Case Keys.Up
                    Return If(orientation = DRAVOLIOStepperOrientation.Vertical,
                        ResolvePreviousEnabledIndex(currentIndex, stepCount, canUseStep),
                        currentIndex)

                Case Keys.Right
                    If orientation <> DRAVOLIOStepperOrientation.Horizontal Then Return currentIndex
                    Return If(isRtl,
                        ResolvePreviousEnabledIndex(currentIndex, stepCount, canUseStep),
                        ResolveNextEnabledIndex(currentIndex, stepCount, canUseStep))

                Case Keys.Left
                    If orientation <> DRAVOLIOStepperOrientation.Horizontal Then Return currentIndex
                    Return If(isRtl,
                        ResolveNextEnabledIndex(currentIndex, stepCount, canUseStep),
                        ResolvePreviousEnabledIndex(currentIndex, stepCount, canUseStep))

                Case Else
                    Return currentIndex
            End Select
        End Function

        Friend Shared Function ResolveRightToLeft() As Boolean
            ' Reads the right-to-left direction from the current localization at call time;
            ' ResolveKeyboardStepIndex receives it as a parameter.
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        End Function

        Friend Shared Function NormalizeStepCount(count As Integer) As Integer
            ' Negative counts become 0 and counts above 64 are capped at 64.
            If count < 0 Then Return 0
            Return Math.Min(count, 64)
        End Function

        ''' <summary>
        ''' Constant capability flags that CreateCurrent copies into the readiness manifest.
        ''' </summary>
        Friend Shared ReadOnly Property HasConnectorPolicy As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoParallelFlowService As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoValidationSessionOwner As Boolean
            Get
                Return True
            End Get
        End Property

        Private Shared Function NormalizeText(value As String,
                                              fallback As String,
                                              maxLength As Integer) As String
            ' Trims the value and substitutes the fallback when the trimmed text is empty. It then
            ' cuts the result to maxLength, and a maxLength of 0 or less disables cutting. The
            ' fallback itself is not trimmed but is still cut to the limit.
            Dim source As String = If(value, String.Empty).Trim()
            If source.Length = 0 Then source = If(fallback, String.Empty)

            Dim limit As Integer = Math.Max(0, maxLength)
            If limit > 0 AndAlso source.Length > limit Then

                source = source.Substring(0, limit)

            End If

            Return source
        End Function

    End Class

    ''' <summary>
    ''' Snapshot of stepper capability flags. The constructor is private, so CreateCurrent is the
    ''' only way to build one.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOStepperReadinessManifest


        Friend Shared Function CreateCurrent() As DRAVOLIOStepperReadinessManifest
            Return New DRAVOLIOStepperReadinessManifest(
                DRAVOLIOStepperReadinessStatus.Ready,
                True,
                DRAVOLIOStepperFlowPolicy.HasConnectorPolicy,
                True,
                True,
                DRAVOLIOStepperFlowPolicy.HasNoParallelFlowService,
                DRAVOLIOStepperFlowPolicy.HasNoValidationSessionOwner)
        End Function

        Friend ReadOnly Property Status As DRAVOLIOStepperReadinessStatus
        Friend ReadOnly Property HasFlowPolicy As Boolean
        Friend ReadOnly Property HasConnectorPolicy As Boolean
        Friend ReadOnly Property HasKeyboardPolicy As Boolean
        Friend ReadOnly Property HasRtlPolicy As Boolean
        Friend ReadOnly Property ParallelFlowServiceAbsent As Boolean
        Friend ReadOnly Property ValidationSessionOwnerAbsent As Boolean

        Friend ReadOnly Property IsReady As Boolean
            Get
                ' CreateCurrent sets Ready and passes True for every flag, so its manifest is
                ' ready as long as the policy's constant properties return True.
                Return Me.Status = DRAVOLIOStepperReadinessStatus.Ready AndAlso
                       Me.HasFlowPolicy AndAlso
                       Me.HasConnectorPolicy AndAlso
                       Me.HasKeyboardPolicy AndAlso
                       Me.HasRtlPolicy AndAlso
                       Me.ParallelFlowServiceAbsent AndAlso
                       Me.ValidationSessionOwnerAbsent
            End Get
        End Property

        Private Sub New(status As DRAVOLIOStepperReadinessStatus,
                        hasFlowPolicy As Boolean,
                        hasConnectorPolicy As Boolean,
                        hasKeyboardPolicy As Boolean,
                        hasRtlPolicy As Boolean,
                        parallelFlowServiceAbsent As Boolean,
                        validationSessionOwnerAbsent As Boolean)

            Me._Status = status
            Me._HasFlowPolicy = hasFlowPolicy
            Me._HasConnectorPolicy = hasConnectorPolicy
            Me._HasKeyboardPolicy = hasKeyboardPolicy
            Me._HasRtlPolicy = hasRtlPolicy
            Me._ParallelFlowServiceAbsent = parallelFlowServiceAbsent
            Me._ValidationSessionOwnerAbsent = validationSessionOwnerAbsent

        End Sub
    End Class

End Namespace
