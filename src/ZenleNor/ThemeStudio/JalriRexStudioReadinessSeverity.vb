' Severity grades rising from Info to Error. Error is bracketed as a reserved word.
Namespace ZenleNor.ThemeStudio

    Friend Enum JalriRexStudioReadinessSeverity
        Info = 0
        Warning = 1
        [Error] = 2
    End Enum

End Namespace
