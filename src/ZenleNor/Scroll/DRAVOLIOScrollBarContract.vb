' Marker type whose shared field resolves, on first use of the class, the contract registered for
' this type through ResolveContractOrThrow; the private constructor prevents instances.
Imports ZenleNor.Architecture

Namespace ZenleNor.Scroll
    Friend NotInheritable Class DRAVOLIOScrollBarContract
        Implements IMASArchitecturalComponent

        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOScrollBarContract))

        Private Sub New()
        End Sub

    End Class

End Namespace
