' Checks that a component type takes part in the architecture and that its resolved contract
' matches its registered descriptor and can be consumed at runtime. The throwing path runs through
' ValidateComponentType: interface check, descriptor lookup through the runtime, contract
' resolution, then ValidateResolvedContractForComponent for the cross-checks. The Try variants
' wrap that same path and turn any exception into a False result plus its message, which is how
' the architecture debugger reports failures without stopping.
Imports System.Text

Namespace ZenleNor.Architecture
    Friend NotInheritable Class DRAVOLIOArchitectureGuard

        Private Sub New()
            ' static utility
        End Sub

        ''' <summary>
        ''' Validates by the instance's runtime type, so a subclass instance is checked against its
        ''' own descriptor, not a base type's.
        ''' </summary>
        Friend Shared Function ValidateComponent(component As IMASArchitecturalComponent) As DRAVOLIOResolvedComponentContract
            If component Is Nothing Then
                Throw New ArgumentNullException(NameOf(component))
            End If

            Return ValidateComponentType(component.GetType())
        End Function

        Friend Shared Function ValidateComponentType(componentType As Type) As DRAVOLIOResolvedComponentContract
            If componentType Is Nothing Then
                Throw New ArgumentNullException(NameOf(componentType))
            End If

            ' The type must implement IMASArchitecturalComponent. This is checked before any
            ' descriptor lookup, so an unrelated type fails with a message naming it rather than a
            ' lookup failure.
            If Not GetType(IMASArchitecturalComponent).IsAssignableFrom(componentType) Then
                Throw New InvalidOperationException("Type does not participate in DRAVOLIO architecture: " & componentType.FullName)
            End If

            Dim descriptor = DRAVOLIOArchitectureRuntime.GetDescriptor(componentType)
            If descriptor Is Nothing Then
                Throw New InvalidOperationException("No DRAVOLIO architecture descriptor was found for component type: " & componentType.FullName)
            End If

            Dim resolved = DRAVOLIOResolvedComponentContractResolver.ResolveRegistered(descriptor)

            ValidateResolvedContractForComponent(componentType, descriptor, resolved)

            Return resolved
        End Function

        ''' <summary>
        ''' Unlike the throwing version, a Nothing component returns False with a message instead of
        ''' raising ArgumentNullException.
        ''' </summary>
        Friend Shared Function TryValidateComponent(component As IMASArchitecturalComponent,
                                                    ByRef resolved As DRAVOLIOResolvedComponentContract,
                                                    ByRef errorMessage As String) As Boolean
            resolved = Nothing
            errorMessage = Nothing

            If component Is Nothing Then
                errorMessage = "Component is Nothing."
                Return False
            End If

            Return TryValidateComponentType(component.GetType(), resolved, errorMessage)
        End Function

        Friend Shared Function TryValidateComponentType(componentType As Type,
                                                        ByRef resolved As DRAVOLIOResolvedComponentContract,
                                                        ByRef errorMessage As String) As Boolean
            resolved = Nothing
            errorMessage = Nothing

            ' Every exception type is caught, including argument errors, so callers only ever see
            ' False and ex.Message. Resolved is reset so a partly built value never leaks out.
            Try
                resolved = ValidateComponentType(componentType)
                Return True
            Catch ex As Exception
                errorMessage = ex.Message
                resolved = Nothing
                Return False
            End Try
        End Function

        Friend Shared Sub ValidateResolvedContractForComponent(componentType As Type,
                                                               descriptor As DRAVOLIOComponentDescriptor,
                                                               resolved As DRAVOLIOResolvedComponentContract)
            If componentType Is Nothing Then
                Throw New ArgumentNullException(NameOf(componentType))
            End If

            If descriptor Is Nothing Then
                Throw New InvalidOperationException("Missing architecture descriptor for component type: " & componentType.FullName)
            End If

            If resolved Is Nothing Then
                Throw New InvalidOperationException("Architecture contract did not resolve for component type: " & componentType.FullName)
            End If

            ' Reference identity is required: a contract resolved from an equal but separate
            ' descriptor instance is rejected.
            If Not Object.ReferenceEquals(descriptor, resolved.Source) Then
                Throw New InvalidOperationException("Resolved contract source does not match the registered descriptor for component type: " & componentType.FullName)
            End If

            If resolved.ComponentType Is Nothing Then
                Throw New InvalidOperationException("Resolved contract has no ComponentType for: " & componentType.FullName)
            End If

            ' Type objects are compared by identity, so this needs an exact match. A contract for
            ' a base or derived type fails here, unlike the looser assignability check the
            ' renderer guard applies.
            If resolved.ComponentType IsNot componentType Then
                Throw New InvalidOperationException(
                    "Resolved contract ComponentType mismatch. Requested " & componentType.FullName &
                    " but contract is for " & resolved.ComponentType.FullName)
            End If

            ' Consumability of the contract is asserted before the descriptor-level check below.
            resolved.AssertConsumable()

            Dim sb As New StringBuilder()
            ' Failure is detected by whether anything was written to the builder. All collected
            ' problems then go into a single exception message, one after the new line.
            DRAVOLIOContractConsumptionGuard.TryValidateDescriptor(descriptor, sb)

            If sb.Length > 0 Then
                Throw New InvalidOperationException(
                    "DRAVOLIO architecture contract is not runtime-consumable for " & componentType.FullName & ":" &
                    Environment.NewLine & sb.ToString())
            End If
        End Sub

    End Class
End Namespace
