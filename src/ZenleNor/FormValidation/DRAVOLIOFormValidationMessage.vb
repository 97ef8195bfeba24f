' Holds one finished validation outcome for a form field: the field's key and label, the message
' text, the rule kind that produced it, and a status. The constructor passes every text argument
' through Normalize, so the three string properties are never Nothing and carry no outer
' whitespace. IsError sorts the status into error or non-error, and callers read the fields only
' through read-only properties.
Namespace ZenleNor.FormValidation
Friend NotInheritable Class DRAVOLIOFormValidationMessage
    Private _FieldKey As String
    Private _FieldLabel As String
    Private _Message As String
    Private _RuleKind As DRAVOLIOFormValidationRuleKind
    Private _Status As DRAVOLIOFormValidationStatus

    Friend Sub New(fieldKey As String,
                   fieldLabel As String,
                   message As String,
                   ruleKind As DRAVOLIOFormValidationRuleKind,
                   status As DRAVOLIOFormValidationStatus)
        _FieldKey = Normalize(fieldKey)
        _FieldLabel = Normalize(fieldLabel)
        _Message = Normalize(message)
        _RuleKind = ruleKind
        _Status = status
    End Sub

    Friend ReadOnly Property FieldKey As String
        Get
            Return _FieldKey
        End Get
    End Property

    Friend ReadOnly Property FieldLabel As String
        Get
            Return _FieldLabel
        End Get
    End Property

    ''' <summary>
    ''' Alias of FieldLabel that returns the same normalized label, so either name gives identical
    ''' text.
    ''' </summary>
    Friend ReadOnly Property Label As String
        Get
            Return _FieldLabel
        End Get
    End Property

    Friend ReadOnly Property Message As String
        Get
            Return _Message
        End Get
    End Property

    Friend ReadOnly Property RuleKind As DRAVOLIOFormValidationRuleKind
        Get
            Return _RuleKind
        End Get
    End Property

    Friend ReadOnly Property Status As DRAVOLIOFormValidationStatus
        Get
            Return _Status
        End Get
    End Property

    ''' <summary>
    ''' Exactly five statuses count as errors; every other status value, including any added to the
    ''' enum later, reads as non-error.
    ''' </summary>
    Friend ReadOnly Property IsError As Boolean
        Get
            Return Status = DRAVOLIOFormValidationStatus.Invalid OrElse
                   Status = DRAVOLIOFormValidationStatus.MissingField OrElse
                   Status = DRAVOLIOFormValidationStatus.MissingFieldReader OrElse
                   Status = DRAVOLIOFormValidationStatus.SubmissionBlocked OrElse
                   Status = DRAVOLIOFormValidationStatus.Failed
        End Get
    End Property

    ''' <summary>
    ''' Turns Nothing into an empty string and trims both ends, so "  Name " becomes "Name" and
    ''' Nothing becomes "".
    ''' </summary>
    Private Shared Function Normalize(value As String) As String
        Return (If(value, String.Empty)).Trim()
    End Function

End Class
End Namespace
