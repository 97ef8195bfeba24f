' Image fit modes, with Cover at 0 and Contain at 1.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOImageViewerImageFitMode
    Cover = 0
    Contain = 1
End Enum

End Namespace
