Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Linq

Namespace ZenleNor.Verification
    ''' <summary>
    ''' Read-only view of coverage rows plus the graph audit report. Every count rescans all rows on
    ''' each access, so Summary scans the list seven times.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationElementCoverageReport
        ''' <summary>
        ''' Holds a ReadOnlyCollection wrapped around a list that only the constructor builds. Rows
        ''' can't be added or removed after construction, but the entry objects themselves are the
        ''' same references the caller supplied.
        ''' </summary>
        Private ReadOnly _entries As IReadOnlyList(Of DRAVOLIORenderVerificationElementCoverageEntry)

#Region "Constructors"
        Friend Sub New(ByVal entries As IEnumerable(Of DRAVOLIORenderVerificationElementCoverageEntry),
                       ByVal graphReport As DRAVOLIORenderVerificationCoverageReport)
            ' Entries are copied into a new list so later changes to the caller's sequence do not
            ' affect the report. Nothing rows are dropped, and a Nothing sequence gives an empty
            ' report.
            Dim normalized As List(Of DRAVOLIORenderVerificationElementCoverageEntry) = New List(Of DRAVOLIORenderVerificationElementCoverageEntry)

            If entries IsNot Nothing Then
                ' The input sequence is enumerated exactly once, here, and its order is kept. A
                ' lazy sequence therefore runs only during construction.
                For Each entry As DRAVOLIORenderVerificationElementCoverageEntry In entries
                    If entry Is Nothing Then
                        Continue For
                    End If

                    normalized.Add(entry)
                Next
            End If

            ' Once wrapped, the list is reachable only through this wrapper. Every count below
            ' reflects exactly the rows that survived the Nothing filter.
            Me._entries = New ReadOnlyCollection(Of DRAVOLIORenderVerificationElementCoverageEntry)(normalized)
            ' Stored as given, so it may be Nothing.
            Me._GraphReport = graphReport
        End Sub
#End Region

#Region "Properties"
        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIORenderVerificationElementCoverageEntry)
            Get
                ' Returns the same wrapper on every call. A caller that casts it to IList and
                ' tries to write gets NotSupportedException from ReadOnlyCollection.
                Return Me._entries
            End Get
        End Property
#End Region

#Region "Properties"
        ''' <summary>
        ''' Assigned only in the constructor, so it keeps whatever the caller passed, including
        ''' Nothing, for the report's lifetime. Callers should test it before use.
        ''' </summary>
        Friend ReadOnly Property GraphReport As DRAVOLIORenderVerificationCoverageReport
#End Region

#Region "Counts"
        Friend ReadOnly Property ComponentCount As Integer
            Get
                ' Counts rows after Nothing rows were dropped. For example, a sequence of five
                ' items with one Nothing gives 4.
                Return Me._entries.Count
            End Get
        End Property
#End Region

#Region "Counts"
        Friend ReadOnly Property MatchedCount As Integer
            Get
                ' Each state count is an exact equality test on a row's State, so any one row adds
                ' to at most one of these state counts.
                Return Me.CountState(DRAVOLIORenderVerificationElementCoverageState.Matched)
            End Get
        End Property
#End Region

#Region "Counts"
        Friend ReadOnly Property VisualReviewCount As Integer
            Get
                Return Me.CountState(DRAVOLIORenderVerificationElementCoverageState.VisualReview)
            End Get
        End Property
#End Region

#Region "Counts"
        Friend ReadOnly Property ChangedCount As Integer
            Get
                Return Me.CountState(DRAVOLIORenderVerificationElementCoverageState.Changed)
            End Get
        End Property
#End Region

#Region "Counts"
        Friend ReadOnly Property InvalidCount As Integer
            Get
                Return Me.CountState(DRAVOLIORenderVerificationElementCoverageState.Invalid)
            End Get
        End Property
#End Region

#Region "Counts"
        Friend ReadOnly Property MissingSnapshotCount As Integer
            Get
                Return Me.CountState(DRAVOLIORenderVerificationElementCoverageState.MissingSnapshot)
            End Get
        End Property
#End Region

#Region "Counts"
        Friend ReadOnly Property ContractProofCount As Integer
            Get
                Return Me.CountState(DRAVOLIORenderVerificationElementCoverageState.ContractProof)
            End Get
        End Property
#End Region

#Region "Counts"
        Friend ReadOnly Property UnclassifiedCount As Integer
            Get
                Return Me.CountState(DRAVOLIORenderVerificationElementCoverageState.Unclassified)
            End Get
        End Property
#End Region

#Region "Counts"
        ''' <summary>
        ''' Equals UnclassifiedCount plus MissingSnapshotCount plus InvalidCount, matching
        ''' IsBlocking.
        ''' </summary>
        Friend ReadOnly Property BlockingCount As Integer
            Get
                ' Counts each row whose IsBlocking is True rather than adding up state counts. The
                ' result therefore follows whatever rule IsBlocking applies.
                Dim count As Integer = 0

                For Each entry As DRAVOLIORenderVerificationElementCoverageEntry In Me._entries
                    If entry IsNot Nothing AndAlso entry.IsBlocking Then
                        count += 1
                    End If
                Next

                Return count
            End Get
        End Property
#End Region

#Region "Properties"
        ''' <summary>
        ''' Invalid rows are not listed, so the listed counts add up to ComponentCount minus
        ''' InvalidCount. For example, 10 descriptors with 2 invalid list only 8.
        ''' </summary>
        Friend ReadOnly Property Summary As String
            Get
                ' Invariant culture keeps the digits free of locale-specific formatting.
                Return Me.ComponentCount.ToString(CultureInfo.InvariantCulture) & " component descriptor(s), " &
                       Me.MatchedCount.ToString(CultureInfo.InvariantCulture) & " matched visual row(s), " &
                       Me.VisualReviewCount.ToString(CultureInfo.InvariantCulture) & " review row(s), " &
                       Me.ChangedCount.ToString(CultureInfo.InvariantCulture) & " changed row(s), " &
                       Me.MissingSnapshotCount.ToString(CultureInfo.InvariantCulture) & " missing snapshot row(s), " &
                       Me.ContractProofCount.ToString(CultureInfo.InvariantCulture) & " contract/system proof row(s), " &
                       Me.UnclassifiedCount.ToString(CultureInfo.InvariantCulture) & " unclassified row(s)."
            End Get
        End Property
#End Region

#Region "Private Helpers"
        ''' <summary>
        ''' Walks every stored row once and counts those whose State equals the requested value. An
        ''' empty report gives 0 for every state; rows with states Matched, Changed and Matched give
        ''' 2 for Matched and 1 for Changed.
        ''' </summary>
        Private Function CountState(ByVal state As DRAVOLIORenderVerificationElementCoverageState) As Integer
            Dim count As Integer = 0

            For Each entry As DRAVOLIORenderVerificationElementCoverageEntry In Me._entries
                If entry IsNot Nothing AndAlso entry.State = state Then
                    count += 1
                End If
            Next

            ' Nothing is cached, so every property that calls this helper repeats the full scan on
            ' each access.
            Return count
        End Function
#End Region

    End Class

End Namespace
