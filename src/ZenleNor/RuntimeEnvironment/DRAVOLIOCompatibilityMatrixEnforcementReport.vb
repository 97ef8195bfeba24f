' Wraps a compatibility matrix and a list of enforcement entries, and derives a single readiness
' verdict from them. The constructor normalizes the name and id and copies the non-null entries
' into a read-only list once. Every count and check after that is computed on demand from that
' list, so nothing is cached. ReadyForCompatibilityEnforcement combines the counts, the duplicate
' check and the six required boundary lookups done by ContainsBoundary.
Namespace ZenleNor.RuntimeEnvironment
    ''' <summary>
    ''' Internal enforcement report that validates compatibility-matrix robustness without duplicating
    ''' platform, runtime, DPI or transform facts outside the matrix.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCompatibilityMatrixEnforcementReport
        Private ReadOnly _entries As IReadOnlyList(Of DRAVOLIOCompatibilityMatrixEnforcementEntry)

        Friend Sub New(reportName As String,
                       reportId As String,
                       matrix As DRAVOLIOCompatibilityMatrixReport,
                       entries As IEnumerable(Of DRAVOLIOCompatibilityMatrixEnforcementEntry))
            ' Normalize turns null into an empty string and trims, so a whitespace-only name
            ' becomes empty and later fails the readiness length checks.
            Me.ReportName = Normalize(reportName)
            Me.ReportId = Normalize(reportId)
            ' Stored as given and possibly Nothing; readiness tests for that before reading it.
            Me.Matrix = matrix

            ' Copies into a new list and drops null entries, so later changes to the caller's
            ' sequence do not reach the report and a lazy sequence is enumerated only once.
            Dim items As New List(Of DRAVOLIOCompatibilityMatrixEnforcementEntry)()
            If entries IsNot Nothing Then
                For Each entry As DRAVOLIOCompatibilityMatrixEnforcementEntry In entries
                    If entry IsNot Nothing Then
                        items.Add(entry)
                    End If
                Next
            End If
            _entries = New ObjectModel.ReadOnlyCollection(Of DRAVOLIOCompatibilityMatrixEnforcementEntry)(items)
        End Sub

        Friend ReadOnly Property ReportName As String

        Friend ReadOnly Property ReportId As String

        Friend ReadOnly Property Matrix As DRAVOLIOCompatibilityMatrixReport

        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIOCompatibilityMatrixEnforcementEntry)
            Get
                Return _entries
            End Get
        End Property

        Friend ReadOnly Property EntryCount As Integer
            Get
                Return _entries.Count
            End Get
        End Property

        Friend ReadOnly Property AlignedEntryCount As Integer
            Get
                ' Relies on each entry's IsAligned property rather than comparing Status here.
                Return _entries.Where(Function(entry) entry.IsAligned).Count()
            End Get
        End Property

        Friend ReadOnly Property MissingEvidenceCount As Integer
            Get
                Return _entries.Where(Function(entry) entry.Status = DRAVOLIOCompatibilityMatrixEnforcementStatus.MissingEvidence).Count()
            End Get
        End Property

        ''' <summary>
        ''' An entry counts once if it blocks release, has Blocked status, or both. A single Aligned
        ''' entry with its blocking flag set gives 1 and makes readiness false.
        ''' </summary>
        Friend ReadOnly Property CommercialBlockerCount As Integer
            Get
                Return _entries.Where(Function(entry) entry.BlocksCommercialRelease OrElse entry.Status = DRAVOLIOCompatibilityMatrixEnforcementStatus.Blocked).Count()
            End Get
        End Property

        Friend ReadOnly Property HasProjectTargetFrameworkProfile As Boolean
            Get
                Return ContainsBoundary("Project target framework")
            End Get
        End Property

        Friend ReadOnly Property HasNuGetPackageProfile As Boolean
            Get
                Return ContainsBoundary("NuGet package net48")
            End Get
        End Property

        Friend ReadOnly Property HasBuildTransitiveProfile As Boolean
            Get
                Return ContainsBoundary("buildTransitive net48 guard")
            End Get
        End Property

        Friend ReadOnly Property HasCiReleaseX64Profile As Boolean
            Get
                Return ContainsBoundary("CI Release|x64")
            End Get
        End Property

        Friend ReadOnly Property HasBenchmarkCompatibilityProfile As Boolean
            Get
                Return ContainsBoundary("Benchmark compatibility profile")
            End Get
        End Property

        Friend ReadOnly Property HasUnsupportedBoundaryProfile As Boolean
            Get
                Return ContainsBoundary("Unsupported v1 boundaries")
            End Get
        End Property

        ''' <summary>
        ''' Compares entry keys ignoring case and returns False at the first repeat; an empty list
        ''' has no repeats and returns True.
        ''' </summary>
        Friend ReadOnly Property HasNoDuplicateEnforcementPoints As Boolean
            Get
                Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each entry As DRAVOLIOCompatibilityMatrixEnforcementEntry In _entries
                    If entry Is Nothing OrElse Not seen.Add(entry.Key) Then
                        Return False
                    End If
                Next
                Return True
            End Get
        End Property

        Friend ReadOnly Property ReadyForCompatibilityEnforcement As Boolean
            Get
                ' AndAlso short-circuits left to right, so the Nothing test guards the Matrix
                ' access. With the audit's seven entries, all aligned and none blocking,
                ' EntryCount and AlignedEntryCount are both 7 and the count checks pass. Six
                ' entries would fail the minimum even if every one of them were aligned.
                Return Matrix IsNot Nothing AndAlso
                       Matrix.ReadyForDeterministicCommercialTesting AndAlso
                       ReportName.Length > 0 AndAlso
                       ReportId.Length > 0 AndAlso
                       EntryCount >= 7 AndAlso
                       AlignedEntryCount = EntryCount AndAlso
                       MissingEvidenceCount = 0 AndAlso
                       CommercialBlockerCount = 0 AndAlso
                       HasNoDuplicateEnforcementPoints AndAlso
                       HasProjectTargetFrameworkProfile AndAlso
                       HasNuGetPackageProfile AndAlso
                       HasBuildTransitiveProfile AndAlso
                       HasCiReleaseX64Profile AndAlso
                       HasBenchmarkCompatibilityProfile AndAlso
                       HasUnsupportedBoundaryProfile AndAlso
                       _entries.All(Function(entry) entry.ReadyForCompatibilityEnforcement)
            End Get
        End Property

        Private Function ContainsBoundary(boundaryName As String) As Boolean
            Dim expected As String = Normalize(boundaryName)
            ' Only the expected name is trimmed, not the entry's BoundaryName, so a stored name
            ' with surrounding spaces does not match. A matching entry must also report
            ' IsComplete.
            Return _entries.Any(Function(entry) String.Equals(entry.BoundaryName, expected, StringComparison.OrdinalIgnoreCase) AndAlso entry.IsComplete)
        End Function

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class
End Namespace
