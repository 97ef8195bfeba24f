' Keeps the advanced search-box lists: de-duplicated suggestions, a bounded most-recent-first list
' of recent searches, and filter tokens. From these it builds the combined search text and the
' popup items. Values are trimmed with Normalize and compared case-insensitively with ordinal
' rules, and blank values are ignored. Popup items take matching suggestions first, then recent
' searches, up to a clamped limit. The readiness manifest class in the same file turns six route
' flags into one status, checked in a fixed order so the first failure wins; the state's own three
' route flags are constant True.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq

Namespace ZenleNor.SearchBoxSystem
''' <summary>
''' Advanced SearchBox state.
''' Stores Suggestion/RecentSearch/Filter readiness records and derives
''' safe effective search text / popup items without owning a second search path.
''' </summary>
Friend NotInheritable Class DRAVOLIOSearchBoxAdvancedState

    Private ReadOnly _suggestions As List(Of String) = New List(Of String)()
    Private ReadOnly _recentSearches As List(Of String) = New List(Of String)()
    Private ReadOnly _filters As List(Of DRAVOLIOSearchBoxAdvancedFilterToken) = New List(Of DRAVOLIOSearchBoxAdvancedFilterToken)()

    ''' <summary>
    ''' Default cap of 8 recent searches. The setter keeps it within 0 to 50.
    ''' </summary>
    Private _maxRecentSearches As Integer = 8

    Friend Property MaxRecentSearches As Integer
        Get
            Return _maxRecentSearches
        End Get
        Set(value As Integer)
            ' Values are clamped, so 75 becomes 50 and -3 becomes 0. Trimming right away means
            ' lowering the cap drops the oldest entries at once.
            _maxRecentSearches = Math.Max(0, Math.Min(50, value))
            TrimRecentSearches()
        End Set
    End Property

    Friend ReadOnly Property SuggestionCount As Integer
        Get
            Return _suggestions.Count
        End Get
    End Property

    Friend ReadOnly Property RecentSearchCount As Integer
        Get
            Return _recentSearches.Count
        End Get
    End Property

    Friend ReadOnly Property FilterTokenCount As Integer
        Get
            Return _filters.Count
        End Get
    End Property

    Friend ReadOnly Property HasSuggestionRoute As Boolean
        Get
            ' These constant True flags feed CreateReadinessManifest, so suggestion, recent-search
            ' and filter routes never cause a Missing status from there.
            Return True
        End Get
    End Property

    Friend ReadOnly Property HasRecentSearchRoute As Boolean
        Get
            Return True
        End Get
    End Property

    Friend ReadOnly Property HasFilterRoute As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Function SetSuggestions(values As IEnumerable(Of String)) As Boolean
        ' The list is cleared even when values is Nothing, and the method returns True whether or
        ' not anything was added. Case-insensitive duplicates in the input keep the first
        ' spelling.
        _suggestions.Clear()
        If values IsNot Nothing Then
            For Each itemValue As String In values
                AddUnique(_suggestions, itemValue)
            Next
        End If
        Return True
    End Function

    Friend Function AddSuggestion(value As String) As Boolean
        ' Returns False for blank text or a case-insensitive duplicate, such as "Apple" after
        ' "apple".
        Return AddUnique(_suggestions, value)
    End Function

    Friend Function ClearSuggestions() As Boolean
        ' Returns False when the list is already empty, so the result tells whether anything
        ' changed. The other Clear methods follow the same rule.
        If _suggestions.Count = 0 Then Return False
        _suggestions.Clear()
        Return True
    End Function

    Friend Function AddRecentSearch(value As String) As Boolean
        Dim normalizedValue As String = Normalize(value)
        ' Blank text is refused, and a cap of 0 turns off recording entirely.
        If normalizedValue.Length = 0 OrElse _maxRecentSearches <= 0 Then
            Return False
        End If

        ' Removing any case-insensitive match before inserting at the front moves a repeated
        ' search to the top with its latest casing. For example, [b, a] plus "A" gives [A, b].
        RemoveExisting(_recentSearches, normalizedValue)
        _recentSearches.Insert(0, normalizedValue)
        TrimRecentSearches()
        Return True
    End Function

    Friend Function ClearRecentSearches() As Boolean
        If _recentSearches.Count = 0 Then Return False
        _recentSearches.Clear()
        Return True
    End Function

    Friend Function AddColumnFilter(columnKey As String, valueText As String) As Boolean
        Dim token As DRAVOLIOSearchBoxAdvancedFilterToken =
            DRAVOLIOSearchBoxAdvancedFilterToken.CreateColumnContains(columnKey, valueText)

        ' Tokens that fail their own IsValid are refused with False. Duplicates are not checked,
        ' so the same filter can be added twice.
        If Not token.IsValid Then Return False
        _filters.Add(token)
        Return True
    End Function

    Friend Function AddFilterExpression(expressionText As String) As Boolean
        Dim token As DRAVOLIOSearchBoxAdvancedFilterToken =
            DRAVOLIOSearchBoxAdvancedFilterToken.CreateExpression(expressionText)

        If Not token.IsValid Then Return False
        _filters.Add(token)
        Return True
    End Function

    Friend Function ClearFilterTokens() As Boolean
        If _filters.Count = 0 Then Return False
        _filters.Clear()
        Return True
    End Function

    Friend Function BuildEffectiveSearchText(baseText As String) As String
        Dim parts As New List(Of String)()
        Dim normalizedBase As String = Normalize(baseText)

        If normalizedBase.Length > 0 Then
            parts.Add(normalizedBase)
        End If

        ' Token expressions follow the base text in the order the tokens were added, joined by
        ' single spaces.
        For Each token As DRAVOLIOSearchBoxAdvancedFilterToken In _filters
            ' Each token is checked again here, so only tokens valid at build time contribute.
            If token IsNot Nothing AndAlso token.IsValid Then
                parts.Add(token.ExpressionText)
            End If
        Next

        ' With blank base text and no valid tokens, the result is an empty string rather than
        ' whitespace.
        If parts.Count = 0 Then Return String.Empty
        Return String.Join(" ", parts.ToArray()).Trim()
    End Function

    Friend Function BuildSuggestionPopupItems(queryText As String,
                                              maxItems As Integer) As ReadOnlyCollection(Of String)

        Dim result As New List(Of String)()
        Dim query As String = Normalize(queryText)
        ' The limit is clamped to 1 through 20, so 0 still allows one item and 100 allows 20. It
        ' caps the total across both sources.
        Dim limit As Integer = Math.Max(1, Math.Min(20, maxItems))

        ' Suggestions go first and take priority. Recent searches fill the remaining slots, and
        ' one that case-insensitively equals an item already listed is skipped.
        AppendMatches(result, _suggestions, query, limit)
        AppendMatches(result, _recentSearches, query, limit)

        Return New ReadOnlyCollection(Of String)(result)
    End Function

    Friend Function CreateReadinessManifest(hasDataGridBindingRoute As Boolean,
                                            hasViewModelBindingTargetRoute As Boolean,
                                            hasNoParallelSearchPath As Boolean) As DRAVOLIOSearchBoxAdvancedReadinessManifest
        Return DRAVOLIOSearchBoxAdvancedReadinessManifest.Create(
            HasSuggestionRoute,
            HasRecentSearchRoute,
            HasFilterRoute,
            hasDataGridBindingRoute,
            hasViewModelBindingTargetRoute,
            hasNoParallelSearchPath)
    End Function

    Private Sub AppendMatches(result As List(Of String),
                              source As List(Of String),
                              query As String,
                              limit As Integer)

        If result Is Nothing OrElse source Is Nothing Then Return

        For Each itemValue As String In source
            ' Checked before each item, so the loop stops as soon as the shared limit is reached.
            If result.Count >= limit Then Return

            Dim normalizedValue As String = Normalize(itemValue)
            If normalizedValue.Length = 0 Then Continue For

            ' An empty query matches every item. Otherwise this is a case-insensitive substring
            ' match, so "pp" matches "Apple".
            If query.Length > 0 AndAlso normalizedValue.IndexOf(query, StringComparison.OrdinalIgnoreCase) < 0 Then
                Continue For
            End If

            If Not ContainsValue(result, normalizedValue) Then
                result.Add(normalizedValue)
            End If
        Next
    End Sub

    Private Shared Function AddUnique(target As List(Of String), value As String) As Boolean
        If target Is Nothing Then Return False
        Dim normalizedValue As String = Normalize(value)
        If normalizedValue.Length = 0 Then Return False
        If ContainsValue(target, normalizedValue) Then Return False
        target.Add(normalizedValue)
        Return True
    End Function

    Private Shared Sub RemoveExisting(target As List(Of String), value As String)
        If target Is Nothing Then Return
        Dim normalizedValue As String = Normalize(value)

        ' Walking backward keeps RemoveAt from shifting indexes that have not been visited yet.
        For index As Integer = target.Count - 1 To 0 Step -1
            If String.Equals(target(index), normalizedValue, StringComparison.OrdinalIgnoreCase) Then
                target.RemoveAt(index)
            End If
        Next
    End Sub

    Private Shared Function ContainsValue(target As List(Of String), value As String) As Boolean
        If target Is Nothing Then Return False
        Dim normalizedValue As String = Normalize(value)
        For Each itemValue As String In target
            If String.Equals(itemValue, normalizedValue, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Private Sub TrimRecentSearches()
        ' Removes from the end, which holds the oldest entries because new ones are inserted at
        ' index 0.
        While _recentSearches.Count > _maxRecentSearches
            _recentSearches.RemoveAt(_recentSearches.Count - 1)
        End While
    End Sub

    Friend Shared Function Normalize(value As String) As String
        ' Null becomes empty, so callers can test Length without a null check.
        If value Is Nothing Then Return String.Empty
        Return value.Trim()
    End Function

End Class
End Namespace

Namespace ZenleNor.SearchBoxSystem
''' <summary>
''' Advanced SearchBox readiness evidence.
''' Marks when future DataGrid/ViewModel layers are allowed to bind into the existing SearchBox route.
''' </summary>
Friend NotInheritable Class DRAVOLIOSearchBoxAdvancedReadinessManifest

    ''' <summary>
    ''' Private, so instances come only from Create and Status always agrees with the stored flags.
    ''' </summary>
    Private Sub New(status As DRAVOLIOSearchBoxAdvancedReadinessStatus,
                    hasSuggestionRoute As Boolean,
                    hasRecentSearchRoute As Boolean,
                    hasFilterRoute As Boolean,
                    hasDataGridBindingRoute As Boolean,
                    hasViewModelBindingTargetRoute As Boolean,
                    hasNoParallelSearchPath As Boolean)
        Me.Status = status
        Me.HasSuggestionRoute = hasSuggestionRoute
        Me.HasRecentSearchRoute = hasRecentSearchRoute
        Me.HasFilterRoute = hasFilterRoute
        Me.HasDataGridBindingRoute = hasDataGridBindingRoute
        Me.HasViewModelBindingTargetRoute = hasViewModelBindingTargetRoute
        Me.HasNoParallelSearchPath = hasNoParallelSearchPath
    End Sub

    Friend ReadOnly Property Status As DRAVOLIOSearchBoxAdvancedReadinessStatus
    Friend ReadOnly Property HasSuggestionRoute As Boolean
    Friend ReadOnly Property HasRecentSearchRoute As Boolean
    Friend ReadOnly Property HasFilterRoute As Boolean
    Friend ReadOnly Property HasDataGridBindingRoute As Boolean
    Friend ReadOnly Property HasViewModelBindingTargetRoute As Boolean
    Friend ReadOnly Property HasNoParallelSearchPath As Boolean

    Friend ReadOnly Property ReadyForAdvancedSearchBox As Boolean
        Get
            ' Only Ready counts. Every other status means one of the checks failed.
            Return Status = DRAVOLIOSearchBoxAdvancedReadinessStatus.Ready
        End Get
    End Property

    Friend Shared Function Create(hasSuggestionRoute As Boolean,
                                   hasRecentSearchRoute As Boolean,
                                   hasFilterRoute As Boolean,
                                   hasDataGridBindingRoute As Boolean,
                                   hasViewModelBindingTargetRoute As Boolean,
                                   hasNoParallelSearchPath As Boolean) As DRAVOLIOSearchBoxAdvancedReadinessManifest

        Dim status As DRAVOLIOSearchBoxAdvancedReadinessStatus =
            DRAVOLIOSearchBoxAdvancedReadinessStatus.Ready

        ' Checks run in a fixed order and only the first failure is reported. If both the DataGrid
        ' and ViewModel flags are False, the status is MissingDataGridRoute.
        If Not hasNoParallelSearchPath Then
            status = DRAVOLIOSearchBoxAdvancedReadinessStatus.ParallelSearchPathDetected
        ElseIf Not hasSuggestionRoute Then
            status = DRAVOLIOSearchBoxAdvancedReadinessStatus.MissingSuggestionRoute
        ElseIf Not hasRecentSearchRoute Then
            status = DRAVOLIOSearchBoxAdvancedReadinessStatus.MissingRecentSearchRoute
        ElseIf Not hasFilterRoute Then
            status = DRAVOLIOSearchBoxAdvancedReadinessStatus.MissingFilterRoute
        ElseIf Not hasDataGridBindingRoute Then
            status = DRAVOLIOSearchBoxAdvancedReadinessStatus.MissingDataGridRoute
        ElseIf Not hasViewModelBindingTargetRoute Then
            status = DRAVOLIOSearchBoxAdvancedReadinessStatus.MissingBindingRoute
        End If

        ' The raw flags are kept alongside Status, so callers can see every missing route, not
        ' just the first.
        Return New DRAVOLIOSearchBoxAdvancedReadinessManifest(
            status,
            hasSuggestionRoute,
            hasRecentSearchRoute,
            hasFilterRoute,
            hasDataGridBindingRoute,
            hasViewModelBindingTargetRoute,
            hasNoParallelSearchPath)
    End Function

End Class
End Namespace
