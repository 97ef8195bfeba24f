Option Strict On
Option Explicit On

Namespace ZenleNor.FloatRuntime

    ' 說明：保存 Float descriptor，只保存樣板定義，不保存 instance。
    Friend NotInheritable Class DRAVOLIOFloatRegistry

        ''' <summary>
        ''' Guards _descriptors; every read and write of the dictionary takes this lock.
        ''' </summary>
        Private ReadOnly _syncRoot As New Object()
        ''' <summary>
        ''' With the Ordinal comparer keys are case-sensitive, and NormalizeKey only trims, so
        ''' "Toast" and "toast" are separate entries.
        ''' </summary>
        Private ReadOnly _descriptors As Dictionary(Of String, DRAVOLIOFloatDescriptor) =
            New Dictionary(Of String, DRAVOLIOFloatDescriptor)(StringComparer.Ordinal)

        ''' <summary>
        ''' Gets the number of registered Float descriptors.
        ''' </summary>
        Friend ReadOnly Property Count As Integer
            Get
                SyncLock _syncRoot
                    Return _descriptors.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Registers a defensive copy of a Float descriptor by its exact registry key.
        ''' </summary>
        Friend Sub Register(ByVal descriptor As DRAVOLIOFloatDescriptor)
            If descriptor Is Nothing Then Throw New ArgumentNullException(NameOf(descriptor))

            ' Validation and key normalization run outside the lock because they touch only the
            ' argument.
            ValidateDescriptorForRegistration(descriptor)
            Dim Key As String = NormalizeKey(descriptor.Key)

            SyncLock _syncRoot
                ' Duplicates are detected after trimming, so " Toast" collides with "Toast".
                If _descriptors.ContainsKey(Key) Then Throw New InvalidOperationException("A Float descriptor with key '" & Key & "' is already registered.")

                ' The Key and DefaultPresentation assignments below act on the Clone() result, not
                ' on the argument.
                Dim StoredDescriptor As DRAVOLIOFloatDescriptor = descriptor.Clone()
                StoredDescriptor.Key = Key
                ' A null DefaultPresentation passes validation and is replaced by a default
                ' DRAVOLIOFloatPresentation here.
                If StoredDescriptor.DefaultPresentation Is Nothing Then StoredDescriptor.DefaultPresentation = New DRAVOLIOFloatPresentation()
                _descriptors.Add(Key, StoredDescriptor)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Determines whether a descriptor is registered for the normalized Float key.
        ''' </summary>
        Friend Function Contains(ByVal floatKey As String) As Boolean
            Dim Key As String = NormalizeKey(floatKey)
            ' A blank key returns False, whereas Find and Unregister throw for it.
            If Key.Length = 0 Then Return False

            SyncLock _syncRoot
                Return _descriptors.ContainsKey(Key)
            End SyncLock
        End Function

        ''' <summary>
        ''' Finds a defensive descriptor copy by its exact registry key.
        ''' </summary>
        Friend Function Find(ByVal floatKey As String) As DRAVOLIOFloatDescriptor
            Dim Key As String = NormalizeKey(floatKey)
            If Key.Length = 0 Then Throw New ArgumentException("Float key is required.", NameOf(floatKey))

            SyncLock _syncRoot
                Dim Descriptor As DRAVOLIOFloatDescriptor = Nothing
                If Not _descriptors.TryGetValue(Key, Descriptor) Then Throw New KeyNotFoundException("No Float descriptor is registered with key '" & Key & "'.")
                ' Find and TryFind both hand out Clone() results, never the dictionary value
                ' itself.
                Return Descriptor.Clone()
            End SyncLock
        End Function

        ''' <summary>
        ''' Attempts to find a defensive descriptor copy by its exact registry key.
        ''' </summary>
        Friend Function TryFind(ByVal floatKey As String, ByRef descriptor As DRAVOLIOFloatDescriptor) As Boolean
            ' Set first, so every False path leaves descriptor as Nothing.
            descriptor = Nothing
            Dim Key As String = NormalizeKey(floatKey)
            If Key.Length = 0 Then Return False

            SyncLock _syncRoot
                Dim StoredDescriptor As DRAVOLIOFloatDescriptor = Nothing
                If Not _descriptors.TryGetValue(Key, StoredDescriptor) Then Return False
                descriptor = StoredDescriptor.Clone()
                Return True
            End SyncLock
        End Function

        ''' <summary>
        ''' Gets registered descriptor keys in ordinal sorted order.
        ''' </summary>
        Friend Function GetRegisteredKeys() As IReadOnlyList(Of String)
            SyncLock _syncRoot
                ' The snapshot is taken under the lock, so later Register or Unregister calls do
                ' not change the returned list.
                Dim Keys As New List(Of String)(_descriptors.Keys)
                Keys.Sort(StringComparer.Ordinal)
                Return Keys.AsReadOnly()
            End SyncLock
        End Function

        ''' <summary>
        ''' Removes a registered descriptor by its exact registry key.
        ''' </summary>
        Friend Sub Unregister(ByVal floatKey As String)
            Dim Key As String = NormalizeKey(floatKey)
            If Key.Length = 0 Then Throw New ArgumentException("Float key is required.", NameOf(floatKey))

            SyncLock _syncRoot
                ' Removing an unknown key throws instead of being ignored.
                If Not _descriptors.Remove(Key) Then Throw New KeyNotFoundException("No Float descriptor is registered with key '" & Key & "'.")
            End SyncLock
        End Sub

        ''' <summary>
        ''' Removes all registered Float descriptors.
        ''' </summary>
        Friend Sub Clear()
            SyncLock _syncRoot
                _descriptors.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Normalizes a descriptor registry key.
        ''' </summary>
        Friend Shared Function NormalizeKey(ByVal floatKey As String) As String
            ' Null becomes empty and only surrounding white space is removed, keeping case, e.g. "
            ' Toast " gives "Toast".
            If floatKey Is Nothing Then Return String.Empty
            Return floatKey.Trim()
        End Function

        ''' <summary>
        ''' Validates a descriptor registry key.
        ''' </summary>
        Friend Shared Sub ValidateKey(ByVal floatKey As String, ByVal argumentName As String)
            If NormalizeKey(floatKey).Length = 0 Then Throw New ArgumentException("Float key is required.", argumentName)
        End Sub

        Private Shared Sub ValidateDescriptorForRegistration(ByVal descriptor As DRAVOLIOFloatDescriptor)
            ValidateKey(descriptor.Key, "Key")

            ' Presentation checks are skipped when DefaultPresentation is null. The bounds match
            ' the policy engine's checks on resolved presentations.
            If descriptor.DefaultPresentation Is Nothing Then Return
            If descriptor.DefaultPresentation.DurationMs < 0 Then Throw New ArgumentOutOfRangeException("DurationMs", "Presentation duration cannot be negative.")
            If descriptor.DefaultPresentation.DimOpacity < 0.0F OrElse descriptor.DefaultPresentation.DimOpacity > 1.0F Then
                Throw New ArgumentOutOfRangeException("DimOpacity", "Dim opacity must be between 0 and 1.")
            End If
        End Sub
    End Class
End Namespace
