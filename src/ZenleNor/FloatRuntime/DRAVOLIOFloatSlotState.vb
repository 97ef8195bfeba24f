Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic

Namespace ZenleNor.FloatRuntime

''' <summary>
'''
''' DRAVOLIOFloatSlotState
''' 浮窗槽位运行期状态。
'''
''' 职责：
''' 1. 为单个槽位保存当前生命周期实例；
''' 2. 保留单槽排队容器入口；
''' 3. 作为 Coordinator / RuntimeState 使用的最小槽位状态壳；
''' 4. 保持槽位状态可扩展，但不操作 Host 与控件表现。
'''
''' 说明：
''' - 本类型位于 Runtime 层，不依赖 UI 控件；
''' - 本类型只表达状态，不负责排队业务；
''' - 本类型不直接操作窗口；
''' - 本类型不判断策略，策略由 PolicyEngine 实现。
'''
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatSlotState

    ''' <summary>
    ''' A plain FIFO with no capacity limit.
    ''' </summary>
    Private ReadOnly _queue As New System.Collections.Generic.Queue(Of DRAVOLIOFloatQueueItem)()

    ''' <summary>
    ''' 槽位类型。
    ''' </summary>
    Friend ReadOnly Property Slot As DRAVOLIOFloatSlot

    ''' <summary>
    ''' 当前槽位实例。
    ''' </summary>
    Friend Property Current As DRAVOLIOFloatLifecycleRecord

    ''' <summary>
    ''' 排队容器。
    ''' </summary>
    Friend ReadOnly Property Queue As System.Collections.Generic.Queue(Of DRAVOLIOFloatQueueItem)
        Get
            ' Returns the live queue itself. Writing to it directly bypasses the null check in
            ' Enqueue.
            Return _queue
        End Get
    End Property

    ''' <summary>
    ''' 是否存在当前实例。
    ''' </summary>
    Friend ReadOnly Property HasCurrent As Boolean
        Get
            ' A record in Closing still occupies the slot. Only Closed, Disposed or a missing
            ' record frees it.
            Return Current IsNot Nothing AndAlso
                   Current.State <> DRAVOLIOFloatLifecycleState.Closed AndAlso
                   Current.State <> DRAVOLIOFloatLifecycleState.Disposed
        End Get
    End Property

    ''' <summary>
    ''' 当前排队数量。
    ''' </summary>
    Friend ReadOnly Property QueueCount As Integer
        Get
            Return _queue.Count
        End Get
    End Property

    ''' <summary>
    ''' 创建槽位状态。
    ''' </summary>
    ''' <param name="slot">槽位。</param>
    Friend Sub New(slot As DRAVOLIOFloatSlot)

        _Slot = slot
    End Sub

    ''' <summary>
    ''' 将一个排队节点加入队尾。
    ''' </summary>
    ''' <param name="item">排队节点。</param>
    Friend Sub Enqueue(item As DRAVOLIOFloatQueueItem)

        If item Is Nothing Then
            Throw New ArgumentNullException(NameOf(item))
        End If

        _queue.Enqueue(item)
    End Sub

    ''' <summary>
    ''' 尝试从队首取出一个排队节点。
    ''' </summary>
    ''' <param name="item">输出参数。</param>
    ''' <returns>成功返回 True；队列为空返回 False。</returns>
    Friend Function TryDequeue(ByRef item As DRAVOLIOFloatQueueItem) As Boolean

        ' Cleared first, so a False result always comes with item = Nothing.
        item = Nothing

        If _queue.Count = 0 Then
            Return False
        End If

        item = _queue.Dequeue()
        Return True
    End Function

    ''' <summary>
    ''' 清空当前槽位全部排队节点。
    ''' </summary>
    Friend Sub ClearQueue()
        ' Drops the queued requests without touching Current.
        _queue.Clear()
    End Sub
End Class

End Namespace
