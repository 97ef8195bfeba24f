' Holds per-slot state and three independent counters. The constructor creates a slot state for
' each DRAVOLIOFloatSlot value, and GetSlotState returns those shared instances. NextHandleId,
' NextGeneration and NextQueueSequence each count upward from 1 on their own.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic

Namespace ZenleNor.FloatRuntime

''' <summary>
'''
''' DRAVOLIOFloatRuntimeState
''' 浮窗运行期共享状态。
'''
''' 职责：
''' 1. 统一保存所有槽位的运行期状态；
''' 2. 为 Coordinator 提供唯一状态容器，避免散落实例字段；
''' 3. 为生成句柄、generation 与 queue sequence 提供统一入口；
''' 4. 保持运行期状态结构稳定，供策略、输入和布局复用。
'''
''' 说明：
''' - 本类型属于 Runtime 层，仅供 DRAVOLIOFloatCoordinator 与少量运行期组件使用；
''' - 本类型不直接操作窗口和控件；
''' - 本类型不判断策略是否允许，策略交给 PolicyEngine；
''' - 本类型只负责共享状态、槽位容器和编号分配。
'''
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatRuntimeState

    ''' <summary>
    ''' 所有槽位状态容器。
    ''' </summary>
    Private ReadOnly _slotStates As Dictionary(Of DRAVOLIOFloatSlot, DRAVOLIOFloatSlotState) =
        New Dictionary(Of DRAVOLIOFloatSlot, DRAVOLIOFloatSlotState)()

    ''' <summary>
    ''' Each counter is incremented before it is returned, so the first call returns 1; e.g.
    ''' NextQueueSequence yields 1, 2, 3, which meets DRAVOLIOFloatQueueItem's rule that a sequence
    ''' be greater than 0.
    ''' </summary>
    Private _nextHandleId As Long = 0L

    Private _nextGeneration As Long = 0L

    Private _nextQueueSequence As Long = 0L

    ''' <summary>
    ''' Nothing in this class locks this object; the counters and the dictionary do no locking of
    ''' their own.
    ''' </summary>
    Friend ReadOnly Property SyncRoot As New Object()

    Friend Sub New()

        ' Filling in every enum value up front means GetSlotState normally returns an existing
        ' instance, so repeated lookups for a slot share its Current and its queue.
        Dim allSlots As DRAVOLIOFloatSlot() = CType([Enum].GetValues(GetType(DRAVOLIOFloatSlot)), DRAVOLIOFloatSlot())

        For Each slot As DRAVOLIOFloatSlot In allSlots
            _slotStates(slot) = New DRAVOLIOFloatSlotState(slot)
        Next
    End Sub

    ''' <summary>
    ''' 获取指定槽位的运行期状态。
    ''' </summary>
    Friend Function GetSlotState(slot As DRAVOLIOFloatSlot) As DRAVOLIOFloatSlotState

        Dim state As DRAVOLIOFloatSlotState = Nothing

        ' Reached only for a slot value outside the enumerated set, such as an integer cast to the
        ' enum; the new state is stored so later calls get the same instance.
        If Not _slotStates.TryGetValue(slot, state) Then

            ' 极端情况下允许懒加载，避免后续扩展因未初始化导致空引用。
            state = New DRAVOLIOFloatSlotState(slot)
            _slotStates(slot) = state
        End If

        Return state
    End Function

    ''' <summary>
    ''' 获取所有槽位状态。
    ''' </summary>
    Friend Function GetAllSlotStates() As IReadOnlyList(Of DRAVOLIOFloatSlotState)

        ' Builds a new list on each call, so a returned view misses slots added later by
        ' GetSlotState, though the state objects in it are the shared ones.
        Dim result As New List(Of DRAVOLIOFloatSlotState)()

        For Each pair As KeyValuePair(Of DRAVOLIOFloatSlot, DRAVOLIOFloatSlotState) In _slotStates
            result.Add(pair.Value)
        Next

        Return result.AsReadOnly()
    End Function

    ''' <summary>
    ''' 生成下一个浮窗句柄序列号。
    ''' </summary>
    Friend Function NextHandleId() As Long
        _nextHandleId += 1L
        Return _nextHandleId
    End Function

    ''' <summary>
    ''' 生成下一个 generation 序列号。
    ''' </summary>
    Friend Function NextGeneration() As Long
        _nextGeneration += 1L
        Return _nextGeneration
    End Function

    ''' <summary>
    ''' 生成下一个排队顺序号。
    ''' </summary>
    Friend Function NextQueueSequence() As Long
        _nextQueueSequence += 1L
        Return _nextQueueSequence
    End Function

End Class

End Namespace
