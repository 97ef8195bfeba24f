Imports System

Namespace ZenleNor.FormValidation

    ''' <summary>
    ''' Immutable message. All strings are trimmed and null becomes empty, so form-level messages
    ''' carry an empty FieldKey.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFormValidationMessage

        ''' <summary>
        ''' Only the three strings go through Normalize; the rule kind and status are stored exactly
        ''' as passed, with no range check, so a fieldKey of "  email " is kept as "email".
        ''' </summary>
        Public Sub New(fieldKey As String,
                       label As String,
                       message As String,
                       ruleKind As DRAVOLIOFormValidationRuleKind,
                       status As DRAVOLIOFormValidationStatus)

            Me.FieldKey = Normalize(fieldKey)
            Me.Label = Normalize(label)
            Me.Message = Normalize(message)
            Me.RuleKind = ruleKind
            Me.Status = status

        End Sub

        Friend ReadOnly Property FieldKey As String
        Friend ReadOnly Property Label As String
        Friend ReadOnly Property Message As String
        Friend ReadOnly Property RuleKind As DRAVOLIOFormValidationRuleKind
        Friend ReadOnly Property Status As DRAVOLIOFormValidationStatus

        ''' <summary>
        ''' A null and a whitespace-only value both end up as an empty string, so a FieldKey of "
        ''' " is read the same as a form-level message.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

End Namespace
