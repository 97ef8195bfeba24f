Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace ZenleNor.Layout

''' <summary>
''' Immutable record of one audited bypass route. Null strings become empty, and Guard describes a
''' rule kept elsewhere rather than checked here.
''' </summary>
Friend NotInheritable Class DRAVOLIOSizeLayoutBypassAuditItem
    ''' <summary>
    ''' Name is the display label of the route. Owner is free text naming the member that holds the
    ''' guard, and nothing here checks that it refers to real code.
    ''' </summary>
    Friend ReadOnly Property Name As String
    Friend ReadOnly Property Kind As DRAVOLIOSizeLayoutBypassKind
    Friend ReadOnly Property Status As DRAVOLIOSizeLayoutBypassStatus
    Friend ReadOnly Property Owner As String
    Friend ReadOnly Property Guard As String

    ''' <summary>
    ''' Kind and Status are stored exactly as passed, with no validation. Only the three strings are
    ''' normalised, so a record never exposes Nothing for Name, Owner or Guard.
    ''' </summary>
    Friend Sub New(name As String,
                   kind As DRAVOLIOSizeLayoutBypassKind,
                   status As DRAVOLIOSizeLayoutBypassStatus,
                   owner As String,
                   guard As String)
        Me._Name = If(name, String.Empty)
        Me._Kind = kind
        Me._Status = status
        Me._Owner = If(owner, String.Empty)
        Me._Guard = If(guard, String.Empty)
    End Sub

End Class

''' <summary>
''' Takes a snapshot of the items, dropping Nothing entries, so a null input yields an empty report
''' with zero totals.
''' </summary>
Friend NotInheritable Class DRAVOLIOSizeLayoutBypassAuditReport
    ''' <summary>
    ''' This private list copy is wrapped read-only. Callers cannot add or remove entries through
    ''' Items, and later changes to the source sequence do not reach the report. The items are
    ''' immutable too, so the report is fixed once built.
    ''' </summary>
    Private ReadOnly _items As ReadOnlyCollection(Of DRAVOLIOSizeLayoutBypassAuditItem)

    Friend Sub New(items As IEnumerable(Of DRAVOLIOSizeLayoutBypassAuditItem))
        Dim values As New List(Of DRAVOLIOSizeLayoutBypassAuditItem)()
        If items IsNot Nothing Then
            ' The input is enumerated exactly once, here, so a lazy sequence is materialised at
            ' construction. Duplicate items are kept, and each one counts separately in the
            ' totals.
            For Each item In items
                If item IsNot Nothing Then values.Add(item)
            Next
        End If
        _items = New ReadOnlyCollection(Of DRAVOLIOSizeLayoutBypassAuditItem)(values)
    End Sub

    Friend ReadOnly Property Items As ReadOnlyCollection(Of DRAVOLIOSizeLayoutBypassAuditItem)
        Get
            Return _items
        End Get
    End Property

    ''' <summary>
    ''' This counts every kept item whatever its Status, so it can exceed PendingReviewItems by the
    ''' number of Closed and EngineOwned entries.
    ''' </summary>
    Friend ReadOnly Property TotalItems As Integer
        Get
            Return _items.Count
        End Get
    End Property

    ''' <summary>
    ''' The value is not cached. Each read rescans the whole snapshot through CountByStatus.
    ''' </summary>
    Friend ReadOnly Property PendingReviewItems As Integer
        Get
            Return CountByStatus(DRAVOLIOSizeLayoutBypassStatus.PendingReview)
        End Get
    End Property

    ''' <summary>
    ''' True when no item is PendingReview. EngineOwned and Closed entries do not block, and an
    ''' empty report counts as closed.
    ''' </summary>
    Friend ReadOnly Property IsClosedForRuntimeBypassLockdown As Boolean
        Get
            ' For example, an inventory of eight items with four Closed and four EngineOwned gives
            ' PendingReviewItems 0, so this returns True. Adding one PendingReview item would give
            ' 1 and make it False.
            Return PendingReviewItems = 0
        End Get
    End Property

    ''' <summary>
    ''' This is one linear pass comparing enum values for exact equality. An item whose Status is a
    ''' value outside the named members is counted only when the same value is requested.
    ''' </summary>
    Private Function CountByStatus(status As DRAVOLIOSizeLayoutBypassStatus) As Integer
        Dim count As Integer
        For Each item In _items
            If item.Status = status Then count += 1
        Next
        Return count
    End Function

End Class

''' <summary>
''' The private constructor prevents instances, so the class is used only through the shared
''' AuditBypasses.
''' </summary>
Friend NotInheritable Class DRAVOLIOSizeLayoutBypassAuditor
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Fixed inventory, so the status values are assertions, not measurements. None of the entries
    ''' below is PendingReview, so this report always reports runtime bypass lockdown as closed
    ''' until such an entry is added.
    ''' </summary>
    Friend Shared Function AuditBypasses() As DRAVOLIOSizeLayoutBypassAuditReport
        ' A new list and new item objects are built on every call. Each caller gets an independent
        ' report, and nothing one caller does can change a later result.
        Dim items As New List(Of DRAVOLIOSizeLayoutBypassAuditItem)()

        ' Entries are added in a fixed order, and that order is preserved in Items. Four are
        ' Closed: raw popup, content geometry, float anchor and direct slot factory. The other
        ' four are EngineOwned.
        items.Add(New DRAVOLIOSizeLayoutBypassAuditItem(
            "Raw popup anchors",
            DRAVOLIOSizeLayoutBypassKind.RawPopupAnchor,
            DRAVOLIOSizeLayoutBypassStatus.Closed,
            "DRAVOLIOLayoutSlotBoundsResolver.ResolveFloatAnchorLogical",
            "ComboBox, FileExplorer toolbar, command overflow, menu triggers, and tooltips must prefer FloatAnchorBounds before any compatibility fallback."))

        items.Add(New DRAVOLIOSizeLayoutBypassAuditItem(
            "Empty integration context leakage",
            DRAVOLIOSizeLayoutBypassKind.EmptyIntegrationContext,
            DRAVOLIOSizeLayoutBypassStatus.EngineOwned,
            "DRAVOLIOControlBase.ResolveSizeLayoutIntegrationContextInternal",
            "Component direct/local placement must resolve live Theme/Profile/DPI context before the documented Empty fallback is used."))

        items.Add(New DRAVOLIOSizeLayoutBypassAuditItem(
            "Direct local placement",
            DRAVOLIOSizeLayoutBypassKind.DirectLocalPlacement,
            DRAVOLIOSizeLayoutBypassStatus.EngineOwned,
            "DRAVOLIOControlBase.SetLayoutPlacementInternal",
            "Local bounds updates stay Friend/internal and must create or preserve DRAVOLIOLayoutSlot facts before mutating BoundsLogical."))

        items.Add(New DRAVOLIOSizeLayoutBypassAuditItem(
            "Content geometry bypass",
            DRAVOLIOSizeLayoutBypassKind.ContentGeometryBypass,
            DRAVOLIOSizeLayoutBypassStatus.Closed,
            "DRAVOLIOControlBase.GetLayoutContentBoundsPxInternal",
            "TextInput rendering/caret/IME, GroupBox, Toolbar, FileBrowser, FilePicker, FileExplorer, and ComboBox content consumers use ContentBounds gateways."))

        items.Add(New DRAVOLIOSizeLayoutBypassAuditItem(
            "Float anchor bypass",
            DRAVOLIOSizeLayoutBypassKind.FloatAnchorBypass,
            DRAVOLIOSizeLayoutBypassStatus.Closed,
            "DRAVOLIOControlBase.GetLayoutFloatAnchorBoundsPxInternal",
            "Runtime float anchor gateways consume FloatAnchorBounds from the layout slot and do not calculate anchors from raw control BoundsLogical."))

        items.Add(New DRAVOLIOSizeLayoutBypassAuditItem(
            "Theme/profile refresh bypass",
            DRAVOLIOSizeLayoutBypassKind.ThemeProfileRefreshBypass,
            DRAVOLIOSizeLayoutBypassStatus.EngineOwned,
            "DRAVOLIOSkiaRootHost.SizeLayoutRefreshRequested",
            "ThemeHost invalidation and RuntimeSizeProfile changes enter retained layout through one root-host refresh signal before repaint."))

        items.Add(New DRAVOLIOSizeLayoutBypassAuditItem(
            "Direct slot factory bypass",
            DRAVOLIOSizeLayoutBypassKind.DirectSlotFactoryBypass,
            DRAVOLIOSizeLayoutBypassStatus.Closed,
            "DRAVOLIOLayoutSlotFactory",
            "Low-level DRAVOLIOLayoutSlot.FromOuterBounds/FromSizeResult construction is confined to DRAVOLIOLayoutSystem and DRAVOLIOLayoutSlotFactory."))

        items.Add(New DRAVOLIOSizeLayoutBypassAuditItem(
            "Measurement cache bypass",
            DRAVOLIOSizeLayoutBypassKind.MeasurementCacheBypass,
            DRAVOLIOSizeLayoutBypassStatus.EngineOwned,
            "DRAVOLIOLayoutMeasureEngine typed one-pass cache",
            "Measure/arrange reuse is allowed only through typed pass-local keys and is cleared at the pass boundary."))

        ' The report copies this list again and drops Nothing entries. None are Nothing here, so
        ' all eight survive, giving TotalItems 8 and PendingReviewItems 0.
        Return New DRAVOLIOSizeLayoutBypassAuditReport(items)
    End Function

End Class
End Namespace
