' Summarizes a set of source-contract audit items and counts them by status. It also decides final
' lockdown readiness, which only pending-review items block.
Imports System.Collections.ObjectModel

Namespace ZenleNor.Layout
    Friend NotInheritable Class DRAVOLIOSizeLayoutSourceContractAuditReport
        Private ReadOnly _items As ReadOnlyCollection(Of DRAVOLIOSizeLayoutSourceContractAuditItem)

        ''' <summary>
        ''' The constructor copies the input and drops null entries, so the report is fixed after
        ''' construction and a Nothing input gives zero items.
        ''' </summary>
        Friend Sub New(items As IEnumerable(Of DRAVOLIOSizeLayoutSourceContractAuditItem))
            Dim safeItems As New List(Of DRAVOLIOSizeLayoutSourceContractAuditItem)()

            If items IsNot Nothing Then
                For Each item In items
                    If item IsNot Nothing Then safeItems.Add(item)
                Next
            End If

            _items = New ReadOnlyCollection(Of DRAVOLIOSizeLayoutSourceContractAuditItem)(safeItems)
        End Sub

        Friend ReadOnly Property Items As ReadOnlyCollection(Of DRAVOLIOSizeLayoutSourceContractAuditItem)
            Get
                Return _items
            End Get
        End Property

        Friend ReadOnly Property TotalItems As Integer
            Get
                Return _items.Count
            End Get
        End Property

        ''' <summary>
        ''' Each of these counts rescans every item through CountByStatus, with no caching.
        ''' </summary>
        Friend ReadOnly Property ClosedItems As Integer
            Get
                Return CountByStatus(DRAVOLIOSizeLayoutSourceContractStatus.Closed)
            End Get
        End Property

        Friend ReadOnly Property EngineOwnedItems As Integer
            Get
                Return CountByStatus(DRAVOLIOSizeLayoutSourceContractStatus.EngineOwned)
            End Get
        End Property

        Friend ReadOnly Property CompatibilityItems As Integer
            Get
                Return CountByStatus(DRAVOLIOSizeLayoutSourceContractStatus.CompatibilityAllowed)
            End Get
        End Property

        Friend ReadOnly Property PendingReviewItems As Integer
            Get
                Return CountByStatus(DRAVOLIOSizeLayoutSourceContractStatus.PendingReview)
            End Get
        End Property

        ''' <summary>
        ''' Closed, EngineOwned and CompatibilityAllowed items all allow lockdown, so only a
        ''' PendingReview item makes this False. An empty report is closed.
        ''' </summary>
        Friend ReadOnly Property IsClosedForFinalLockdown As Boolean
            Get
                Return PendingReviewItems = 0
            End Get
        End Property

        ''' <summary>
        ''' This needs no null check because the constructor has already filtered out null items.
        ''' </summary>
        Private Function CountByStatus(status As DRAVOLIOSizeLayoutSourceContractStatus) As Integer
            Dim count As Integer = 0

            For Each item In _items
                If item.Status = status Then count += 1
            Next

            Return count
        End Function

    End Class

End Namespace
