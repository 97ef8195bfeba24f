Option Strict On

Namespace ZenleNor.Components

''' <summary>
''' DRAVOLIO is 0, so an unassigned personality reads DRAVOLIO, not Tal.
''' </summary>
Public Enum DRAVOLIOButtonPersonality
    DRAVOLIO = 0
    Tal = 1
End Enum

End Namespace
