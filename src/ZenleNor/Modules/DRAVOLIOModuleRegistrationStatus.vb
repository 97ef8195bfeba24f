' Registration outcomes. Ready is the highest value, 4, and Empty at 0 is the unset value.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Modules
Friend Enum DRAVOLIOModuleRegistrationStatus
    Empty = 0
    InvalidModule = 1
    InvalidContribution = 2
    DuplicateContribution = 3
    Ready = 4
End Enum
End Namespace
