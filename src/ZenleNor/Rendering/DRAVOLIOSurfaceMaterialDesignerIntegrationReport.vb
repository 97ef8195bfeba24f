' Stores the designer audit's counts, notes and status list as read-only values. The constructor
' clamps counts at zero, copies the statuses into a new read-only list and trims the notes.
' Because of the copy, later changes to the caller's collection do not reach the report.
Option Strict On
Option Explicit On

Imports System.Collections.Generic

Namespace ZenleNor.Rendering
    ' ============================================================================
    ' DRAVOLIOSurfaceMaterialDesignerIntegrationReport
    ' Immutabler Designer-Integrationsbericht.
    ' ============================================================================
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialDesignerIntegrationReport
        ''' <summary>
        ''' Built by CopyStatuses and never empty, since a null or empty input becomes a single
        ''' Ready entry.
        ''' </summary>
        ReadOnly _statuses As IReadOnlyList(Of DRAVOLIOSurfaceMaterialDesignerIntegrationStatus)

        Friend Sub New(materialCount As Integer, materialProfileCount As Integer, slotCount As Integer, assignmentCount As Integer, nativeProfileCount As Integer, statuses As IEnumerable(Of DRAVOLIOSurfaceMaterialDesignerIntegrationStatus), notes As String)
            Me.MaterialCount = Math.Max(0, materialCount)
            Me.MaterialProfileCount = Math.Max(0, materialProfileCount)
            Me.SlotCount = Math.Max(0, slotCount)
            Me.AssignmentCount = Math.Max(0, assignmentCount)
            Me.NativeProfileCount = Math.Max(0, nativeProfileCount)
            _statuses = CopyStatuses(statuses)
            Me.Notes = Normalize(notes)
        End Sub

        Friend ReadOnly Property MaterialCount As Integer
        Friend ReadOnly Property MaterialProfileCount As Integer
        Friend ReadOnly Property SlotCount As Integer
        Friend ReadOnly Property AssignmentCount As Integer
        Friend ReadOnly Property NativeProfileCount As Integer
        Friend ReadOnly Property Notes As String
        Friend ReadOnly Property Statuses As IReadOnlyList(Of DRAVOLIOSurfaceMaterialDesignerIntegrationStatus)
            Get
                Return _statuses
            End Get
        End Property
        Friend ReadOnly Property IsReady As Boolean
            Get
                ' Ready must be the only entry: Ready followed by any failure, or two Ready
                ' entries, does not count as ready.
                Return Statuses.Count = 1 AndAlso Statuses(0) = DRAVOLIOSurfaceMaterialDesignerIntegrationStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' A null or empty input yields [Ready], so a report built with no statuses reads as ready.
        ''' AsReadOnly wraps the new list, so callers cannot add to it.
        ''' </summary>
        Private Shared Function CopyStatuses(items As IEnumerable(Of DRAVOLIOSurfaceMaterialDesignerIntegrationStatus)) As IReadOnlyList(Of DRAVOLIOSurfaceMaterialDesignerIntegrationStatus)
            Dim result As New List(Of DRAVOLIOSurfaceMaterialDesignerIntegrationStatus)

            If items IsNot Nothing Then
                result.AddRange(items)
            End If

            If result.Count = 0 Then
                result.Add(DRAVOLIOSurfaceMaterialDesignerIntegrationStatus.Ready)
            End If

            Return result.AsReadOnly()
        End Function

        ''' <summary>
        ''' Unlike the other reports' Normalize there is no fallback here: null or blank notes
        ''' become an empty string.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class
End Namespace
