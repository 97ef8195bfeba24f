' Wraps a named, versioned, read-only copy of matrix rows and answers questions about it: counts,
' lookups by axis and value, and one overall readiness verdict. Lookups trim their inputs and
' compare with ordinal case-insensitive matching, so the probe literals must equal the builder's
' row text apart from case and outer spaces. Counts and lookups skip null rows, but any null row
' makes the report not ready.
Imports System.Collections.Generic

Namespace ZenleNor.RuntimeEnvironment

    Friend NotInheritable Class DRAVOLIOCompatibilityMatrixReport

        Private ReadOnly _MatrixName As String
        Private ReadOnly _Version As Integer
        ''' <summary>
        ''' A read-only wrapper over a list that only this instance holds, so the rows are fixed
        ''' once the report is constructed.
        ''' </summary>
        Private ReadOnly _Entries As IReadOnlyList(Of DRAVOLIOCompatibilityMatrixEntry)

        Friend Sub New(ByVal entries As IEnumerable(Of DRAVOLIOCompatibilityMatrixEntry), ByVal matrixName As String, ByVal version As Integer)
            _MatrixName = Normalize(matrixName)
            ' Raises any version below 1 to 1; for example 0 or -5 becomes 1.
            _Version = Math.Max(1, version)
            ' A Nothing argument gives an empty list. Null items are kept, and the readiness
            ' checks then reject them.
            _Entries = CopyEntries(entries)
        End Sub

        Friend ReadOnly Property MatrixName() As String
            Get
                Return _MatrixName
            End Get
        End Property

        Friend ReadOnly Property Version() As Integer
            Get
                Return _Version
            End Get
        End Property

        Friend ReadOnly Property Entries() As IReadOnlyList(Of DRAVOLIOCompatibilityMatrixEntry)
            Get
                Return _Entries
            End Get
        End Property

        Friend ReadOnly Property OfficialBenchmarkCompatibilityProfile() As String
            Get
                ' Repeats DRAVOLIOCompatibilityMatrixBuilder.OfficialBenchmarkCompatibilityProfile
                ' as its own literal, so change both together.
                Return "Windows desktop / WinForms; .NET Framework 4.8; Release|x64; Compatibility Matrix DPI proof set"
            End Get
        End Property

        Friend ReadOnly Property OfficialTargetFrameworkMoniker() As String
            Get
                Return "net48"
            End Get
        End Property

        Friend ReadOnly Property EntryCount() As Integer
            Get
                ' Counts null rows too, unlike the two counts below. For the built matrix this
                ' gives 13 entries: 10 supported and 3 unsupported.
                Return Entries.Count
            End Get
        End Property

        Friend ReadOnly Property SupportedEntryCount() As Integer
            Get
                ' Includes SupportedWithKnownBoundary rows, because it relies on IsSupported.
                Return Entries.Where(Function(entry) entry IsNot Nothing AndAlso entry.IsSupported).Count()
            End Get
        End Property

        Friend ReadOnly Property UnsupportedEntryCount() As Integer
            Get
                Return Entries.Where(Function(entry) entry IsNot Nothing AndAlso entry.Status = DRAVOLIOCompatibilitySupportStatus.Unsupported).Count()
            End Get
        End Property

        Friend ReadOnly Property HasWindowsDesktopSupport() As Boolean
            Get
                Return ContainsSupported("OperatingSystem", "Windows desktop / WinForms")
            End Get
        End Property

        Friend ReadOnly Property HasDotNetFramework48Support() As Boolean
            Get
                Return ContainsSupported("Framework", ".NET Framework 4.8")
            End Get
        End Property

        Friend ReadOnly Property HasX64ReleaseSupport() As Boolean
            Get
                Return ContainsSupported("Platform", "x64 / Release|x64")
            End Get
        End Property

        Friend ReadOnly Property HasDpiProofSet() As Boolean
            Get
                ' All four DPI rows must be present and supported; one missing scale makes this
                ' false.
                Return ContainsSupported("DPI", "96 dpi / 100%") AndAlso
                       ContainsSupported("DPI", "120 dpi / 125%") AndAlso
                       ContainsSupported("DPI", "144 dpi / 150%") AndAlso
                       ContainsSupported("DPI", "192 dpi / 200%")
            End Get
        End Property

        Friend ReadOnly Property HasLeftToRightSupport() As Boolean
            Get
                Return ContainsSupported("TextDirection", "LTR / en-US and de-DE")
            End Get
        End Property

        Friend ReadOnly Property HasRightToLeftSupport() As Boolean
            Get
                Return ContainsSupported("TextDirection", "RTL / ar-SY")
            End Get
        End Property

        Friend ReadOnly Property HasExplicitUnsupportedBoundaries() As Boolean
            Get
                Return ContainsUnsupported("OperatingSystem", "macOS / Linux") AndAlso
                       ContainsUnsupported("Framework", ".NET 6+ / .NET Core") AndAlso
                       ContainsUnsupported("Platform", "x86 / AnyCPU release")
            End Get
        End Property

        Friend ReadOnly Property ReadyForDeterministicCommercialTesting() As Boolean
            Get
                ' Every condition must hold. All is true on an empty list, so the EntryCount
                ' minimum of 10 is what rejects an empty matrix. A single null row fails both the
                ' All check and HasNoDuplicateRows.
                Return MatrixName.Length > 0 AndAlso
                       EntryCount >= 10 AndAlso
                       Entries.All(Function(entry) entry IsNot Nothing AndAlso entry.IsComplete) AndAlso
                       HasNoDuplicateRows() AndAlso
                       HasWindowsDesktopSupport AndAlso
                       HasDotNetFramework48Support AndAlso
                       HasX64ReleaseSupport AndAlso
                       HasDpiProofSet AndAlso
                       HasLeftToRightSupport AndAlso
                       HasRightToLeftSupport AndAlso
                       HasExplicitUnsupportedBoundaries
            End Get
        End Property

        Friend Function ContainsSupported(ByVal axis As String, ByVal value As String) As Boolean
            Return Contains(axis, value, Function(entry) entry.IsSupported)
        End Function

        Friend Function ContainsUnsupported(ByVal axis As String, ByVal value As String) As Boolean
            Return Contains(axis, value, Function(entry) entry.Status = DRAVOLIOCompatibilitySupportStatus.Unsupported)
        End Function

        ''' <summary>
        ''' True when any non-null row has a matching axis and value and also passes the predicate.
        ''' For example, " dpi " and "96 DPI / 100%" match the row DPI / "96 dpi / 100%".
        ''' </summary>
        Private Function Contains(
                ByVal axis As String,
                ByVal value As String,
                ByVal predicate As Func(Of DRAVOLIOCompatibilityMatrixEntry, Boolean)) As Boolean

            Dim normalizedAxis = Normalize(axis)
            Dim normalizedValue = Normalize(value)

            Return Entries.Any(Function(entry)
                                   Return entry IsNot Nothing AndAlso
                                          String.Equals(entry.Axis, normalizedAxis, StringComparison.OrdinalIgnoreCase) AndAlso
                                          String.Equals(entry.Value, normalizedValue, StringComparison.OrdinalIgnoreCase) AndAlso
                                          predicate(entry)
                               End Function)
        End Function

        Private Function HasNoDuplicateRows() As Boolean
            ' Uses the same case-insensitive comparison as Contains, so rows that differ only in
            ' case count as duplicates.
            Dim seen = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each entry As DRAVOLIOCompatibilityMatrixEntry In Entries
                ' A null row ends the scan at once as a failure, rather than being skipped.
                If entry Is Nothing Then
                    Return False
                End If

                ' For example, "DPI::96 dpi / 100%" and "dpi::96 DPI / 100%" collide. Because the
                ' key joins trimmed text, a pipe in a value such as "Release|x64" is not a
                ' problem.
                Dim key = entry.Axis & "::" & entry.Value
                If Not seen.Add(key) Then
                    Return False
                End If
            Next

            Return True
        End Function

        Private Shared Function CopyEntries(ByVal items As IEnumerable(Of DRAVOLIOCompatibilityMatrixEntry)) As IReadOnlyList(Of DRAVOLIOCompatibilityMatrixEntry)
            Dim result = New List(Of DRAVOLIOCompatibilityMatrixEntry)()
            If items IsNot Nothing Then
                result.AddRange(items)
            End If

            ' No other reference to result exists, so wrapping it without a second copy is enough
            ' to keep the rows fixed.
            Return result.AsReadOnly()
        End Function

        Private Shared Function Normalize(ByVal value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

End Namespace
