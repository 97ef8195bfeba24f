' Whether an image is used as an icon or as a thumbnail.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Icons
Public Enum DRAVOLIOIconImageRole
    [Icon]
    Thumbnail
End Enum
End Namespace
