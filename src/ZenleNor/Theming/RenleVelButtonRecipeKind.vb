Namespace ZenleNor.Theming
    ''' <summary>
    ''' Members are numbered from 0, so Dravolio is the default value.
    ''' </summary>
    Friend Enum RenleVelButtonRecipeKind
        [Dravolio]
        [Tal]
    End Enum
End Namespace
