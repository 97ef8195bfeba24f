' Lets a renderer confirm, before drawing, that it was handed a consumable contract, optionally
' for a compatible component type, that carries the render layers it needs. Most entry points
' funnel into one sequence: reject a missing contract, call AssertConsumable, check the type when
' one is expected, then check layers. RequireAnyLayer does its own null and consumability checks
' but accepts the contract if any single listed layer is present. Every failure is an
' InvalidOperationException whose message starts with a header naming the renderer.
Imports System.Text

Namespace ZenleNor.Architecture
    Friend NotInheritable Class DRAVOLIORendererContractGuard
        Private Sub New()
        End Sub

        Friend Shared Sub ValidateRendererContract(rendererName As String,
                                                    contract As DRAVOLIOResolvedComponentContract,
                                                    ParamArray requiredLayers As DRAVOLIORenderLayer())

            ' Passing Nothing as the expected type skips the component-type check entirely.
            ValidateRendererContractInternal(rendererName, contract, Nothing, requiredLayers)

        End Sub

        Friend Shared Sub ValidateRendererContractForComponent(rendererName As String,
                                                                contract As DRAVOLIOResolvedComponentContract,
                                                                expectedComponentType As Type,
                                                                ParamArray requiredLayers As DRAVOLIORenderLayer())

            ValidateRendererContractInternal(rendererName, contract, expectedComponentType, requiredLayers)

        End Sub

        ''' <summary>
        ''' Generic form that supplies GetType(TComponent) as the expected type; the constraint
        ''' limits it to architectural component types.
        ''' </summary>
        Friend Shared Sub ValidateRendererContractForComponent(Of TComponent As IMASArchitecturalComponent)(rendererName As String,
                                                                                                            contract As DRAVOLIOResolvedComponentContract,
                                                                                                            ParamArray requiredLayers As DRAVOLIORenderLayer())

            ValidateRendererContractForComponent(
                rendererName,
                contract,
                GetType(TComponent),
                requiredLayers)

        End Sub

        ''' <summary>
        ''' A single required layer. If that layer is DRAVOLIORenderLayer.None, only the null and
        ''' consumability checks take effect, because None is skipped during layer validation.
        ''' </summary>
        Friend Shared Sub RequireLayer(rendererName As String,
                                       contract As DRAVOLIOResolvedComponentContract,
                                       requiredLayer As DRAVOLIORenderLayer)

            ValidateRendererContract(rendererName, contract, requiredLayer)

        End Sub

        ''' <summary>
        ''' Passes when at least one listed non-None layer is present. An empty or Nothing list
        ''' accepts any consumable contract.
        ''' </summary>
        Friend Shared Sub RequireAnyLayer(rendererName As String,
                                          contract As DRAVOLIOResolvedComponentContract,
                                          ParamArray acceptedLayers As DRAVOLIORenderLayer())

            If contract Is Nothing Then
                Throw New InvalidOperationException(BuildHeader(rendererName) & "Renderer received no DRAVOLIOResolvedComponentContract.")
            End If

            contract.AssertConsumable()

            If acceptedLayers Is Nothing OrElse acceptedLayers.Length = 0 Then Return

            For Each layer In acceptedLayers
                If layer <> DRAVOLIORenderLayer.None AndAlso contract.HasLayer(layer) Then
                    Return
                End If
            Next

            Throw New InvalidOperationException(
                BuildHeader(rendererName) &
                "Renderer requires at least one of these render layers: " &
                JoinLayerNames(acceptedLayers) & ". " &
                "Contract: " & contract.ToString())

        End Sub

        ''' <summary>
        ''' Null-tolerant text form of a contract for messages; Nothing becomes &lt;no contract&gt;.
        ''' </summary>
        Friend Shared Function ExplainContract(contract As DRAVOLIOResolvedComponentContract) As String

            If contract Is Nothing Then Return "<no contract>"
            Return contract.ToString()

        End Function

        Private Shared Sub ValidateRendererContractInternal(rendererName As String,
                                                            contract As DRAVOLIOResolvedComponentContract,
                                                            expectedComponentType As Type,
                                                            requiredLayers As DRAVOLIORenderLayer())

            If contract Is Nothing Then
                Throw New InvalidOperationException(BuildHeader(rendererName) & "Renderer received no DRAVOLIOResolvedComponentContract.")
            End If

            contract.AssertConsumable()

            If expectedComponentType IsNot Nothing Then

                If contract.ComponentType Is Nothing Then
                    Throw New InvalidOperationException(BuildHeader(rendererName) & "Contract has no component type.")
                End If

                ' Accepts inheritance in either direction: an expected base type matches a
                ' contract for a derived type, and an expected derived type matches a contract for
                ' its base. Only unrelated types fail.
                If Not expectedComponentType.IsAssignableFrom(contract.ComponentType) AndAlso
                   Not contract.ComponentType.IsAssignableFrom(expectedComponentType) Then
                    Throw New InvalidOperationException(
                        BuildHeader(rendererName) &
                        "Renderer expected contract for " & expectedComponentType.FullName &
                        " but received " & contract.ComponentType.FullName & ".")
                End If

            End If

            ValidateRequiredLayers(rendererName, contract, requiredLayers)

        End Sub

        Private Shared Sub ValidateRequiredLayers(rendererName As String,
                                                  contract As DRAVOLIOResolvedComponentContract,
                                                  requiredLayers As DRAVOLIORenderLayer())

            ' When no layers are requested there is nothing to check beyond the null,
            ' consumability and type checks already done.
            If requiredLayers Is Nothing OrElse requiredLayers.Length = 0 Then Return

            Dim missing As New StringBuilder()

            ' Every missing layer is collected rather than stopping at the first, so one exception
            ' lists all of them, comma-separated in the order requested. None entries are ignored.
            For Each layer In requiredLayers
                If layer = DRAVOLIORenderLayer.None Then Continue For
                If contract.HasLayer(layer) Then Continue For

                If missing.Length > 0 Then
                    missing.Append(", ")
                End If

                missing.Append(layer.ToString())
            Next

            If missing.Length > 0 Then
                Throw New InvalidOperationException(
                    BuildHeader(rendererName) &
                    "Renderer requires missing render layer(s): " & missing.ToString() & ". " &
                    "Contract: " & contract.ToString())
            End If

        End Sub

        Private Shared Function BuildHeader(rendererName As String) As String

            ' A null, empty or whitespace name falls back to a generic header. Otherwise the name
            ' is trimmed, so a name with surrounding spaces still reads "violation in Name: ".
            If String.IsNullOrWhiteSpace(rendererName) Then
                Return "DRAVOLIO renderer contract violation: "
            End If

            Return "DRAVOLIO renderer contract violation in " & rendererName.Trim() & ": "

        End Function

        Private Shared Function JoinLayerNames(layers As DRAVOLIORenderLayer()) As String

            If layers Is Nothing OrElse layers.Length = 0 Then Return "<none>"

            Dim sb As New StringBuilder()

            For Each layer In layers
                If layer = DRAVOLIORenderLayer.None Then Continue For

                If sb.Length > 0 Then
                    sb.Append(", ")
                End If

                sb.Append(layer.ToString())
            Next

            If sb.Length = 0 Then Return "<none>"
            Return sb.ToString()

        End Function

    End Class
End Namespace
