' Records a fixed list of six descriptive entries about size/layout fallback paths, each with a
' kind, a status, an owning component and a guard description, and summarises them in a report.
' AuditWeakPaths builds the items. The report copies them into a read-only collection, dropping
' any Nothing entries. The report's lockdown flag is true when no entry has PendingReview status.
' Nothing here inspects code or types; the entries are literal text.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace ZenleNor.Layout

''' <summary>
''' Immutable description of one entry. Its string fields are normalised, so callers never see
''' Nothing.
''' </summary>
Friend NotInheritable Class DRAVOLIOSizeLayoutWeakPathAuditItem
    Friend ReadOnly Property Name As String
    Friend ReadOnly Property Kind As DRAVOLIOSizeLayoutWeakPathKind
    Friend ReadOnly Property Status As DRAVOLIOSizeLayoutWeakPathStatus
    Friend ReadOnly Property Owner As String
    Friend ReadOnly Property Guard As String

    Friend Sub New(name As String,
                   kind As DRAVOLIOSizeLayoutWeakPathKind,
                   status As DRAVOLIOSizeLayoutWeakPathStatus,
                   owner As String,
                   guard As String)
        ' If(name, String.Empty) replaces Nothing with an empty string. Owner and guard get the
        ' same treatment, while the enum values are stored as given.
        Me._Name = If(name, String.Empty)
        Me._Kind = kind
        Me._Status = status
        Me._Owner = If(owner, String.Empty)
        Me._Guard = If(guard, String.Empty)
    End Sub

End Class

''' <summary>
''' Read-only summary over the audited entries. All counts are computed from the stored collection
''' when they are read.
''' </summary>
Friend NotInheritable Class DRAVOLIOSizeLayoutWeakPathAuditReport
    Private ReadOnly _items As ReadOnlyCollection(Of DRAVOLIOSizeLayoutWeakPathAuditItem)

    Friend Sub New(items As IEnumerable(Of DRAVOLIOSizeLayoutWeakPathAuditItem))
        ' Copies the input into a new list, so later changes to the caller's sequence do not alter
        ' the report. A Nothing input produces an empty report, and Nothing elements are skipped,
        ' so TotalItems counts only real entries.
        Dim values As New List(Of DRAVOLIOSizeLayoutWeakPathAuditItem)()
        If items IsNot Nothing Then
            For Each item In items
                If item IsNot Nothing Then values.Add(item)
            Next
        End If
        _items = New ReadOnlyCollection(Of DRAVOLIOSizeLayoutWeakPathAuditItem)(values)
    End Sub

    Friend ReadOnly Property Items As ReadOnlyCollection(Of DRAVOLIOSizeLayoutWeakPathAuditItem)
        Get
            Return _items
        End Get
    End Property

    Friend ReadOnly Property TotalItems As Integer
        Get
            Return _items.Count
        End Get
    End Property

    Friend ReadOnly Property PendingReviewItems As Integer
        Get
            Return CountByStatus(DRAVOLIOSizeLayoutWeakPathStatus.PendingReview)
        End Get
    End Property

    ''' <summary>
    ''' True when no entry is PendingReview, which includes an empty report. None of the six entries
    ''' that AuditWeakPaths adds is PendingReview, so that report returns True.
    ''' </summary>
    Friend ReadOnly Property IsClosedForCleanupLockdown As Boolean
        Get
            Return PendingReviewItems = 0
        End Get
    End Property

    ''' <summary>
    ''' Does a linear scan over the stored items. It runs again on each property read, so the count
    ''' is never cached.
    ''' </summary>
    Private Function CountByStatus(status As DRAVOLIOSizeLayoutWeakPathStatus) As Integer
        Dim count As Integer
        For Each item In _items
            If item.Status = status Then count += 1
        Next
        Return count
    End Function

End Class

Friend NotInheritable Class DRAVOLIOSizeLayoutWeakPathAuditor
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Adds the entries in a fixed order with statuses CompatibilityOnly, EngineOwned or Closed,
    ''' and the report preserves that order.
    ''' </summary>
    Friend Shared Function AuditWeakPaths() As DRAVOLIOSizeLayoutWeakPathAuditReport
        Dim items As New List(Of DRAVOLIOSizeLayoutWeakPathAuditItem)()

        items.Add(New DRAVOLIOSizeLayoutWeakPathAuditItem(
            "IMASLayoutParticipant compatibility fallback",
            DRAVOLIOSizeLayoutWeakPathKind.CompositionParticipantFallback,
            DRAVOLIOSizeLayoutWeakPathStatus.CompatibilityOnly,
            "DRAVOLIOControlLayoutMeasurer",
            "Composition may consult the Friend-only IMASLayoutParticipant only after a concrete IMASIntrinsicSizeContract failed to provide usable DRAVOLIOSize facts."))

        items.Add(New DRAVOLIOSizeLayoutWeakPathAuditItem(
            "Intrinsic fallback registry",
            DRAVOLIOSizeLayoutWeakPathKind.IntrinsicFallbackRegistry,
            DRAVOLIOSizeLayoutWeakPathStatus.CompatibilityOnly,
            "DRAVOLIOIntrinsicSizeRegistry",
            "Fallback sizes are generic diagnostic support after contract failure; they must emit DRAVOLIOSize.FallbackIntrinsicSize and must not encode per-control sizing policy."))

        items.Add(New DRAVOLIOSizeLayoutWeakPathAuditItem(
            "Float surface size fallback",
            DRAVOLIOSizeLayoutWeakPathKind.FloatSurfaceFallback,
            DRAVOLIOSizeLayoutWeakPathStatus.EngineOwned,
            "DRAVOLIOFloatSurfaceSizeContractResolver",
            "MessageBox, FilePicker, and FileExplorer request builders consume IMASFloatSurfaceSizeContract first, then use the old resolver only as guarded fallback."))

        items.Add(New DRAVOLIOSizeLayoutWeakPathAuditItem(
            "Popup anchor fallback",
            DRAVOLIOSizeLayoutWeakPathKind.PopupAnchorFallback,
            DRAVOLIOSizeLayoutWeakPathStatus.Closed,
            "DRAVOLIOLayoutSlotBoundsResolver",
            "ComboBox, command overflow, shell menus, tooltips, and FileExplorer toolbar anchors prefer FloatAnchorBounds from the active layout slot."))

        items.Add(New DRAVOLIOSizeLayoutWeakPathAuditItem(
            "Local placement context fallback",
            DRAVOLIOSizeLayoutWeakPathKind.LocalPlacementContext,
            DRAVOLIOSizeLayoutWeakPathStatus.EngineOwned,
            "DRAVOLIOControlBase.CreateLayoutSlotForBoundsInternal",
            "Direct/local placement resolves a live host integration context before falling back to DRAVOLIOSizeLayoutIntegrationContext.Empty."))

        items.Add(New DRAVOLIOSizeLayoutWeakPathAuditItem(
            "Source audit coverage",
            DRAVOLIOSizeLayoutWeakPathKind.SourceAuditCoverage,
            DRAVOLIOSizeLayoutWeakPathStatus.Closed,
            "ZenleNor test harness source scanners",
            "Lockdown tests scan source for forbidden raw slot construction, duplicated profile refresh, repaint-only theme changes, and stale popup/content geometry bypasses."))

        Return New DRAVOLIOSizeLayoutWeakPathAuditReport(items)
    End Function

End Class
End Namespace
