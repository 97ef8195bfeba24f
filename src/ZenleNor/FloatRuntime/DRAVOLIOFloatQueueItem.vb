Option Strict On
Option Explicit On
Option Infer Off

Imports System

Namespace ZenleNor.FloatRuntime
''' <summary>
'''
''' DRAVOLIOFloatQueueItem
''' 浮窗排队请求节点。
'''
''' 职责：
''' 1. 表示一个已准入但当前槽位不可立即展示的浮窗请求；
''' 2. 保存已完成解析的请求副本，避免重复依赖 Registry 与默认值推断；
''' 3. 为 FIFO 队列、全局清理与状态统计提供统一数据节点；
''' 4. 为 Coordinator 提供单一排队请求对象，降低入队与出队逻辑耦合。
'''
''' 说明：
''' - 本类型位于 Models 层，不依赖 UI 控件；
''' - 本类型不直接管理队列，只保存排队所需的数据；
''' - 排队顺序由 Sequence 与 CreatedUtc 共同辅助表达；
''' - 不处理优先级队列与跨槽调度。
'''
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatQueueItem

    ''' <summary>
    ''' 排队顺序号。
    ''' </summary>
    Friend ReadOnly Property Sequence As Long

    ''' <summary>
    ''' 入队时间。
    ''' 用于调试与统计。
    ''' </summary>
    Friend ReadOnly Property CreatedUtc As DateTime

    ''' <summary>
    ''' 已完成解析的请求。
    ''' </summary>
    Friend ReadOnly Property ResolvedRequest As DRAVOLIOFloatResolvedRequest

    ''' <summary>
    ''' 创建排队请求节点。
    ''' </summary>
    ''' <param name="sequence">排队顺序号。</param>
    ''' <param name="resolvedRequest">已完成解析的请求。</param>
    Friend Sub New(sequence As Long,
                   resolvedRequest As DRAVOLIOFloatResolvedRequest)

        ' 排队顺序号必须是正数，否则 FIFO 语义不完整。
        If sequence <= 0L Then
            ' Zero and negative values are rejected. This matches RuntimeState.NextQueueSequence,
            ' whose first value is 1.
            Throw New ArgumentOutOfRangeException(NameOf(sequence))
        End If

        ' 排队节点必须绑定一个已完成解析的请求。
        If resolvedRequest Is Nothing Then
            Throw New ArgumentNullException(NameOf(resolvedRequest))
        End If

        _Sequence = sequence
        ' The time is taken when the node is built, not when the original request was issued.
        _CreatedUtc = DateTime.UtcNow
        _ResolvedRequest = resolvedRequest
    End Sub

End Class
End Namespace
