' Pairs a renderer name with a resolved component contract after validation. Rendering code can
' then carry one object and check further layer needs against it. Instances come only from the
' shared factories. Each factory runs a DRAVOLIORendererContractGuard validation before calling
' the private constructor. The constructor repeats the argument checks and calls AssertConsumable
' on the contract. RequireLayer and RequireAnyLayer later pass the stored name and contract back
' to the same guard.
Namespace JalriRex.Architecture

    Friend NotInheritable Class DRAVOLIOContractRenderScope

        Private ReadOnly _rendererName As String
        Private ReadOnly _contract As DRAVOLIOResolvedComponentContract

        Private Sub New(rendererName As String, contract As DRAVOLIOResolvedComponentContract)
            ' The guard runs first inside the factories and sees the untrimmed name. Only the
            ' trimmed copy is stored, so " Button " becomes "Button".
            If String.IsNullOrWhiteSpace(rendererName) Then Throw New ArgumentException("Renderer name is required.", NameOf(rendererName))
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

            contract.AssertConsumable()
            _rendererName = rendererName.Trim()
            _contract = contract
        End Sub

        Friend ReadOnly Property RendererName As String
            Get
                Return _rendererName
            End Get
        End Property

        Friend ReadOnly Property Contract As DRAVOLIOResolvedComponentContract
            Get
                Return _contract
            End Get
        End Property

        Friend Shared Function ForRenderer(
            rendererName As String,
            contract As DRAVOLIOResolvedComponentContract,
            ParamArray requiredLayers As DRAVOLIORenderLayer()) As DRAVOLIOContractRenderScope

            DRAVOLIORendererContractGuard.ValidateRendererContract(rendererName, contract, requiredLayers)

            Return New DRAVOLIOContractRenderScope(rendererName, contract)
        End Function

        ''' <summary>
        ''' When the guard returns without throwing, the scope is built from the same arguments. The
        ''' expected component type is not stored in the scope.
        ''' </summary>
        Friend Shared Function ForComponent(
            rendererName As String,
            contract As DRAVOLIOResolvedComponentContract,
            expectedComponentType As Type,
            ParamArray requiredLayers As DRAVOLIORenderLayer()) As DRAVOLIOContractRenderScope

            DRAVOLIORendererContractGuard.ValidateRendererContractForComponent(
                rendererName,
                contract,
                expectedComponentType,
                requiredLayers)

            Return New DRAVOLIOContractRenderScope(rendererName, contract)
        End Function

        ''' <summary>
        ''' Only supplies GetType(TComponent). The constraint limits TComponent to
        ''' IMASArchitecturalComponent types.
        ''' </summary>
        Friend Shared Function ForComponent(Of TComponent As IMASArchitecturalComponent)(
            rendererName As String,
            contract As DRAVOLIOResolvedComponentContract,
            ParamArray requiredLayers As DRAVOLIORenderLayer()) As DRAVOLIOContractRenderScope

            Return ForComponent(rendererName, contract, GetType(TComponent), requiredLayers)
        End Function

        ''' <summary>
        ''' Checks a layer after construction against the trimmed name that was stored.
        ''' </summary>
        Friend Sub RequireLayer(layer As DRAVOLIORenderLayer)
            DRAVOLIORendererContractGuard.RequireLayer(_rendererName, _contract, layer)
        End Sub

        Friend Sub RequireAnyLayer(ParamArray layers As DRAVOLIORenderLayer())
            DRAVOLIORendererContractGuard.RequireAnyLayer(_rendererName, _contract, layers)
        End Sub

        ''' <summary>
        ''' The explanation text comes entirely from DRAVOLIORendererContractGuard.ExplainContract.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return _rendererName & " -> " & DRAVOLIORendererContractGuard.ExplainContract(_contract)
        End Function

    End Class

End Namespace
