' Localization readiness severities, from Info 0 up to Error 2.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Localization
Friend Enum DRAVOLIOLocalizationReadinessSeverity
    Info = 0
    Warning = 1
    [Error] = 2
End Enum
End Namespace
