' Layout flow: Standard is 0 and Mirrored is 1, so an unset flow reads as Standard.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Localization
Friend Enum DRAVOLIOLocalizationLayoutFlow
    Standard = 0
    Mirrored = 1
End Enum
End Namespace
