' The only member is set to 1, so an unset value of 0 matches no member.
Namespace ZenleNor.Theming
    Friend Enum ToastPanelRecipe
        AcrylicBase = 1
    End Enum
End Namespace
