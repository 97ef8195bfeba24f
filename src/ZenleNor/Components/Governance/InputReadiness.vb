' Holds readiness enums for the plain, search, path, password, numeric and multiline text boxes.
' Each enum sets Ready to 0 as its default and numbers its causes from 1. The enums have 6 to 8
' members, so one cause can carry a different value in each enum. The search and path enums use
' TextInputBaseRoute at 2 where the others use InputBaseRoute.
Namespace ZenleNor.Components.Governance

  ''' <summary>
  ''' BlockedByNativeTextBoxRoute is 4 here and in the multiline enum, 6 in the search enum, and 5
  ''' in the path, password and numeric enums. Map between these enums by name, not by number.
  ''' </summary>
  Friend Enum DRAVOLIOTextBoxReadinessStatus
    Ready = 0
    BlockedByMissingTextPolicy = 1
    BlockedByMissingInputBaseRoute = 2
    BlockedByMissingValidationRoute = 3
    BlockedByNativeTextBoxRoute = 4
    BlockedByPublicApiLeak = 5
  End Enum

  Friend Enum DRAVOLIOSearchTextBoxReadinessStatus
    Ready = 0
    BlockedByMissingSearchPolicy = 1
    BlockedByMissingTextInputBaseRoute = 2
    BlockedByMissingSuggestionFloatRoute = 3
    BlockedByMissingSearchBoxSystemRoute = 4
    BlockedByParallelSearchPath = 5
    BlockedByNativeTextBoxRoute = 6
    BlockedByPublicApiLeak = 7
  End Enum

  Friend Enum DRAVOLIOPathTextBoxReadinessStatus
    Ready = 0
    BlockedByMissingPathPolicy = 1
    BlockedByMissingTextInputBaseRoute = 2
    BlockedByMissingDravolioIconRoute = 3
    BlockedByMissingBrowseHandoffBoundary = 4
    BlockedByNativeTextBoxRoute = 5
    BlockedByParallelPathService = 6
    BlockedByPublicApiLeak = 7
  End Enum

  Friend Enum DRAVOLIOPasswordTextBoxReadinessStatus
    Ready = 0
    BlockedByMissingPasswordPolicy = 1
    BlockedByMissingInputBaseRoute = 2
    BlockedByMissingDravolioIconRoute = 3
    BlockedByUnsafeClipboardExport = 4
    BlockedByNativeTextBoxRoute = 5
    BlockedByParallelPasswordRoute = 6
    BlockedByPublicApiLeak = 7
  End Enum


  Friend Enum DRAVOLIONumericTextBoxReadinessStatus
    Ready = 0
    BlockedByMissingNumericPolicy = 1
    BlockedByMissingInputBaseRoute = 2
    BlockedByMissingCultureParsing = 3
    BlockedByMissingKeyboardStepPolicy = 4
    BlockedByNativeTextBoxRoute = 5
    BlockedByParallelNumericParser = 6
    BlockedByPublicApiLeak = 7
  End Enum

  ''' <summary>
  ''' BlockedByPublicApiLeak is the highest value in every enum in this file: 5 for the plain text
  ''' box, 6 here, and 7 in the other four.
  ''' </summary>
  Friend Enum DRAVOLIOMultilineTextBoxReadinessStatus
    Ready = 0
    BlockedByMissingMultilinePolicy = 1
    BlockedByMissingInputBaseRoute = 2
    BlockedByMissingMultilineEditingRoute = 3
    BlockedByNativeTextBoxRoute = 4
    BlockedByParallelEditorRoute = 5
    BlockedByPublicApiLeak = 6
  End Enum

End Namespace
