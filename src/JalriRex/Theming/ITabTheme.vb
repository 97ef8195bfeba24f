' Contract grouping a tab control's strip, item, navigation and text sub-themes, all read-only.
Namespace JalriRex.Theming
    Public Interface ITabTheme
        ReadOnly Property Strip As TabStripTheme
        ReadOnly Property Item As TabItemTheme
        ReadOnly Property Nav As TabNavTheme
        ReadOnly Property Text As TabTextTheme
    End Interface


End Namespace
