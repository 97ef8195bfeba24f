' Holds the mutable state of one float instance. The handle and resolved request are fixed at
' construction. The lifecycle state is mirrored into the handle, and the Open, Closing and Closed
' timestamps are recorded on first entry. The record also carries the final result, the close
' reason and the current transition visual. SetState keeps the record and its handle in step,
' while every transition setter sends its values through per-field clamps, so readers get finite,
' bounded values except for the NaN origin that means no pointer anchor.
Option Strict On
Option Explicit On
Option Infer Off

Imports System

Namespace ZenleNor.FloatRuntime
''' <summary>
'''
''' DRAVOLIOFloatLifecycleRecord
''' 浮窗运行期生命周期记录。
'''
''' 职责：
''' 1. 代表一个浮窗实例从创建到关闭的完整生命周期；
''' 2. 持有 Handle、ResolvedRequest、Result、CloseReason、State 以及关键时间戳；
''' 3. 作为 Coordinator / Runtime 内部传递“当前浮窗实例”的统一记录对象。
'''
''' 说明：
''' - DRAVOLIOFloatHandle 是对外暴露的稳定句柄；
''' - DRAVOLIOFloatLifecycleRecord 是内部完整状态对象；
'''
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatLifecycleRecord

    ''' <summary>
    ''' Fixed at construction; State starts from this handle's LifecycleStateCore, and every later
    ''' SetState is pushed back into it.
    ''' </summary>
    Friend ReadOnly Property Handle As DRAVOLIOFloatHandle

    Friend ReadOnly Property ResolvedRequest As DRAVOLIOFloatResolvedRequest

    ''' <summary>
    ''' Starts as None, and SetResult folds a Nothing result into None, so callers that go through
    ''' SetResult never leave this as Nothing.
    ''' </summary>
    Friend Property Result As DRAVOLIOFloatResult = DRAVOLIOFloatResult.None

    Friend Property CloseReason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic

    Friend Property State As DRAVOLIOFloatLifecycleState

    Friend ReadOnly Property CreatedUtc As DateTime

    ''' <summary>
    ''' Each of these timestamps stays Nothing until SetState first enters the matching state, and
    ''' entering that state again does not overwrite it.
    ''' </summary>
    Friend Property OpenedUtc As DateTime?

    Friend Property ClosingUtc As DateTime?

    Friend Property ClosedUtc As DateTime?

    ''' <summary>
    ''' 当前过渡透明度倍率。
    ''' 只代表生命周期附加的视觉表现，不改变浮窗显示策略。
    ''' </summary>
    Friend Property TransitionOpacity As Single = 1.0F

    ''' <summary>
    ''' 当前过渡缩放倍率。
    ''' 由 Transition Tick 驱动，最终由 Host 应用到浮窗面根节点包装。
    ''' </summary>
    Friend Property TransitionScale As Single = 1.0F

    ''' <summary>
    ''' 当前过渡水平偏移，单位为物理像素。
    ''' 正数表示向右，负数表示向左。
    ''' </summary>
    Friend Property TransitionOffsetXPx As Single = 0.0F

    ''' <summary>
    ''' 当前过渡垂直偏移，单位为物理像素。
    ''' 正数表示向下，负数表示向上。
    ''' </summary>
    Friend Property TransitionOffsetYPx As Single = 0.0F

    ''' <summary>
    ''' 可选首次动效锚点 X。
    ''' NaN 表示不使用鼠标锚点，回退到浮窗锚点。
    ''' </summary>
    Friend Property TransitionOriginXPx As Single = Single.NaN

    ''' <summary>
    ''' 可选首次动效锚点 Y。
    ''' NaN 表示不使用鼠标锚点，回退到浮窗锚点。
    ''' </summary>
    Friend Property TransitionOriginYPx As Single = Single.NaN

    ''' <summary>
    ''' 是否存在实际需要应用的过渡视觉。
    ''' </summary>
    Friend Property HasActiveTransitionVisual As Boolean

    ''' <summary>
    ''' Both arguments are required; Nothing for either throws ArgumentNullException before any
    ''' field is assigned.
    ''' </summary>
    Friend Sub New(handle As DRAVOLIOFloatHandle, resolvedRequest As DRAVOLIOFloatResolvedRequest)

        If handle Is Nothing Then
            Throw New ArgumentNullException(NameOf(handle))
        End If

        If resolvedRequest Is Nothing Then
            Throw New ArgumentNullException(NameOf(resolvedRequest))
        End If

        ' 生命周期记录必须绑定到一个实际句柄。
        _Handle = handle

        ' 生命周期记录必须绑定到一次已完成解析的请求。
        _ResolvedRequest = resolvedRequest

        ' 初始状态以 Handle 当前状态为准。
        State = handle.LifecycleStateCore

        ' 记录创建时间，便于后续排障与生命周期跟踪。
        _CreatedUtc = DateTime.UtcNow
    End Sub

    ''' <summary>
    ''' 设置当前生命周期状态。
    ''' 不直接操作 Slot，只同步更新 Handle 与关键时间字段。
    ''' </summary>
    Friend Sub SetState(state As DRAVOLIOFloatLifecycleState)

        ' 记录层同步保存最新状态，便于 Coordinator 与后续调试观察。
        Me.State = state

        ' 同步更新 Handle 的对外可见状态。
        Handle.SetState(state)

        ' Only the first entry into Open, Closing or Closed is stamped; e.g. Open at t1 and Open
        ' again at t2 leaves OpenedUtc at t1. Any other state updates State and the handle but
        ' touches no timestamp.
        Select Case state

            Case DRAVOLIOFloatLifecycleState.Open
                If Not OpenedUtc.HasValue Then
                    OpenedUtc = DateTime.UtcNow
                End If

            Case DRAVOLIOFloatLifecycleState.Closing
                If Not ClosingUtc.HasValue Then
                    ClosingUtc = DateTime.UtcNow
                End If

            Case DRAVOLIOFloatLifecycleState.Closed
                If Not ClosedUtc.HasValue Then
                    ClosedUtc = DateTime.UtcNow
                End If

        End Select
    End Sub

    ''' <summary>
    ''' 设置最终结果与关闭原因。
    ''' </summary>
    ''' <param name="result">最终结果对象，可为 Nothing。</param>
    ''' <param name="closeReason">关闭原因。</param>
    Friend Sub SetResult(result As DRAVOLIOFloatResult,
                         closeReason As DRAVOLIOFloatCloseReason)

        ' 统一将空结果折叠为 None，避免后续调用侧反复判空。
        Me.Result = If(result, DRAVOLIOFloatResult.None)

        ' 记录本实例结束原因。
        Me.CloseReason = closeReason
    End Sub

    ' 过渡视觉只保存在 LifecycleRecord 内，由 Coordinator / Runtime 同步写入，
    ' 供 Presenter 在收口时消费，避免渲染过程直接拥有运行期状态。
    ''' <summary>
    ''' 设置过渡视觉状态。
    ''' </summary>
    ''' <param name="opacity">透明度倍率。</param>
    ''' <param name="scale">缩放倍率。</param>
    ''' <param name="offsetXPx">水平偏移。</param>
    ''' <param name="offsetYPx">垂直偏移。</param>
    ''' <param name="isActive">是否存在实际过渡。</param>
    Friend Sub SetTransitionVisual(opacity As Single,
                                   scale As Single,
                                   offsetXPx As Single,
                                   offsetYPx As Single,
                                   isActive As Boolean)

        ' 目的：批量保存当前过渡关键帧的视觉参数。
        ' 结果：异常取值会被收口到安全范围。
        SetTransitionVisual(opacity, scale, offsetXPx, offsetYPx, isActive, Single.NaN, Single.NaN)
    End Sub

    ''' <summary>
    ''' Each value is clamped on its own and isActive is stored as given, so
    ''' HasActiveTransitionVisual is not derived from the values; identity values with isActive True
    ''' still mark the transition active.
    ''' </summary>
    Friend Sub SetTransitionVisual(opacity As Single,
                                   scale As Single,
                                   offsetXPx As Single,
                                   offsetYPx As Single,
                                   isActive As Boolean,
                                   originXPx As Single,
                                   originYPx As Single)
        ' Opacity goes to 0..1, and a non-finite value becomes 1; e.g. -0.2 becomes 0 and 1.5
        ' becomes 1.
        TransitionOpacity = Clamp01(opacity)
        TransitionScale = ClampScale(scale)
        TransitionOffsetXPx = ClampOffset(offsetXPx)
        TransitionOffsetYPx = ClampOffset(offsetYPx)
        TransitionOriginXPx = ClampOrigin(originXPx)
        TransitionOriginYPx = ClampOrigin(originYPx)
        HasActiveTransitionVisual = isActive
    End Sub

    ''' <summary>
    ''' 清空过渡视觉状态。
    ''' 调用点：过渡完成、关闭释放或没有动画入口时。
    ''' </summary>
    Friend Sub ClearTransitionVisual()
        ' Restores the same values the properties start with: full opacity, scale 1, zero offsets,
        ' NaN origins, inactive.
        SetTransitionVisual(1.0F, 1.0F, 0.0F, 0.0F, False, Single.NaN, Single.NaN)
    End Sub

    Private Shared Function Clamp01(value As Single) As Single
        ' Non-finite input falls back to 1 rather than 0, so a bad value leaves the float visible
        ' instead of hiding it.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
            Return 1.0F
        End If

        If value < 0.0F Then
            Return 0.0F
        End If

        If value > 1.0F Then
            Return 1.0F
        End If

        Return value
    End Function

    ''' <summary>
    ''' Scale is held to 0.85..1.1, and non-finite input becomes 1; e.g. 0.5 becomes 0.85 and 1.3
    ''' becomes 1.1.
    ''' </summary>
    Private Shared Function ClampScale(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
            Return 1.0F
        End If

        If value < 0.85F Then
            Return 0.85F
        End If

        If value > 1.1F Then
            Return 1.1F
        End If

        Return value
    End Function

    ''' <summary>
    ''' Unlike the other clamps, a non-finite origin stays NaN, which is the marker for falling back
    ''' to the float's own anchor; finite values are limited to ±1,000,000 px.
    ''' </summary>
    Private Shared Function ClampOrigin(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
            Return Single.NaN
        End If

        If value < -1000000.0F Then
            Return -1000000.0F
        End If

        If value > 1000000.0F Then
            Return 1000000.0F
        End If

        Return value
    End Function

    ''' <summary>
    ''' Offsets are limited to ±128 px, and non-finite input becomes 0; e.g. 200 becomes 128 and
    ''' -300 becomes -128.
    ''' </summary>
    Private Shared Function ClampOffset(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
            Return 0.0F
        End If

        If value < -128.0F Then
            Return -128.0F
        End If

        If value > 128.0F Then
            Return 128.0F
        End If

        Return value
    End Function

End Class
End Namespace
