Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Localization
''' <summary>
''' Same numbers as DRAVOLIOLocalizationLayoutFlow: LeftToRight is 0 and RightToLeft is 1.
''' </summary>
Friend Enum DRAVOLIOLocalizationTextDirection
    LeftToRight = 0
    RightToLeft = 1
End Enum
End Namespace
