' Holds the audit results as a fixed snapshot and works out its overall verdict on demand. The
' constructor trims the name, id and summary to non-null strings and copies the entries, without
' nulls, into a read-only list. Every count and check property then recomputes from that list on
' each access. ReadyForControlSystemFlowClosure needs all of these: seven or more entries, all
' closed, no repeated system name, the seven required names present, the three constructor flags
' True, and a non-empty name and id.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq

Namespace ZenleNor.Foundation
    ''' <summary>
    ''' Internal aggregate report for the system-to-control flow closure audit.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOControlSystemFlowClosureReport
        ''' <summary>
        ''' Set once in the constructor and never replaced. It holds no nulls because
        ''' NormalizeEntries filters them out.
        ''' </summary>
        Private ReadOnly _entries As IReadOnlyList(Of DRAVOLIOControlSystemFlowClosureEntry)

        Friend Sub New(
            reportName As String,
            reportId As String,
            entries As IEnumerable(Of DRAVOLIOControlSystemFlowClosureEntry),
            hasNoPublicApiExpansion As Boolean,
            hasNoWrapperAdapterBridgePath As Boolean,
            hasNoParallelSystemPath As Boolean,
            summary As String)
            _ReportName = Normalize(reportName)
            _ReportId = Normalize(reportId)
            ' NormalizeEntries returns a new list, so later changes to the caller's sequence do
            ' not reach the report.
            _entries = New ReadOnlyCollection(Of DRAVOLIOControlSystemFlowClosureEntry)(NormalizeEntries(entries))
            _HasNoPublicApiExpansion = hasNoPublicApiExpansion
            _HasNoWrapperAdapterBridgePath = hasNoWrapperAdapterBridgePath
            _HasNoParallelSystemPath = hasNoParallelSystemPath
            _Summary = Normalize(summary)
        End Sub

        ''' <summary>
        ''' The read-only auto-properties are filled by the constructor through their backing
        ''' fields.
        ''' </summary>
        Friend ReadOnly Property ReportName As String

        Friend ReadOnly Property ReportId As String

        Friend ReadOnly Property HasNoPublicApiExpansion As Boolean

        Friend ReadOnly Property HasNoWrapperAdapterBridgePath As Boolean

        Friend ReadOnly Property HasNoParallelSystemPath As Boolean

        Friend ReadOnly Property Summary As String

        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIOControlSystemFlowClosureEntry)
            Get
                Return _entries
            End Get
        End Property

        Friend ReadOnly Property EntryCount As Integer
            Get
                Return _entries.Count
            End Get
        End Property

        Friend ReadOnly Property ClosedEntryCount As Integer
            Get
                ' The null test is defensive, since _entries already holds no nulls.
                Return _entries _
                    .Where(Function(entry) entry IsNot Nothing AndAlso entry.IsClosed) _
                    .Count()
            End Get
        End Property

        Friend ReadOnly Property HasNoDuplicateSystems As Boolean
            Get
                ' Names compare case-insensitively, so "MotionSystem" and "motionsystem" count as
                ' a duplicate. A null entry also makes this False.
                Dim systems As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each entry In _entries
                    If entry Is Nothing Then
                        Return False
                    End If

                    If Not systems.Add(entry.SystemName) Then
                        Return False
                    End If
                Next

                Return True
            End Get
        End Property

        Friend ReadOnly Property HasRequiredSystemCoverage As Boolean
            Get
                ' Each lookup goes through ContainsSystem, so case is ignored but spacing and
                ' punctuation inside a name must match exactly.
                Return ContainsSystem("DataBindingSystem") AndAlso
                       ContainsSystem("CommandActionSystem") AndAlso
                       ContainsSystem("FormValidationSystem") AndAlso
                       ContainsSystem("MotionSystem") AndAlso
                       ContainsSystem("Localization/RTL System") AndAlso
                       ContainsSystem("FloatRuntime System") AndAlso
                       ContainsSystem("Theme/Surface System")
            End Get
        End Property

        Friend ReadOnly Property ReadyForControlSystemFlowClosure As Boolean
            Get
                ' AndAlso short-circuits left to right, so the cheap count checks run before the
                ' duplicate and coverage scans.
                Return EntryCount >= 7 AndAlso
                       ClosedEntryCount = EntryCount AndAlso
                       HasNoDuplicateSystems AndAlso
                       HasRequiredSystemCoverage AndAlso
                       HasNoPublicApiExpansion AndAlso
                       HasNoWrapperAdapterBridgePath AndAlso
                       HasNoParallelSystemPath AndAlso
                       ReportName.Length > 0 AndAlso
                       ReportId.Length > 0
            End Get
        End Property

        Friend Function ContainsSystem(systemName As String) As Boolean
            ' Only the query is trimmed; entry names are compared as the entries return them. A
            ' null or blank query returns False instead of matching anything.
            Dim normalizedSystemName As String = Normalize(systemName)
            If normalizedSystemName.Length = 0 Then
                Return False
            End If

            Return _entries.Any(Function(entry) entry IsNot Nothing AndAlso String.Equals(entry.SystemName, normalizedSystemName, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Shared Function NormalizeEntries(values As IEnumerable(Of DRAVOLIOControlSystemFlowClosureEntry)) As List(Of DRAVOLIOControlSystemFlowClosureEntry)
            Dim result As New List(Of DRAVOLIOControlSystemFlowClosureEntry)()
            ' Null input gives an empty list, which makes EntryCount zero and the report not
            ' ready.
            If values Is Nothing Then
                Return result
            End If

            For Each item In values
                If item IsNot Nothing Then
                    result.Add(item)
                End If
            Next

            Return result
        End Function

        Private Shared Function Normalize(value As String) As String
            ' Null becomes empty and surrounding whitespace is removed, so a whitespace-only name
            ' or id fails the Length checks in ReadyForControlSystemFlowClosure.
            Return If(value, String.Empty).Trim()
        End Function
    End Class
End Namespace
