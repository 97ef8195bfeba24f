' Areas a source contract covers, from SizeTokens 0 through Documentation 7, numbered without
' gaps.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOSizeLayoutSourceContractSurface
    SizeTokens = 0
    LayoutEngine = 1
    ApplicationConsumer = 2
    ComponentContract = 3
    FloatSurface = 4
    RuntimePresentation = 5
    CompatibilityApi = 6
    Documentation = 7
End Enum
End Namespace
