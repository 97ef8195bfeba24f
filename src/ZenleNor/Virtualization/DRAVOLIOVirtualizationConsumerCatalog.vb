' Declares the fixed set of controls that consume the shared virtualization controller, and the
' immutable record that describes each one. The catalog builds its list once in a shared read-only
' field and returns that same instance from GetCurrentConsumers. When a binding is built, its
' constructor trims the id and display name and normalizes the composed-through ids. Its derived
' properties then classify the integration stage and check structural validity from those stored
' values alone.
Namespace ZenleNor.Virtualization
''' <summary>
''' Fixed registry of the controls that drive the shared virtualization controller. The list is
''' built once when the type is first used and cannot be changed. The last entry is not written out
''' here; it is whatever DRAVOLIOFileExplorerVirtualizationCompositionAudit.CreateConsumerBinding
''' returns.
''' </summary>
Friend NotInheritable Class DRAVOLIOVirtualizationConsumerCatalog
    ''' <summary>
    ''' Six entries are written out in full. All six use the Vertical axis, set every ownership and
    ''' requirement flag to True and use the ActiveSharedControllerConsumer stage. Each therefore
    ''' meets every clause of IsStructurallyValid. They differ in kind and extent strategy: the tree
    ''' uses HierarchicalVisibleProjection, the tile box uses TileGridMeasuredCells, and the rest
    ''' use EstimatedWithMeasuredOverrides. Wrapping the array in a ReadOnlyCollection stops callers
    ''' from replacing entries through the returned list.
    ''' </summary>
    Private Shared ReadOnly CurrentConsumerBindings As IReadOnlyList(Of DRAVOLIOVirtualizationConsumerBinding) = _
        New ObjectModel.ReadOnlyCollection(Of DRAVOLIOVirtualizationConsumerBinding)( _
            New DRAVOLIOVirtualizationConsumerBinding() { _
                New DRAVOLIOVirtualizationConsumerBinding( _
                    "DRAVOLIOListBox", _
                    "DRAVOLIOListBox compact text list", _
                    GetType(ZenleNor.Components.DRAVOLIOListBox), _
                    DRAVOLIOVirtualizationConsumerKind.LinearTextList, _
                    DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer, _
                    DRAVOLIOVirtualizationAxis.Vertical, _
                    scrollRemainsConsumerOwned:=True, _
                    layoutRemainsConsumerOwned:=True, _
                    selectionRemainsConsumerOwned:=True, _
                    consumesSharedController:=True, _
                    extentStrategy:=DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides, _
                    requiresAutoInvalidationCoordinator:=True, _
                    requiresConsumerBoundaryAudit:=True), _
                New DRAVOLIOVirtualizationConsumerBinding( _
                    "DRAVOLIOListView", _
                    "DRAVOLIOListView multi-mode item list", _
                    GetType(ZenleNor.Components.DRAVOLIOListView), _
                    DRAVOLIOVirtualizationConsumerKind.MultiModeItemList, _
                    DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer, _
                    DRAVOLIOVirtualizationAxis.Vertical, _
                    scrollRemainsConsumerOwned:=True, _
                    layoutRemainsConsumerOwned:=True, _
                    selectionRemainsConsumerOwned:=True, _
                    consumesSharedController:=True, _
                    extentStrategy:=DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides, _
                    requiresAutoInvalidationCoordinator:=True, _
                    requiresConsumerBoundaryAudit:=True), _
                New DRAVOLIOVirtualizationConsumerBinding( _
                    "DRAVOLIODataGrid", _
                    "DRAVOLIODataGrid tabular data surface", _
                    GetType(ZenleNor.Components.DRAVOLIODataGrid), _
                    DRAVOLIOVirtualizationConsumerKind.TabularDataGrid, _
                    DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer, _
                    DRAVOLIOVirtualizationAxis.Vertical, _
                    scrollRemainsConsumerOwned:=True, _
                    layoutRemainsConsumerOwned:=True, _
                    selectionRemainsConsumerOwned:=True, _
                    consumesSharedController:=True, _
                    extentStrategy:=DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides, _
                    requiresAutoInvalidationCoordinator:=True, _
                    requiresConsumerBoundaryAudit:=True), _
                New DRAVOLIOVirtualizationConsumerBinding( _
                    "DRAVOLIOTreeView", _
                    "DRAVOLIOTreeView hierarchical visible-node list", _
                    GetType(ZenleNor.Components.DRAVOLIOTreeView), _
                    DRAVOLIOVirtualizationConsumerKind.HierarchicalTree, _
                    DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer, _
                    DRAVOLIOVirtualizationAxis.Vertical, _
                    scrollRemainsConsumerOwned:=True, _
                    layoutRemainsConsumerOwned:=True, _
                    selectionRemainsConsumerOwned:=True, _
                    consumesSharedController:=True, _
                    extentStrategy:=DRAVOLIOVirtualizationExtentStrategy.HierarchicalVisibleProjection, _
                    requiresAutoInvalidationCoordinator:=True, _
                    requiresConsumerBoundaryAudit:=True), _
                New DRAVOLIOVirtualizationConsumerBinding( _
                    "DRAVOLIOTileBox", _
                    "DRAVOLIOTileBox tiled item surface", _
                    GetType(ZenleNor.Components.DRAVOLIOTileBox), _
                    DRAVOLIOVirtualizationConsumerKind.TileSurface, _
                    DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer, _
                    DRAVOLIOVirtualizationAxis.Vertical, _
                    scrollRemainsConsumerOwned:=True, _
                    layoutRemainsConsumerOwned:=True, _
                    selectionRemainsConsumerOwned:=True, _
                    consumesSharedController:=True, _
                    extentStrategy:=DRAVOLIOVirtualizationExtentStrategy.TileGridMeasuredCells, _
                    requiresAutoInvalidationCoordinator:=True, _
                    requiresConsumerBoundaryAudit:=True), _
                New DRAVOLIOVirtualizationConsumerBinding( _
                    "DRAVOLIODropDownListFloatContent", _
                    "DRAVOLIODropDownListFloatContent popup item list", _
                    GetType(ZenleNor.Components.ListPopup.DRAVOLIODropDownListFloatContent), _
                    DRAVOLIOVirtualizationConsumerKind.PopupList, _
                    DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer, _
                    DRAVOLIOVirtualizationAxis.Vertical, _
                    scrollRemainsConsumerOwned:=True, _
                    layoutRemainsConsumerOwned:=True, _
                    selectionRemainsConsumerOwned:=True, _
                    consumesSharedController:=True, _
                    extentStrategy:=DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides, _
                    requiresAutoInvalidationCoordinator:=True, _
                    requiresConsumerBoundaryAudit:=True), _
                ZenleNor.Components.DRAVOLIOFileExplorerVirtualizationCompositionAudit.CreateConsumerBinding()})

    ''' <summary>
    ''' The private constructor prevents instances, because the catalog is used only through its
    ''' shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the shared list itself rather than a copy, so every caller sees the same seven
    ''' bindings in declaration order.
    ''' </summary>
    Friend Shared Function GetCurrentConsumers() As IReadOnlyList(Of DRAVOLIOVirtualizationConsumerBinding)
        Return CurrentConsumerBindings
    End Function
End Class

#Region "Virtualization infrastructure consumer binding"

''' <summary>
''' Immutable description of one control's link to the shared virtualization controller: its
''' identity, its type, its integration stage and the flags that say which concerns the control
''' keeps for itself.
''' </summary>
Friend NotInheritable Class DRAVOLIOVirtualizationConsumerBinding
    ''' <summary>
    ''' Normalized copy of the composed-through ids. It is never Nothing; with no input it is an
    ''' empty list.
    ''' </summary>
    Private ReadOnly _composedThroughConsumerIds As IReadOnlyList(Of String)

    ''' <summary>
    ''' The optional consumesSharedController defaults to False. A binding that omits it is
    ''' therefore never reported as an active or composed shared-controller consumer, whatever stage
    ''' it is given.
    ''' </summary>
    Friend Sub New(
        ByVal id As String,
        ByVal displayName As String,
        ByVal consumerType As Type,
        ByVal kind As DRAVOLIOVirtualizationConsumerKind,
        ByVal stage As DRAVOLIOVirtualizationIntegrationStage,
        ByVal recommendedAxis As DRAVOLIOVirtualizationAxis,
        ByVal scrollRemainsConsumerOwned As Boolean,
        ByVal layoutRemainsConsumerOwned As Boolean,
        ByVal selectionRemainsConsumerOwned As Boolean,
        Optional ByVal consumesSharedController As Boolean = False,
        Optional ByVal extentStrategy As DRAVOLIOVirtualizationExtentStrategy = DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides,
        Optional ByVal requiresAutoInvalidationCoordinator As Boolean = True,
        Optional ByVal requiresConsumerBoundaryAudit As Boolean = True,
        Optional ByVal composedThroughConsumerIds As IEnumerable(Of String) = Nothing)

        ' A Nothing or whitespace id or display name becomes an empty string, which
        ' IsStructurallyValid then rejects.
        Me.Id = If(id, String.Empty).Trim()
        Me.DisplayName = If(displayName, String.Empty).Trim()
        ' The type is stored as given and may be Nothing. IsStructurallyValid is what catches a
        ' missing type.
        Me.ConsumerType = consumerType
        Me.Kind = kind
        Me.Stage = stage
        Me.RecommendedAxis = recommendedAxis
        Me.ScrollRemainsConsumerOwned = scrollRemainsConsumerOwned
        Me.LayoutRemainsConsumerOwned = layoutRemainsConsumerOwned
        Me.SelectionRemainsConsumerOwned = selectionRemainsConsumerOwned
        Me.ConsumesSharedController = consumesSharedController
        Me.ExtentStrategy = extentStrategy
        Me.RequiresAutoInvalidationCoordinator = requiresAutoInvalidationCoordinator
        Me.RequiresConsumerBoundaryAudit = requiresConsumerBoundaryAudit
        ' The ids go through NormalizeComposedThroughConsumerIds, so the stored list holds no
        ' blanks and no duplicates, whatever the caller passed.
        Me._composedThroughConsumerIds = NormalizeComposedThroughConsumerIds(composedThroughConsumerIds)
    End Sub

    Friend ReadOnly Property Id As String

    Friend ReadOnly Property DisplayName As String

    Friend ReadOnly Property ConsumerType As Type

    Friend ReadOnly Property Kind As DRAVOLIOVirtualizationConsumerKind

    Friend ReadOnly Property Stage As DRAVOLIOVirtualizationIntegrationStage

    Friend ReadOnly Property RecommendedAxis As DRAVOLIOVirtualizationAxis

    Friend ReadOnly Property ScrollRemainsConsumerOwned As Boolean

    Friend ReadOnly Property LayoutRemainsConsumerOwned As Boolean

    Friend ReadOnly Property SelectionRemainsConsumerOwned As Boolean

    Friend ReadOnly Property ConsumesSharedController As Boolean

    Friend ReadOnly Property ExtentStrategy As DRAVOLIOVirtualizationExtentStrategy

    Friend ReadOnly Property RequiresAutoInvalidationCoordinator As Boolean

    Friend ReadOnly Property RequiresConsumerBoundaryAudit As Boolean

    Friend ReadOnly Property ComposedThroughConsumerIds As IReadOnlyList(Of String)
        Get
            Return Me._composedThroughConsumerIds
        End Get
    End Property

    ''' <summary>
    ''' All three conditions must hold. A binding with the Composed stage but no composed-through
    ''' ids is not composed, and it then fails the last clause of IsStructurallyValid.
    ''' </summary>
    Friend ReadOnly Property IsComposedSharedControllerConsumer As Boolean
        Get
            Return Me.ConsumesSharedController AndAlso
                Me.Stage = DRAVOLIOVirtualizationIntegrationStage.ComposedSharedControllerConsumer AndAlso
                Me._composedThroughConsumerIds.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Accepts either the Active or the Composed stage, but only when ConsumesSharedController is
    ''' True. Unlike IsComposedSharedControllerConsumer, it does not look at the composed-through
    ''' ids.
    ''' </summary>
    Friend ReadOnly Property IsActiveOrComposedSharedControllerConsumer As Boolean
        Get
            Return Me.ConsumesSharedController AndAlso
                (Me.Stage = DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer OrElse
                 Me.Stage = DRAVOLIOVirtualizationIntegrationStage.ComposedSharedControllerConsumer)
        End Get
    End Property

    ''' <summary>
    ''' Requires non-empty id and name, a type, and every ownership and requirement flag set to
    ''' True. Enum.IsDefined rejects extent strategy values cast from integers that match no member.
    ''' The final clause lets non-composed stages pass, but a Composed stage must also satisfy
    ''' IsComposedSharedControllerConsumer.
    ''' </summary>
    Friend ReadOnly Property IsStructurallyValid As Boolean
        Get
            Return Me.Id.Length > 0 AndAlso
                   Me.DisplayName.Length > 0 AndAlso
                   Me.ConsumerType IsNot Nothing AndAlso
                   Me.ScrollRemainsConsumerOwned AndAlso
                   Me.LayoutRemainsConsumerOwned AndAlso
                   Me.SelectionRemainsConsumerOwned AndAlso
                   Me.RequiresAutoInvalidationCoordinator AndAlso
                   Me.RequiresConsumerBoundaryAudit AndAlso
                   [Enum].IsDefined(GetType(DRAVOLIOVirtualizationExtentStrategy), Me.ExtentStrategy) AndAlso
                   (Me.Stage <> DRAVOLIOVirtualizationIntegrationStage.ComposedSharedControllerConsumer OrElse Me.IsComposedSharedControllerConsumer)
        End Get
    End Property

    ''' <summary>
    ''' Normalizes the ids while keeping the order of first occurrence. For example, " A", "A", "",
    ''' Nothing and "b" become "A" and "b".
    ''' </summary>
    Private Shared Function NormalizeComposedThroughConsumerIds(ByVal ids As IEnumerable(Of String)) As IReadOnlyList(Of String)
        Dim normalized As New List(Of String)()

        If ids IsNot Nothing Then
            For Each id As String In ids
                ' Nothing entries become empty strings and are then skipped, along with
                ' whitespace-only ones.
                Dim normalizedId As String = If(id, String.Empty).Trim()

                If normalizedId.Length = 0 Then
                    Continue For
                End If

                ' List.Contains uses String equality, which is ordinal and case-sensitive, so "A"
                ' and "a" are both kept.
                If Not normalized.Contains(normalizedId) Then
                    normalized.Add(normalizedId)
                End If
            Next
        End If

        ' Even Nothing or all-blank input yields an empty read-only list, so callers can read
        ' Count without a null check.
        Return New ObjectModel.ReadOnlyCollection(Of String)(normalized.ToArray())
    End Function
End Class

#End Region

End Namespace
