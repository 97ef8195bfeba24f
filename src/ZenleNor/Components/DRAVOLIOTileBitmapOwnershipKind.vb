' Tile bitmap ownership: None 0, three Borrowed kinds 1 to 3, and three Owned kinds 4 to 6.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOTileBitmapOwnershipKind
    None = 0
    BorrowedDirect
    BorrowedProviderSnapshot
    BorrowedSharedCache
    OwnedDirect
    OwnedProviderSnapshot
    OwnedFrameCache
End Enum

End Namespace
