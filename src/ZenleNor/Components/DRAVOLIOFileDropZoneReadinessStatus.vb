' Drop zone readiness: Ready 0, ReadyWithHostDragDropBoundary 1, two BlockedBy members 2 and 3,
' IncompleteEvidence 4.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOFileDropZoneReadinessStatus
    Ready = 0
    ReadyWithHostDragDropBoundary
    BlockedByParallelUploader
    BlockedByFilePickerWrapper
    IncompleteEvidence
End Enum

End Namespace
