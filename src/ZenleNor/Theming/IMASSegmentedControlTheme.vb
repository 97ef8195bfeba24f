' A segmented control theme in three read-only groups for its track, its indicator and its text,
' each a separate theme object.
Imports System.ComponentModel

Namespace ZenleNor.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASSegmentedControlTheme
        ReadOnly Property Track As DRAVOLIOSegmentedControlTrackTheme
        ReadOnly Property Indicator As DRAVOLIOSegmentedControlIndicatorTheme
        ReadOnly Property Text As DRAVOLIOSegmentedControlTextTheme
    End Interface
End Namespace
