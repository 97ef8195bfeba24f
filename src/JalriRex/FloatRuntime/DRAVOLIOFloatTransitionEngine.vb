' Runs the open and close transitions of a float lifecycle record and reports the end through a
' callback. In the shown code, every path of both Run methods calls onCompleted synchronously,
' once when it is not Nothing, whether the presentation asks for an immediate or an animated
' transition. Callers therefore see the transition finished before the method returns.
Option Strict On
Option Explicit On


Namespace JalriRex.FloatRuntime

    Friend NotInheritable Class DRAVOLIOFloatTransitionEngine

        Public Sub RunOpenTransition(
        record As DRAVOLIOFloatLifecycleRecord,
        onCompleted As Action
    )
            ' A missing record still completes, so the caller's continuation always runs.
            If record Is Nothing Then
                Complete(onCompleted)
                Return
            End If

            ' GetPresentation substitutes a default presentation when the record has none.
            Dim presentation As DRAVOLIOFloatPresentation = GetPresentation(record)
            ' A transition counts as immediate when its kind is None or DurationMs is 0 or less;
            ' for example, a non-None kind with DurationMs 0 is immediate.
            If ShouldCompleteImmediately(presentation.Transition, presentation.DurationMs) Then
                Complete(onCompleted)
                Return
            End If

            ' A transition that is not immediate also completes at once here.
            Complete(onCompleted)
        End Sub

        Public Sub RunCloseTransition(
        record As DRAVOLIOFloatLifecycleRecord,
        onCompleted As Action
    )
            If record Is Nothing Then
                Complete(onCompleted)
                Return
            End If

            Dim presentation As DRAVOLIOFloatPresentation = GetPresentation(record)
            ' The close side checks CloseTransition but shares DurationMs with the open side.
            If ShouldCompleteImmediately(presentation.CloseTransition, presentation.DurationMs) Then
                Complete(onCompleted)
                Return
            End If

            Complete(onCompleted)
        End Sub

        ''' <summary>
        ''' Returns a new default DRAVOLIOFloatPresentation when the record, its resolved request or
        ''' the presentation is missing, so callers can read Transition and DurationMs without null
        ''' checks.
        ''' </summary>
        Private Shared Function GetPresentation(record As DRAVOLIOFloatLifecycleRecord) As DRAVOLIOFloatPresentation
            If record Is Nothing OrElse
           record.ResolvedRequest Is Nothing OrElse
           record.ResolvedRequest.Presentation Is Nothing Then

                Return New DRAVOLIOFloatPresentation()
            End If

            Return record.ResolvedRequest.Presentation
        End Function

        Private Shared Function ShouldCompleteImmediately(
        transition As DRAVOLIOFloatTransitionKind,
        durationMs As Integer
    ) As Boolean
            If transition = DRAVOLIOFloatTransitionKind.None Then
                Return True
            End If

            If durationMs <= 0 Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Does nothing for a Nothing callback; an exception thrown by the callback reaches the Run
        ''' method's caller.
        ''' </summary>
        Private Shared Sub Complete(onCompleted As Action)
            If onCompleted IsNot Nothing Then
                onCompleted()
            End If
        End Sub

    End Class

End Namespace
