' Holds the outcome of the visual folder hygiene check: a status, read-only lists of canonical and
' retired folder roots, and a note. The constructor normalizes every input once, so the lookup
' methods and IsClean compare stored values directly. IsClean combines the status with exact
' lookups of specific roots through ContainsCanonicalRoot and ContainsRetiredRoot.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOVisualFolderHygieneReport

        ''' <summary>
        ''' Stored trimmed, without blanks or duplicates, in first-seen order.
        ''' </summary>
        Private ReadOnly _canonicalRoots As IReadOnlyList(Of String)
        Private ReadOnly _retiredRoots As IReadOnlyList(Of String)

        Friend Sub New(status As DRAVOLIOVisualFolderHygieneStatus,
                       canonicalRoots As IEnumerable(Of String),
                       retiredRoots As IEnumerable(Of String),
                       notes As String)
            Me.Status = status
            ' Nothing yields an empty list, so the lookups return False instead of throwing.
            _canonicalRoots = New ReadOnlyCollection(Of String)(NormalizeList(canonicalRoots))
            _retiredRoots = New ReadOnlyCollection(Of String)(NormalizeList(retiredRoots))
            ' Notes becomes the trimmed text, or an empty string for Nothing; unlike the
            ' governance manifest's Normalize, there is no fallback.
            Me.Notes = Normalize(notes)
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOVisualFolderHygieneStatus

        Friend ReadOnly Property CanonicalRoots As IReadOnlyList(Of String)
            Get
                Return _canonicalRoots
            End Get
        End Property

        Friend ReadOnly Property RetiredRoots As IReadOnlyList(Of String)
            Get
                Return _retiredRoots
            End Get
        End Property

        Friend ReadOnly Property Notes As String

        Friend ReadOnly Property IsClean As Boolean
            Get
                ' A Clean status is not enough. Six canonical and three retired roots must be
                ' present as exact ordinal paths with forward slashes, so
                ' "DRAVOLIOSystem\Visual\Shadow" would not match. Other listed roots are optional
                ' for this check.
                Return Status = DRAVOLIOVisualFolderHygieneStatus.Clean AndAlso
                       ContainsCanonicalRoot("DRAVOLIOSystem/Visual/ComponentChrome/Contracts") AndAlso
                       ContainsCanonicalRoot("DRAVOLIOSystem/Visual/ComponentChrome/Policy") AndAlso
                       ContainsCanonicalRoot("DRAVOLIOSystem/Visual/ComponentChrome/Painting") AndAlso
                       ContainsCanonicalRoot("DRAVOLIOSystem/Visual/Surface/Material") AndAlso
                       ContainsCanonicalRoot("DRAVOLIOSystem/Visual/Surface/Runtime") AndAlso
                       ContainsCanonicalRoot("DRAVOLIOSystem/Interaction/VisualFeedback") AndAlso
                       ContainsRetiredRoot("DRAVOLIOSystem/Visual/ComponentChrome/Action") AndAlso
                       ContainsRetiredRoot("DRAVOLIOSystem/Visual/ComponentChrome/Input") AndAlso
                       ContainsRetiredRoot("DRAVOLIOSystem/Visual/ComponentChrome/Chip")
            End Get
        End Property

        ''' <summary>
        ''' Callers can query any path. The query is trimmed but not slash-converted or case-folded,
        ''' so " DRAVOLIOSystem/Visual/Shadow " matches but "dravoliosystem/visual/shadow" does not.
        ''' </summary>
        Friend Function ContainsCanonicalRoot(value As String) As Boolean
            Return Contains(CanonicalRoots, value)
        End Function

        Friend Function ContainsRetiredRoot(value As String) As Boolean
            Return Contains(RetiredRoots, value)
        End Function

        ''' <summary>
        ''' A blank query returns False before scanning, which matches NormalizeList never storing
        ''' blanks.
        ''' </summary>
        Private Shared Function Contains(values As IReadOnlyList(Of String), value As String) As Boolean
            Dim candidate As String = Normalize(value)
            If candidate.Length = 0 Then Return False

            For Each item As String In values
                If String.Equals(item, candidate, StringComparison.Ordinal) Then Return True
            Next

            Return False
        End Function

        ''' <summary>
        ''' Duplicates are judged after trimming, so "A" and " A " collapse into one entry.
        ''' List.Contains compares ordinally, so entries that differ only in case are both kept.
        ''' </summary>
        Private Shared Function NormalizeList(values As IEnumerable(Of String)) As List(Of String)
            Dim result As New List(Of String)()
            If values Is Nothing Then Return result

            For Each item As String In values
                Dim candidate As String = Normalize(item)
                If candidate.Length = 0 Then Continue For
                If Not result.Contains(candidate) Then result.Add(candidate)
            Next

            Return result
        End Function

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class
End Namespace
