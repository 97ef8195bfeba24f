' Names the kinds a form field can be declared as; a field state stores the chosen kind but does
' not validate by it.
Imports System

Namespace ZenleNor.FormValidation

    Friend Enum DRAVOLIOFormFieldKind
        Text
        Selection
        Check
        Numeric
        [Date]
        Time
        DateTime
        Duration
        Amount
        File
        Image
        Icon
        Color
        Custom
        Enabled
        List
        BooleanValue
        Number
    End Enum

End Namespace
