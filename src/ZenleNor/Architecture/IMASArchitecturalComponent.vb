Option Strict On
Option Explicit On

Namespace ZenleNor.Architecture

    ''' <summary>
    ''' Marker for a type that the architecture registry describes. It has no members; a concrete
    ''' implementer must be registered by a component registration provider.
    ''' </summary>
    Friend Interface IMASArchitecturalComponent
    End Interface

End Namespace
