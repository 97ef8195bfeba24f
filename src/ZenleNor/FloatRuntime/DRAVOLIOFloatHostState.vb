Imports System.Globalization
Imports SkiaSharp

Namespace ZenleNor.FloatRuntime
    ''' <summary>
    ''' Mutable state owned by DRAVOLIOFloatHost.
    ''' 
    ''' This class is intentionally mutable and host-owned. It stores the ordered
    ''' live record collection, the current host-owned bounds cache keyed by exact
    ''' identity, and the currently available full-screen bounds.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatHostState
        Private ReadOnly _records As New List(Of DRAVOLIOFloatLifecycleRecord)()
        Private ReadOnly _boundsByIdentity As New Dictionary(Of String, SKRect)(StringComparer.Ordinal)
        Private _AvailableBoundsPx As SKRect = SKRect.Empty

        ''' <summary>
        ''' Gets or sets the currently available full-screen bounds.
        ''' </summary>
        Friend Property AvailableBoundsPx As SKRect
            Get
                Return _AvailableBoundsPx
            End Get
            Set(value As SKRect)
                _AvailableBoundsPx = value
            End Set
        End Property

        ''' <summary>
        ''' Gets ordered host-owned lifecycle records.
        ''' </summary>
        Friend ReadOnly Property Records As IReadOnlyList(Of DRAVOLIOFloatLifecycleRecord)
            Get
                ' The wrapper reflects later adds and removes. It is not a snapshot.
                Return _records.AsReadOnly()
            End Get
        End Property

        ''' <summary>
        ''' Gets the live Float count.
        ''' </summary>
        Friend ReadOnly Property Count As Integer
            Get
                Return _records.Count
            End Get
        End Property

        ''' <summary>
        ''' Adds one host-owned record with already resolved host-owned bounds.
        ''' </summary>
        Friend Sub AddRecord(ByVal record As DRAVOLIOFloatLifecycleRecord, ByVal boundsPx As SKRect)
            If record Is Nothing Then Throw New ArgumentNullException(NameOf(record))
            ' Contains scans the list, so adding costs O(n) in the live count.
            If Contains(record.Handle) Then Throw New InvalidOperationException("The Float handle is already hosted.")

            _records.Add(record)
            _boundsByIdentity(GetIdentityKey(record.Handle)) = boundsPx
        End Sub

        ''' <summary>
        ''' Removes the exact live Float matching id and generation.
        ''' </summary>
        Friend Function RemoveRecord(ByVal handle As DRAVOLIOFloatHandle) As Boolean
            If handle Is Nothing Then Return False

            Dim removed As Boolean = False
            ' AddRecord rejects duplicate handles, so at most one record matches and the loop
            ' stops at the first hit.
            For i As Integer = _records.Count - 1 To 0 Step -1
                If IsSameHandle(_records(i).Handle, handle) Then
                    _records.RemoveAt(i)
                    removed = True
                    Exit For
                End If
            Next

            ' The bounds entry is removed even when no record matched, so no bounds outlive their
            ' record. The return value reflects only the record list.
            _boundsByIdentity.Remove(GetIdentityKey(handle))
            Return removed
        End Function

        ''' <summary>
        ''' Returns whether the exact live handle is hosted.
        ''' </summary>
        Friend Function Contains(ByVal handle As DRAVOLIOFloatHandle) As Boolean
            If handle Is Nothing Then Return False

            For Each candidate In _records
                If IsSameHandle(candidate.Handle, handle) Then Return True
            Next

            Return False
        End Function

        ''' <summary>
        ''' Attempts to read host-owned bounds keyed by exact identity.
        ''' </summary>
        Friend Function TryGetBoundsPx(ByVal handle As DRAVOLIOFloatHandle, ByRef boundsPx As SKRect) As Boolean
            ' The out value is Empty whenever this returns False.
            boundsPx = SKRect.Empty
            If handle Is Nothing Then Return False
            Return _boundsByIdentity.TryGetValue(GetIdentityKey(handle), boundsPx)
        End Function

        ''' <summary>
        ''' Attempts to set host-owned bounds keyed by exact identity.
        ''' </summary>
        Friend Function TrySetBoundsPx(ByVal handle As DRAVOLIOFloatHandle, ByVal boundsPx As SKRect) As Boolean
            If handle Is Nothing Then Return False

            Dim key As String = GetIdentityKey(handle)
            ' Only handles that already have an entry can be updated. This never creates bounds
            ' for a handle that is not hosted.
            If Not _boundsByIdentity.ContainsKey(key) Then Return False

            _boundsByIdentity(key) = boundsPx
            Return True
        End Function

        Friend Sub Clear()
            _records.Clear()
            _boundsByIdentity.Clear()
        End Sub

        Private Shared Function IsSameHandle(ByVal left As DRAVOLIOFloatHandle, ByVal right As DRAVOLIOFloatHandle) As Boolean
            Return left IsNot Nothing AndAlso
                   right IsNot Nothing AndAlso
                   left.Id = right.Id AndAlso
                   left.Generation = right.Generation
        End Function

        Private Shared Function GetIdentityKey(ByVal handle As DRAVOLIOFloatHandle) As String
            If handle Is Nothing Then Return String.Empty
            ' The key holds both Id and Generation, matching IsSameHandle, so a reused Id with a
            ' new Generation gets its own entry. For example, Id 7, Generation 2 gives "7:2".
            ' Invariant culture keeps keys independent of the thread culture.
            Return handle.Id.ToString(CultureInfo.InvariantCulture) & ":" & handle.Generation.ToString(CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
