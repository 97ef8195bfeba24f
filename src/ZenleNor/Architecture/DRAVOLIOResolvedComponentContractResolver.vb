' Turns registered component descriptors into DRAVOLIOResolvedComponentContract objects that have
' passed AssertConsumable. Type-based lookups scan DRAVOLIOComponentRegistry.Components by exact
' type identity and throw when no descriptor is found. TryResolve reports the same failures as
' False, and ResolveRegistered starts from a descriptor the caller already holds.
Namespace ZenleNor.Architecture
Friend NotInheritable Class DRAVOLIOResolvedComponentContractResolver
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Uses the runtime type of the instance, so an instance of a subclass needs its own
    ''' registration.
    ''' </summary>
    Friend Shared Function Resolve(component As IMASArchitecturalComponent) As DRAVOLIOResolvedComponentContract
        If component Is Nothing Then
            Throw New ArgumentNullException(NameOf(component))
        End If

        Return Resolve(component.GetType())
    End Function

    Friend Shared Function Resolve(componentType As Type) As DRAVOLIOResolvedComponentContract
        If componentType Is Nothing Then
            Throw New ArgumentNullException(NameOf(componentType))
        End If

        Dim descriptor As DRAVOLIOComponentDescriptor = FindDescriptor(componentType)

        If descriptor Is Nothing Then
            Throw New InvalidOperationException(
                "Architectural component is not registered in DRAVOLIOComponentRegistry: " & componentType.FullName
            )
        End If

        Dim resolved As New DRAVOLIOResolvedComponentContract(descriptor)
        ' Validation runs before return, so callers never receive a contract that failed
        ' AssertConsumable.
        resolved.AssertConsumable()

        Return resolved
    End Function
    ''' <summary>
    ''' Skips the registry lookup, so the descriptor does not have to be present in
    ''' DRAVOLIOComponentRegistry.Components. The capability audit calls this while it is already
    ''' iterating the registry.
    ''' </summary>
    Friend Shared Function ResolveRegistered(descriptor As DRAVOLIOComponentDescriptor) As DRAVOLIOResolvedComponentContract
        If descriptor Is Nothing Then
            Throw New ArgumentNullException(NameOf(descriptor))
        End If

        Dim resolved As New DRAVOLIOResolvedComponentContract(descriptor)
        resolved.AssertConsumable()

        Return resolved
    End Function

    ''' <summary>
    ''' Only InvalidOperationException from construction or AssertConsumable becomes False; any
    ''' other exception reaches the caller.
    ''' </summary>
    Friend Shared Function TryResolve(componentType As Type, ByRef resolved As DRAVOLIOResolvedComponentContract) As Boolean
        resolved = Nothing

        If componentType Is Nothing Then
            Return False
        End If

        Dim descriptor As DRAVOLIOComponentDescriptor = FindDescriptor(componentType)

        If descriptor Is Nothing Then
            Return False
        End If

        Try
            resolved = New DRAVOLIOResolvedComponentContract(descriptor)
            resolved.AssertConsumable()
            Return True

        Catch ex As InvalidOperationException
            resolved = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the first descriptor whose ComponentType is the very same Type. Base or derived
    ''' types do not match, and later duplicates are ignored.
    ''' </summary>
    Private Shared Function FindDescriptor(componentType As Type) As DRAVOLIOComponentDescriptor
        If componentType Is Nothing Then
            Return Nothing
        End If

        For Each descriptor As DRAVOLIOComponentDescriptor In DRAVOLIOComponentRegistry.Components
            If descriptor IsNot Nothing AndAlso descriptor.ComponentType Is componentType Then
                Return descriptor
            End If
        Next

        Return Nothing
    End Function
End Class
End Namespace
