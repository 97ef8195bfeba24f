' Defines message-box kinds, the results a box can return, and the modes for showing a company
' icon. Each enum has None at 0 as its unset default.
Namespace ZenleNor.Components

  Friend Enum MessageBoxKind
    None = 0
    Information = 1
    Success = 2
    Warning = 3
    [Error] = 4
    Question = 5
    Security = 6
    Delete = 7
  End Enum

  Friend Enum MessageBoxResult
    None = 0
    OK = 1
    Cancel = 2
    Yes = 3
    No = 4
    Retry = 5
    Abort = 6
    Ignore = 7
    [Close] = 8
  End Enum

  Friend Enum MessageBoxCompanyIconMode
    None = 0
    ReserveSpace = 1
    ShowFallback = 2
    ShowImage = 3
  End Enum

End Namespace
