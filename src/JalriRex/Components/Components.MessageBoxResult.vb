' Message box results: None is 0, then OK through Close take 1 to 8.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Components
Friend Enum MessageBoxResult
    None = 0
    OK
    Cancel
    Yes
    No
    Retry
    Abort
    Ignore
    Close
End Enum
End Namespace
