' Runtime verification severities; [Error] escapes the Visual Basic keyword Error.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity
    Info = 0
    Warning = 1
    [Error] = 2
End Enum
End Namespace
