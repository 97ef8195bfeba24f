Imports System
Imports System.Collections.Generic
Imports System.Linq

Namespace JalriRex.FloatRuntime
    ''' <summary>
    ''' Stores Float descriptors mapped by their unique keys.
    ''' This class is responsible for registration, key/name-based lookup, and identifier validation.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatRegistry
        ''' <summary>
        ''' Every read and write of _descriptors happens under this lock.
        ''' </summary>
        Private ReadOnly _syncRoot As New Object
        ''' <summary>
        ''' Dictionary of Float descriptors mapped by their unique keys.
        ''' </summary>
        Private ReadOnly _descriptors As New Dictionary(Of String, DRAVOLIOFloatDescriptor)(StringComparer.Ordinal)

        ''' <summary>
        ''' Gets the number of registered Float descriptors.
        ''' </summary>
        Public ReadOnly Property Count As Integer
            Get
                SyncLock _syncRoot
                    Return _descriptors.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Registers a Float descriptor.
        ''' The descriptor is stored by its key(Floatkey).
        ''' </summary>
        ''' <param name="descriptor">DRAVOLIOFloatDescriptor object to register.</param>
        Public Sub Register(descriptor As DRAVOLIOFloatDescriptor)
            If descriptor Is Nothing Then
                Throw New ArgumentNullException(NameOf(descriptor))
            End If

            ' Validation runs before the lock, so an invalid descriptor throws without touching
            ' the dictionary.
            ValidateDescriptorForRegistration(descriptor)

            ' Keys are stored trimmed, so " Menu " is registered as "Menu". A later registration
            ' of "Menu" is then a duplicate.
            Dim floatKey = NormalizeKey(descriptor.Key)

            SyncLock _syncRoot
                ' The duplicate check and the Add share one lock, so two concurrent registrations
                ' of the same key cannot both succeed.
                If _descriptors.ContainsKey(floatKey) Then
                    Throw New InvalidOperationException(
                    "A Float descriptor with key '" & floatKey & "' is already registered.")
                End If
                ' The clone is what gets stored, not the caller's instance. Its key is overwritten
                ' with the trimmed form.
                Dim clonedDescriptor As DRAVOLIOFloatDescriptor = descriptor.Clone()
                clonedDescriptor.Key = floatKey

                ' A missing default presentation is replaced with a new DRAVOLIOFloatPresentation
                ' before storing.
                If clonedDescriptor.DefaultPresentation Is Nothing Then
                    clonedDescriptor.DefaultPresentation = New DRAVOLIOFloatPresentation()
                End If

                _descriptors.Add(floatKey, clonedDescriptor)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Checks if a Float descriptor is registered with the specified key.
        ''' </summary>
        ''' <param name="floatKey">Key to search for.</param>
        Public Function Contains(floatKey As String) As Boolean
            ' A blank key returns False here. TryFind also returns False, while Find and
            ' Unregister throw ArgumentException.
            Dim normalized = NormalizeKey(floatKey)
            If normalized.Length = 0 Then
                Return False
            End If

            SyncLock _syncRoot
                Return _descriptors.ContainsKey(normalized)
            End SyncLock
        End Function

        ''' <summary>
        ''' Finds a Float descriptor by its key.
        ''' </summary>
        ''' <param name="floatKey">Key to search for.</param>
        Public Function Find(floatKey As String) As DRAVOLIOFloatDescriptor
            Dim normalized = NormalizeKey(floatKey)
            If normalized.Length = 0 Then
                Throw New ArgumentException("Float key is required.", NameOf(floatKey))
            End If

            SyncLock _syncRoot
                Dim descriptor As DRAVOLIOFloatDescriptor = Nothing
                If Not _descriptors.TryGetValue(normalized, descriptor) Then
                    Throw New KeyNotFoundException(
                    "No Float descriptor is registered with key '" & normalized & "'.")
                End If

                ' Callers receive a clone of the stored descriptor, not the stored instance.
                Return descriptor.Clone()
            End SyncLock
        End Function

        ''' <summary>
        ''' Tries to find a Float descriptor by its key.
        ''' </summary>
        ''' <param name="floatKey">Key to search for.</param>
        ''' <param name="descriptor">Output parameter used to return the found descriptor. It is set to Nothing if not found.</param>
        ''' <returns>False and descriptor=Nothing if not registered; True otherwise.</returns>
        Public Function TryFind(floatKey As String,
                         ByRef descriptor As DRAVOLIOFloatDescriptor) As Boolean

            descriptor = Nothing

            Dim normalized = NormalizeKey(floatKey)
            If normalized.Length = 0 Then
                Return False
            End If

            SyncLock _syncRoot
                Dim current As DRAVOLIOFloatDescriptor = Nothing
                If Not _descriptors.TryGetValue(normalized, current) Then
                    Return False
                End If

                descriptor = current.Clone()
                Return True
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns a list of all registered Float keys, sorted in ascending order.
        ''' </summary>
        ''' <returns>A list of all registered Float keys, sorted in ascending order.</returns>
        Public Function GetRegisteredKeys() As IReadOnlyList(Of String)
            SyncLock _syncRoot
                ' The keys are copied under the lock so the returned list does not follow later
                ' registrations.
                Dim keys As New List(Of String)(_descriptors.Keys)
                ' Ordinal sorting orders by character code, so "B" (66) comes before "a" (97).
                keys.Sort(StringComparer.Ordinal)
                Return keys.AsReadOnly()
            End SyncLock
        End Function

        ''' <summary>
        ''' Unregisters a Float descriptor by its key.
        ''' </summary>
        ''' <param name="floatKey">Key to unregister.</param>
        Public Sub Unregister(floatKey As String)
            Dim normalized = NormalizeKey(floatKey)
            If normalized.Length = 0 Then
                Throw New ArgumentException("Float key is required.", NameOf(floatKey))
            End If

            SyncLock _syncRoot
                ' Removing a key that is not registered throws KeyNotFoundException rather than
                ' being ignored.
                If Not _descriptors.Remove(normalized) Then
                    Throw New KeyNotFoundException(
                    "No Float descriptor is registered with key '" & normalized & "'.")
                End If
            End SyncLock
        End Sub
        ''' <summary>
        ''' Clears all registered Float descriptors.
        ''' Mainly used for testing and other purposes.
        ''' </summary>
        Public Sub Clear()
            SyncLock _syncRoot
                _descriptors.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' text.trim(); return Empty if null.
        ''' </summary>
        ''' <param name="floatKey">Key to normalize.</param>
        Public Shared Function NormalizeKey(floatKey As String) As String
            ' Trimming only removes leading and trailing whitespace. Case is left unchanged.
            If floatKey Is Nothing Then
                Return String.Empty
            End If

            Return floatKey.Trim()
        End Function

        ''' <summary>
        ''' Validates the provided Float key.
        ''' Throws an ArgumentException if the key is null, empty or whitespace.
        ''' </summary>
        ''' <param name="floatKey">Key to validate.</param>
        ''' <param name="argumentName">Argument name reported in the exception.</param>
        Public Shared Sub ValidateKey(floatKey As String, argumentName As String)
            If NormalizeKey(floatKey).Length = 0 Then
                Throw New ArgumentException("Float key is required.", argumentName)
            End If

        End Sub

        ''' <summary>
        ''' Provides basic validation logic before registering a descriptor.
        ''' </summary>
        ''' <param name="descriptor">Descriptor to validate.</param>
        Private Shared Sub ValidateDescriptorForRegistration(descriptor As DRAVOLIOFloatDescriptor)
            ' The exception names the Key property. A missing DefaultPresentation is skipped here
            ' because Register supplies a default one.
            ValidateKey(descriptor.Key, NameOf(DRAVOLIOFloatDescriptor.Key))

            If descriptor.DefaultPresentation IsNot Nothing Then
                ' These are the same duration and opacity ranges that the policy engine enforces
                ' on resolved presentations.
                If descriptor.DefaultPresentation.DurationMs < 0 Then
                    Throw New ArgumentOutOfRangeException(
                    NameOf(DRAVOLIOFloatPresentation.DurationMs),
                    "Presentation duration cannot be negative.")
                End If

                If descriptor.DefaultPresentation.DimOpacity < 0.0F OrElse
                   descriptor.DefaultPresentation.DimOpacity > 1.0F Then
                    Throw New ArgumentOutOfRangeException(
                    NameOf(DRAVOLIOFloatPresentation.DimOpacity),
                    "Dim opacity must be between 0 and 1.")
                End If
            End If
        End Sub
    End Class

End Namespace
