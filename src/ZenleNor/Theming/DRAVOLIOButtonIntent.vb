' Four button intents, numbered from 0, so an unset intent reads as Default.
Namespace ZenleNor.Theming
    Public Enum DRAVOLIOButtonIntent
        [Default]
        Primary
        Subtle
        Danger
    End Enum
End Namespace
