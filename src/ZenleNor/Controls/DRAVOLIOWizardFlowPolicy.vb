' Static wizard policy: orientation normalization forwards to the stepper policy, and the class
' also provides next and previous availability checks, a clamp for content indices and constant
' True capability flags. Unlike the stepper's navigation helpers, these checks take no predicate
' and work from counts alone.
Imports ZenleNor.Composition
Imports ZenleNor.Layout

Namespace ZenleNor.Controls
    ''' <summary>
    ''' Wizard-specific navigation and content-indexing policy.
    ''' Orientation normalization is delegated to the Stepper flow policy.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWizardFlowPolicy

        Private Sub New()
        End Sub

        Friend Shared Function NormalizeOrientation(value As DRAVOLIOStepperOrientation) As DRAVOLIOStepperOrientation
            Return DRAVOLIOStepperFlowPolicy.NormalizeOrientation(value)
        End Function

        ''' <summary>
        ''' True only for a valid index before the last step. With 4 steps, index 2 gives True,
        ''' while 3 and -1 give False. A count of 0 gives False for any index.
        ''' </summary>
        Friend Shared Function CanMoveNext(currentIndex As Integer, stepCount As Integer) As Boolean
            Return currentIndex >= 0 AndAlso currentIndex < stepCount - 1
        End Function

        Friend Shared Function CanMovePrevious(currentIndex As Integer, stepCount As Integer) As Boolean
            ' True for any positive index when steps exist; index 0 gives False.
            Return currentIndex > 0 AndAlso stepCount > 0
        End Function

        Friend Shared Function NormalizeContentIndex(index As Integer, contentCount As Integer) As Integer
            ' Same clamp as the stepper's NormalizeCurrentIndex: -1 when there is no content,
            ' otherwise the index is forced into 0 to contentCount-1.
            If contentCount <= 0 Then Return -1
            If index < 0 Then Return 0
            If index >= contentCount Then Return contentCount - 1
            Return index
        End Function

        Friend Shared ReadOnly Property ComposesOfficialStepper As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasFocusScopeBoundary As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoPublicWizardPage As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoWorkflowService As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoActionOrValidationOwner As Boolean
            Get
                Return True
            End Get
        End Property

    End Class

End Namespace
