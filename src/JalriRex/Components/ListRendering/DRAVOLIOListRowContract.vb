' Resolves the list row component contract into a shared read-only field; the private constructor
' stops instances being created outside the class.
Imports JalriRex.Architecture

Namespace JalriRex.Components.ListRendering
    Friend NotInheritable Class DRAVOLIOListRowContract
        Implements IMASArchitecturalComponent

        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOListRowContract))

        Private Sub New()
        End Sub
    End Class
End Namespace
