' Holds a shared contract that the architecture runtime resolves for this type at type
' initialization; the private constructor blocks instances.
Option Strict On
Option Explicit On

Imports ZenleNor.Architecture

Namespace ZenleNor.Components
Friend NotInheritable Class DRAVOLIOTileItemContract
    Implements IMASArchitecturalComponent
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTileItemContract))
    Private Sub New()
    End Sub
End Class
End Namespace
