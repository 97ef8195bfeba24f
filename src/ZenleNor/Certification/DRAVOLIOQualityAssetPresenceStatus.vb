' Two-state asset presence result: Verified is 0, MissingAssets 1.
Option Strict On

Namespace ZenleNor.Certification

Friend Enum DRAVOLIOQualityAssetPresenceStatus
    Verified = 0
    MissingAssets = 1
End Enum

End Namespace
