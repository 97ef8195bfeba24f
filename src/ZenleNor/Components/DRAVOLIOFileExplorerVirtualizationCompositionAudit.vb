' Describes how the file explorer is registered with the shared virtualization layer.
' CreateConsumerBinding builds the explorer's consumer binding and lists the tree and list
' consumer ids as its dependencies. IsOfficialChildConsumerId accepts exactly those two ids. The
' class has only constants and shared members.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOFileExplorerVirtualizationCompositionAudit

        Friend Const ExplorerConsumerId As String = "DRAVOLIOFileExplorerView"
        Friend Const TreeConsumerId As String = "DRAVOLIOTreeView"
        Friend Const ListConsumerId As String = "DRAVOLIOListView"

        ''' <summary>
        ''' A read-only wrapper, so callers of the binding cannot change the dependency list.
        ''' </summary>
        Private Shared ReadOnly DependencyIds As IReadOnlyList(Of String) =
            New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(New String() {
                TreeConsumerId,
                ListConsumerId
            })

        ''' <summary>
        ''' A private constructor prevents instances.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function CreateConsumerBinding() As ZenleNor.Virtualization.DRAVOLIOVirtualizationConsumerBinding
            Return New ZenleNor.Virtualization.DRAVOLIOVirtualizationConsumerBinding(
                ExplorerConsumerId,
                "DRAVOLIOFileExplorerView composed file-navigation surface",
                GetType(DRAVOLIOFileExplorerView),
                ZenleNor.Virtualization.DRAVOLIOVirtualizationConsumerKind.FileExplorerSurface,
                ZenleNor.Virtualization.DRAVOLIOVirtualizationIntegrationStage.ComposedSharedControllerConsumer,
                ZenleNor.Virtualization.DRAVOLIOVirtualizationAxis.Vertical,
                True,
                True,
                True,
                True,
                ZenleNor.Virtualization.DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides,
                True,
                True,
                DependencyIds)
        End Function

        ''' <summary>
        ''' Matching is ordinal and case-sensitive, so "dravoliotreeview" or Nothing returns False.
        ''' </summary>
        Friend Shared Function IsOfficialChildConsumerId(id As String) As Boolean
            If String.Equals(id, TreeConsumerId, StringComparison.Ordinal) Then Return True
            If String.Equals(id, ListConsumerId, StringComparison.Ordinal) Then Return True
            Return False
        End Function

    End Class

End Namespace
