' Builds a map from component type to its registered descriptor, once and on first use, and serves
' lookups from it. EnsureBuilt uses double-checked locking on _gate. BuildCore publishes the
' finished map with a volatile write, and GetMap reads it with a volatile read, so lookups after
' the first build take no lock. Reset clears both fields so the next lookup rebuilds from the
' registry.
Namespace JalriRex.Architecture
Friend NotInheritable Class DRAVOLIODescriptorCache
    Private Shared ReadOnly _gate As New Object()
    Private Shared _built As Boolean
    Private Shared _registeredByType As Dictionary(Of Type, DRAVOLIOComponentDescriptor)

    Private Sub New()
    End Sub

    Friend Shared Sub EnsureBuilt()
        If _built Then
            Return
        End If

        SyncLock _gate
            If _built Then
                Return
            End If

            ' _built is set only after BuildCore returns. A duplicate-type exception therefore
            ' leaves the cache unbuilt, and the next call retries the build and throws again.
            BuildCore()
            _built = True
        End SyncLock
    End Sub

    Friend Shared Sub Reset()
        SyncLock _gate
            _built = False
            _registeredByType = Nothing
        End SyncLock
    End Sub

    Private Shared Function GetMap() As Dictionary(Of Type, DRAVOLIOComponentDescriptor)
        Dim map = System.Threading.Volatile.Read(_registeredByType)
        If map IsNot Nothing Then
            Return map
        End If

        ' Entering the lock again inside EnsureBuilt is allowed because Monitor locks are
        ' reentrant for the same thread.
        SyncLock _gate
            EnsureBuilt()
            Return _registeredByType
        End SyncLock
    End Function

    Friend Shared Function TryGetRegistered(ByVal componentType As Type,
                                            ByRef descriptor As DRAVOLIOComponentDescriptor) As Boolean
        ' The map is built before the null check, so even a null type can raise the
        ' duplicate-descriptor exception from BuildCore.
        Dim map = GetMap()
        descriptor = Nothing

        If componentType Is Nothing Then
            Return False
        End If

        Return map.TryGetValue(componentType, descriptor)
    End Function

    Friend Shared Function GetRegistered(ByVal componentType As Type) As DRAVOLIOComponentDescriptor
        Dim map = GetMap()

        If componentType Is Nothing Then
            Throw New ArgumentNullException(NameOf(componentType))
        End If

        Dim descriptor As DRAVOLIOComponentDescriptor = Nothing
        If Not map.TryGetValue(componentType, descriptor) Then
            Throw New InvalidOperationException("Architectural component is not registered in DRAVOLIOComponentRegistry: " & componentType.FullName)
        End If

        Return descriptor
    End Function

    Friend Shared Function GetAllRegistered() As DRAVOLIOComponentDescriptor()
        Return GetMap().Values.ToArray()
    End Function

    ''' <summary>
    ''' Null descriptors and descriptors without a ComponentType are dropped silently. Two
    ''' descriptors for the same type throw before any map is published.
    ''' </summary>
    Private Shared Sub BuildCore()
        Dim allDescriptors = DRAVOLIOComponentRegistry.Components.
            Where(Function(d) d IsNot Nothing AndAlso d.ComponentType IsNot Nothing).
            ToArray()

        Dim map = New Dictionary(Of Type, DRAVOLIOComponentDescriptor)()

        For Each descriptor In allDescriptors
            If map.ContainsKey(descriptor.ComponentType) Then
                Throw New InvalidOperationException("Duplicate DRAVOLIO architecture descriptor for type: " & descriptor.ComponentType.FullName)
            End If

            map.Add(descriptor.ComponentType, descriptor)
        Next

        System.Threading.Volatile.Write(_registeredByType, map)
    End Sub
End Class
End Namespace
