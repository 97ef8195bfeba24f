' Classifies validation rules; field states use Required to derive IsRequired, and Custom marks
' setup failures.
Imports System

Namespace ZenleNor.FormValidation

    Friend Enum DRAVOLIOFormValidationRuleKind
        None
        Required
        MinLength
        MaxLength
        Range
        Pattern
        Email
        Custom
    End Enum

End Namespace
