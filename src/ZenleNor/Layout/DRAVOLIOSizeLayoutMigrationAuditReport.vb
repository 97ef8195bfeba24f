' Summarizes a set of migration audit items. Nulls are filtered out once at construction, and the
' items are then held in a read-only collection that the status counts scan.
Imports System.Collections.ObjectModel

Namespace ZenleNor.Layout
    Friend NotInheritable Class DRAVOLIOSizeLayoutMigrationAuditReport
        Private ReadOnly _items As ReadOnlyCollection(Of DRAVOLIOSizeLayoutMigrationAuditItem)

        ''' <summary>
        ''' The constructor copies the items into its own list and skips null entries, so later
        ''' changes to the source sequence do not reach the report. A Nothing sequence gives an
        ''' empty report.
        ''' </summary>
        Friend Sub New(items As IEnumerable(Of DRAVOLIOSizeLayoutMigrationAuditItem))
            Dim safeItems As New List(Of DRAVOLIOSizeLayoutMigrationAuditItem)()

            If items IsNot Nothing Then
                For Each item In items
                    If item IsNot Nothing Then safeItems.Add(item)
                Next
            End If

            _items = New ReadOnlyCollection(Of DRAVOLIOSizeLayoutMigrationAuditItem)(safeItems)
        End Sub

        Friend ReadOnly Property Items As ReadOnlyCollection(Of DRAVOLIOSizeLayoutMigrationAuditItem)
            Get
                Return _items
            End Get
        End Property

        Friend ReadOnly Property TotalItems As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Friend ReadOnly Property MigratedItems As Integer
            Get
                Return CountByStatus(DRAVOLIOSizeLayoutMigrationAuditStatus.Migrated)
            End Get
        End Property

        Friend ReadOnly Property RuntimeOwnedItems As Integer
            Get
                Return CountByStatus(DRAVOLIOSizeLayoutMigrationAuditStatus.RuntimeOwned)
            End Get
        End Property

        Friend ReadOnly Property PendingItems As Integer
            Get
                Return CountByStatus(DRAVOLIOSizeLayoutMigrationAuditStatus.PendingMigration)
            End Get
        End Property

        ''' <summary>
        ''' Only PendingMigration items block readiness. An empty report therefore counts as ready.
        ''' </summary>
        Friend ReadOnly Property IsReadyForLockdown As Boolean
            Get
                Return PendingItems = 0
            End Get
        End Property

        ''' <summary>
        ''' This does a linear scan on every call and needs no null check, because the constructor
        ''' has already removed null items.
        ''' </summary>
        Private Function CountByStatus(status As DRAVOLIOSizeLayoutMigrationAuditStatus) As Integer
            Dim count As Integer = 0

            For Each item In _items
                If item.Status = status Then count += 1
            Next

            Return count
        End Function

    End Class

End Namespace
