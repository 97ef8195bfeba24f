' Outcome codes for fields, summaries and submits; Ready is 0 and Valid is 2, so Invalid through
' Failed run from 3 to 9.
Imports System

Namespace ZenleNor.FormValidation

    Friend Enum DRAVOLIOFormValidationStatus
        Ready = 0
        Valid = 2
        Invalid
        MissingField
        MissingFieldReader
        MissingCommandRegistry
        SubmissionBlocked
        Submitted
        Failed
    End Enum

End Namespace
