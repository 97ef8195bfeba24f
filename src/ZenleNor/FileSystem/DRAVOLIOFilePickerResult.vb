' Holds the outcome of a file picker: whether it was accepted, a primary path and the full list of
' chosen paths. Every path passes through the same normalization, which trims it, drops blanks and
' removes case-insensitive duplicates while keeping the first spelling. The factories turn input
' that is empty after normalization into the cancelled result. This means a result built by them
' is never accepted with an empty list.
Imports System.Collections.Generic
Imports System.Linq

Namespace ZenleNor.FileSystem
Public NotInheritable Class DRAVOLIOFilePickerResult
    Private ReadOnly _selectedPaths As IReadOnlyList(Of String)

    Public ReadOnly Property Accepted As Boolean
    Public ReadOnly Property SelectedPath As String
    Public ReadOnly Property SelectedPaths As IReadOnlyList(Of String)
        Get
            Return _selectedPaths
        End Get
    End Property

    ''' <summary>
    ''' Produces the same state as Cancelled: not accepted, an empty primary path and an empty list.
    ''' </summary>
    Friend Sub New()
        Me.New(False, String.Empty, New String() {})
    End Sub

    Friend Sub New(accepted As Boolean, selectedPath As String, selectedPaths As IEnumerable(Of String))
        Me.Accepted = accepted
        Me.SelectedPath = NormalizePath(selectedPath)
        Me._selectedPaths = NormalizePaths(selectedPaths)
    End Sub

    Public ReadOnly Property HasSelection As Boolean
        Get
            ' The answer depends on the normalized list, not on Accepted. Because NormalizePaths
            ' already drops blanks, this amounts to the list having at least one entry.
            Return _selectedPaths IsNot Nothing AndAlso _selectedPaths.Any(Function(path) Not String.IsNullOrWhiteSpace(path))
        End Get
    End Property

    Public Shared Function Cancelled() As DRAVOLIOFilePickerResult
        Return New DRAVOLIOFilePickerResult(False, String.Empty, New String() {})
    End Function

    Public Shared Function FromPath(path As String) As DRAVOLIOFilePickerResult
        Dim normalizedPath As String = DRAVOLIOFilePickerResult.NormalizePath(path)
        If String.IsNullOrWhiteSpace(normalizedPath) Then
            Return Cancelled()
        End If

        ' For example, " C:\a.txt " becomes "C:\a.txt" and is used both as the primary path and as
        ' the only list item.
        Return New DRAVOLIOFilePickerResult(True, normalizedPath, New String() {normalizedPath})
    End Function

    Public Shared Function FromPaths(paths As IEnumerable(Of String)) As DRAVOLIOFilePickerResult
        Dim normalizedPaths As IReadOnlyList(Of String) = DRAVOLIOFilePickerResult.NormalizePaths(paths)
        If normalizedPaths.Count = 0 Then
            Return Cancelled()
        End If

        ' The primary path is the first surviving entry in input order, after blanks and
        ' duplicates are removed.
        Return New DRAVOLIOFilePickerResult(True, normalizedPaths(0), normalizedPaths)
    End Function

    Private Shared Function NormalizePaths(paths As IEnumerable(Of String)) As IReadOnlyList(Of String)
        If paths Is Nothing Then
            Return New String() {}
        End If

        Dim normalizedPaths As New List(Of String)()
        ' OrdinalIgnoreCase makes "C:\A.txt" and "c:\a.txt" count as one path, and only the first
        ' spelling seen is kept.
        Dim seenPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each path As String In paths
            Dim normalizedPath As String = DRAVOLIOFilePickerResult.NormalizePath(path)
            If String.IsNullOrWhiteSpace(normalizedPath) Then
                Continue For
            End If

            If seenPaths.Add(normalizedPath) Then
                normalizedPaths.Add(normalizedPath)
            End If
        Next

        Return normalizedPaths.ToArray()
    End Function

    Private Shared Function NormalizePath(path As String) As String
        If String.IsNullOrWhiteSpace(path) Then
            Return String.Empty
        End If

        ' Trimming is the only change made. Separators, casing and relative segments are left as
        ' given.
        Return path.Trim()
    End Function
End Class
End Namespace
