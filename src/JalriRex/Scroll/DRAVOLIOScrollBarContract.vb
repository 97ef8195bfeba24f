Imports JalriRex.Architecture

Namespace JalriRex.Scroll

    ''' <summary>
    ''' Canonical root contract for the client scrollbar component.
    ''' Contract-first architecture entrypoint for scrollbar ownership.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOScrollBarContract
        Implements IMASArchitecturalComponent

        ''' <summary>
        ''' Resolved once, when the type initializer runs. An exception thrown here comes back as a
        ''' TypeInitializationException on any later use of this type.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOScrollBarContract))

        ''' <summary>
        ''' Private constructor means no instances exist. Callers use the type only through GetType,
        ''' as ScrollFactory does.
        ''' </summary>
        Private Sub New()
        End Sub

    End Class

End Namespace
