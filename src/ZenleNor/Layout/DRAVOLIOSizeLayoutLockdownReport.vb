Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace ZenleNor.Layout

''' <summary>
''' One graded finding. Detail is optional, and null strings are stored as empty.
''' </summary>
Friend NotInheritable Class DRAVOLIOSizeLayoutLockdownFinding
    Friend ReadOnly Property Severity As DRAVOLIOSizeLayoutLockdownFindingSeverity
    Friend ReadOnly Property Surface As DRAVOLIOSizeLayoutLockdownSurface
    Friend ReadOnly Property Code As String
    Friend ReadOnly Property Message As String
    Friend ReadOnly Property Detail As String

    ''' <summary>
    ''' Severity and Surface are kept as given, without validation. Omitting detail uses the empty
    ''' default, and passing Nothing explicitly also ends up empty through the If below.
    ''' </summary>
    Friend Sub New(severity As DRAVOLIOSizeLayoutLockdownFindingSeverity,
                   surface As DRAVOLIOSizeLayoutLockdownSurface,
                   code As String,
                   message As String,
                   Optional detail As String = "")
        Me._Severity = severity
        Me._Surface = surface
        Me._Code = If(code, String.Empty)
        Me._Message = If(message, String.Empty)
        Me._Detail = If(detail, String.Empty)
    End Sub

End Class

''' <summary>
''' Snapshot of the findings with Nothing entries dropped. A null sequence gives an empty report.
''' </summary>
Friend NotInheritable Class DRAVOLIOSizeLayoutLockdownReport
    ''' <summary>
    ''' The findings use the same private-copy pattern as the audit report. Because each finding is
    ''' immutable, the report cannot change after construction.
    ''' </summary>
    Private ReadOnly _findings As ReadOnlyCollection(Of DRAVOLIOSizeLayoutLockdownFinding)

    Friend Sub New(findings As IEnumerable(Of DRAVOLIOSizeLayoutLockdownFinding))
        Dim values As New List(Of DRAVOLIOSizeLayoutLockdownFinding)()
        If findings IsNot Nothing Then
            ' The sequence is enumerated once. Duplicate findings are kept and each is counted
            ' separately.
            For Each finding In findings
                If finding IsNot Nothing Then values.Add(finding)
            Next
        End If
        _findings = New ReadOnlyCollection(Of DRAVOLIOSizeLayoutLockdownFinding)(values)
    End Sub

    Friend ReadOnly Property Findings As ReadOnlyCollection(Of DRAVOLIOSizeLayoutLockdownFinding)
        Get
            Return _findings
        End Get
    End Property

    ''' <summary>
    ''' This counts every finding of any severity. It equals ErrorCount plus WarningCount plus
    ''' InfoCount only when every finding has one of those three severities.
    ''' </summary>
    Friend ReadOnly Property TotalFindings As Integer
        Get
            Return _findings.Count
        End Get
    End Property

    ''' <summary>
    ''' Each severity count rescans the whole snapshot on every read; nothing is cached.
    ''' </summary>
    Friend ReadOnly Property ErrorCount As Integer
        Get
            Return CountBySeverity(DRAVOLIOSizeLayoutLockdownFindingSeverity.Error)
        End Get
    End Property

    Friend ReadOnly Property WarningCount As Integer
        Get
            Return CountBySeverity(DRAVOLIOSizeLayoutLockdownFindingSeverity.Warning)
        End Get
    End Property

    Friend ReadOnly Property InfoCount As Integer
        Get
            Return CountBySeverity(DRAVOLIOSizeLayoutLockdownFindingSeverity.Info)
        End Get
    End Property

    ''' <summary>
    ''' Only Error findings block readiness. Warnings and Info never do, and a report with no
    ''' findings is ready.
    ''' </summary>
    Friend ReadOnly Property IsReadyForSdkSellability As Boolean
        Get
            ' For example, zero errors with three warnings and two infos gives True. A single
            ' Error finding makes ErrorCount 1 and the result False.
            Return ErrorCount = 0
        End Get
    End Property

    ''' <summary>
    ''' This is one linear pass using exact enum equality, so each finding adds to at most one of
    ''' the three severity counts.
    ''' </summary>
    Private Function CountBySeverity(severity As DRAVOLIOSizeLayoutLockdownFindingSeverity) As Integer
        Dim count As Integer
        For Each finding In _findings
            If finding.Severity = severity Then count += 1
        Next
        Return count
    End Function

End Class
End Namespace
