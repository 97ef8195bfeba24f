' A single theme scope, GlobalApplication, which is also the zero value an unassigned scope holds.
Option Strict On
Option Explicit On

Imports Microsoft.VisualBasic
Imports ZenleNor.Components
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Application


Public Enum DRAVOLIOApplicationThemeScope As Integer
    GlobalApplication = 0
End Enum

End Namespace
