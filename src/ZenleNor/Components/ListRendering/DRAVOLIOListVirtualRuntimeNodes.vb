' Declares two marker classes, one for list rows and one for tree rows. Each resolves its own
' component contract from the architecture runtime at type initialization, keeps it private and
' blocks instantiation with a private constructor.
Option Strict On
Option Explicit On

Imports ZenleNor.Architecture
Imports ZenleNor.Rendering
Imports ZenleNor.Theming

Namespace ZenleNor.Components.ListRendering

    Friend NotInheritable Class DRAVOLIOListRowContract
        Implements IMASArchitecturalComponent
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOListRowContract))
        Private Sub New()
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIOTreeRowContract
        Implements IMASArchitecturalComponent
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTreeRowContract))
        Private Sub New()
        End Sub
    End Class

End Namespace
