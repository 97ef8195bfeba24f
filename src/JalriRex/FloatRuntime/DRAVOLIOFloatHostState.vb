' Stores the hosted float records in a list and their pixel bounds in a dictionary keyed by a
' string built from the handle's Id and Generation. A handle is identified by both numbers, so the
' same Id with a new Generation is a different float. Only AddRecord creates a bounds entry;
' TrySetBoundsPx only overwrites existing ones. RemoveRecord and Clear drop records and bounds
' together.
Imports SkiaSharp
Imports System.Globalization

Namespace JalriRex.FloatRuntime
Friend NotInheritable Class DRAVOLIOFloatHostState

    Private ReadOnly _records As New List(Of DRAVOLIOFloatLifecycleRecord)()
    Private ReadOnly _boundsByIdentity As New Dictionary(Of String, SKRect)(StringComparer.Ordinal)

    Public Property AvailableBoundsPx As SKRect = SKRect.Empty

    Public ReadOnly Property Records As IReadOnlyList(Of DRAVOLIOFloatLifecycleRecord)
        Get
            ' This is a read-only wrapper over the live list, so it reflects later adds and
            ' removes.
            Return _records.AsReadOnly()
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return _records.Count
        End Get
    End Property

    Public Sub AddRecord(record As DRAVOLIOFloatLifecycleRecord, boundsPx As SKRect)

        If record Is Nothing Then
            Throw New ArgumentNullException(NameOf(record))
        End If

        ' A handle matching a hosted record on both Id and Generation is rejected, which keeps one
        ' bounds entry per record.
        If Me.Contains(record.Handle) Then
            Throw New InvalidOperationException("The Float handle is already hosted.")
        End If

        _records.Add(record)
        _boundsByIdentity(GetIdentityKey(record.Handle)) = boundsPx

    End Sub

    Public Function RemoveRecord(handle As DRAVOLIOFloatHandle) As Boolean

        If handle Is Nothing Then
            Return False
        End If

        Dim removed As Boolean
        ' The scan runs from the end and stops at the first match. The bounds entry is removed
        ' even when no record matched.
        For i = _records.Count - 1 To 0 Step -1
            If Not IsSameHandle(_records(i).Handle, handle) Then Continue For

            _records.RemoveAt(i)
            removed = True
            Exit For
        Next

        _boundsByIdentity.Remove(GetIdentityKey(handle))
        Return removed

    End Function

    Public Function Contains(handle As DRAVOLIOFloatHandle) As Boolean

        If handle Is Nothing Then
            Return False
        End If

        For Each record In _records
            If Not IsSameHandle(record.Handle, handle) Then Continue For
            Return True
        Next

        Return False

    End Function

    Public Function TryGetBoundsPx(handle As DRAVOLIOFloatHandle, ByRef boundsPx As SKRect) As Boolean

        boundsPx = SKRect.Empty
        If handle Is Nothing Then
            Return False
        End If

        Return _boundsByIdentity.TryGetValue(GetIdentityKey(handle), boundsPx)

    End Function

    Public Function TrySetBoundsPx(handle As DRAVOLIOFloatHandle, boundsPx As SKRect) As Boolean

        If handle Is Nothing Then
            Return False
        End If

        Dim key = GetIdentityKey(handle)
        ' Unknown handles are refused rather than added, so bounds never exist without a record
        ' added through AddRecord.
        If Not _boundsByIdentity.ContainsKey(key) Then
            Return False
        End If

        _boundsByIdentity(key) = boundsPx
        Return True

    End Function

    Public Sub Clear()

        _records.Clear()
        _boundsByIdentity.Clear()

    End Sub

    Private Shared Function IsSameHandle(left As DRAVOLIOFloatHandle, right As DRAVOLIOFloatHandle) As Boolean

        If left Is Nothing OrElse right Is Nothing Then
            Return False
        End If

        Return left.Id = right.Id AndAlso left.Generation = right.Generation

    End Function

    Private Shared Function GetIdentityKey(handle As DRAVOLIOFloatHandle) As String

        If handle Is Nothing Then
            Return String.Empty
        End If

        ' For example, Id 12 and Generation 3 give the key "12:3". Invariant culture keeps the
        ' digits free of culture-specific formatting.
        Return handle.Id.ToString(CultureInfo.InvariantCulture) & ":" &
               handle.Generation.ToString(CultureInfo.InvariantCulture)

    End Function

End Class
End Namespace
