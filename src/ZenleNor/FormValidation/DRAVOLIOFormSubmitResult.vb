' Holds the outcome of one submit attempt: the status, the validation summary the attempt was
' judged on, and a trimmed message in which null becomes empty. Submitted and Blocked are derived
' only from Status.
Imports System

Namespace ZenleNor.FormValidation

    Friend NotInheritable Class DRAVOLIOFormSubmitResult

        Friend Sub New(status As DRAVOLIOFormValidationStatus,
                       summary As DRAVOLIOFormValidationSummary,
                       message As String)

            Me.Status = status
            Me.Summary = summary
            Me.Message = If(message, String.Empty).Trim()

        End Sub

        Friend ReadOnly Property Status As DRAVOLIOFormValidationStatus

        Friend ReadOnly Property Summary As DRAVOLIOFormValidationSummary

        Friend ReadOnly Property Message As String

        Friend ReadOnly Property Submitted As Boolean
            Get
                Return Me.Status = DRAVOLIOFormValidationStatus.Submitted
            End Get
        End Property

        ''' <summary>
        ''' Failed, meaning the submit action threw, counts as neither blocked nor submitted.
        ''' </summary>
        Friend ReadOnly Property Blocked As Boolean
            Get
                Return Me.Status = DRAVOLIOFormValidationStatus.SubmissionBlocked OrElse
                       Me.Status = DRAVOLIOFormValidationStatus.Invalid OrElse
                       Me.Status = DRAVOLIOFormValidationStatus.MissingCommandRegistry
            End Get
        End Property

    End Class

End Namespace
