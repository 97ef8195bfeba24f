Option Strict On
Option Explicit On
Option Infer Off

Imports System

Namespace ZenleNor.Values
''' <summary>
''' AppliedFiltersBarTokens
''' Chat-safe visual truth for the DRAVOLIO AppliedFiltersBar contract.
''' 
''' Owns only chip geometry, spacing, states, visible count, active-state visuals,
''' saved-view pill text, close affordances, and static boundary text. Applications
''' own filter execution, saved-view storage, option providers, locale/RTL values,
''' and persisted state.
''' </summary>
Friend NotInheritable Class AppliedFiltersBarTokens
    ''' <summary>
    ''' Private constructor so this constants-only class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Const MinWidthDip As Single = 360.0F
    Friend Const PreferredWidthDip As Single = 720.0F
    Friend Const MaxWidthDip As Single = 1100.0F
    Friend Const MinHeightDip As Single = 138.0F
    Friend Const PreferredHeightDip As Single = 196.0F
    Friend Const PaddingDip As Single = 16.0F
    Friend Const HeaderHeightDip As Single = 40.0F
    Friend Const FooterHeightDip As Single = 24.0F
    Friend Const ChipHeightDip As Single = 32.0F
    Friend Const ChipGapDip As Single = 8.0F
    ''' <summary>
    ''' 14 is below half of ChipHeightDip (32), so chips stay rounded rectangles, not pills.
    ''' </summary>
    Friend Const ChipRadiusDip As Single = 14.0F
    ''' <summary>
    ''' The close box and its gap together take 18 + 6 = 24 dip.
    ''' </summary>
    Friend Const ChipCloseBoxDip As Single = 18.0F
    Friend Const ChipCloseGapDip As Single = 6.0F
    Friend Const SavedViewPillHeightDip As Single = 28.0F
    Friend Const SavedViewPillWidthDip As Single = 180.0F
    Friend Const MaxFilters As Integer = 32
    ''' <summary>
    ''' Two chip rows with a gap need 2 × 32 + 8 = 72 dip.
    ''' </summary>
    Friend Const MaxVisibleRows As Integer = 2
    Friend Const TextAlpha As Byte = 232
    Friend Const MutedTextAlpha As Byte = 158
    Friend Const ChipFillAlpha As Byte = 30
    Friend Const ChipStrokeAlpha As Byte = 58
    Friend Const SavedViewFillAlpha As Byte = 36
    Friend Const SavedViewStrokeAlpha As Byte = 62
    Friend Const EmptyTextAlpha As Byte = 132
    Friend Const DefaultTitle As String = "Applied filters"
    Friend Const EmptyText As String = "No active filters"
    Friend Const DefaultSavedViewName As String = "Unsaved view"
    Friend Const BoundaryText As String = "Visual filter state only • Query execution and saved-view storage remain application-owned"
End Class
End Namespace
