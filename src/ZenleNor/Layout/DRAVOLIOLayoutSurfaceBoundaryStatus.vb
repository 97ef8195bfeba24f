' Boundary check outcome: Complete at 0, then three blocking causes numbered 1 to 3.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOLayoutSurfaceBoundaryStatus
    Complete = 0
    BlockedByRenderingVocabulary = 1
    BlockedByIncompleteRoleCoverage = 2
    BlockedByInvalidMetrics = 3
End Enum
End Namespace
