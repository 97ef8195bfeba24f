' Internal categories for exception handling, numbered implicitly 0 to 9, with Recoverable as the
' default.
Namespace ZenleNor.Diagnostics

  Friend Enum DRAVOLIOExceptionHandlingCategory
    Recoverable
    DiagnosticOnly
    RenderFallback
    InputBoundary
    DisposeCleanup
    LifecycleBreaking
    NativeInterop
    FileSystemBoundary
    ClipboardBoundary
    TextShapingFallback
  End Enum

End Namespace
