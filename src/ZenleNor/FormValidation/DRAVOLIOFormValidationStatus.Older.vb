' Enums for form validation: overall status codes, the two rule kinds and the kinds of field
' value. An unset status reads as Unknown, and an unset rule kind reads as Required.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.FormValidation
Friend Enum DRAVOLIOFormValidationStatus
    Unknown = 0
    Ready = 1
    Valid = 2
    Invalid = 3
    MissingField = 4
    MissingFieldReader = 5
    MissingCommandRegistry = 6
    SubmissionBlocked = 7
    Submitted = 8
    Failed = 9
End Enum

Friend Enum DRAVOLIOFormValidationRuleKind
    Required = 0
    Custom = 1
End Enum

Friend Enum DRAVOLIOFormFieldKind
    Text = 0
    Enabled = 1
    Selection = 2
    List = 3
    BooleanValue = 4
    Number = 5
    Custom = 6
End Enum
End Namespace
