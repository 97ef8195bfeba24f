' A selector item theme split into four read-only groups for title, core, chip and badge, so each
' part of an item reads its styling from its own object.
Imports System.ComponentModel

Namespace ZenleNor.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASSelectorItemTheme
        ReadOnly Property Title As DRAVOLIOSelectorItemTitleTheme
        ReadOnly Property Core As DRAVOLIOSelectorItemCoreTheme
        ReadOnly Property Chip As DRAVOLIOSelectorItemChipTheme
        ReadOnly Property Badge As DRAVOLIOSelectorItemBadgeTheme
    End Interface
End Namespace
