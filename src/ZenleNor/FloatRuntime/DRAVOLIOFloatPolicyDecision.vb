Option Strict On
Option Explicit On
Option Infer Off

Imports System

Namespace ZenleNor.FloatRuntime
''' <summary>
'''
''' DRAVOLIOFloatPolicyDecision
''' 浮窗策略判定结果。
'''
''' 职责：
''' 1. 表示策略层对当前请求的处理结论；
''' 2. 统一 Allowed / Action / Reason 三元语义；
''' 3. 为 PolicyEngine 与 Coordinator 联动提供稳定决策契约；
''' 4. 保持浮窗三策略裁决在 FloatRuntime 体系内闭环。
'''
''' 说明：
''' - 本类型位于 Models 层，不依赖 UI 控件；
''' - 本类型只表达策略结论，不直接修改运行期状态；
''' - PolicyEngine 负责生成本类型；
''' - Coordinator 负责消费本类型并执行真正的状态迁移。
'''
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatPolicyDecision

    ''' <summary>
    ''' 当前请求是否被允许继续。
    ''' </summary>
    Friend Property Allowed As Boolean

    ''' <summary>
    ''' 当前策略判定动作。
    ''' </summary>
    Friend Property Action As DRAVOLIOFloatPolicyAction

    ''' <summary>
    ''' 判定原因，用于日志、断言与排障。
    ''' </summary>
    Friend Property Reason As String = String.Empty

    ''' <summary>
    ''' 创建“允许执行”的策略决策。
    ''' </summary>
    ''' <param name="reason">允许原因。</param>
    Friend Shared Function Allow(Optional reason As String = "Allowed.") As DRAVOLIOFloatPolicyDecision
        ' When no reason is passed, the stored reason is "Allowed.".
        Return New DRAVOLIOFloatPolicyDecision() With {
            .Allowed = True,
            .Action = DRAVOLIOFloatPolicyAction.Allow,
            .Reason = NormalizeReason(reason)
        }
    End Function

    ''' <summary>
    ''' 创建“拒绝执行”的策略决策。
    ''' </summary>
    ''' <param name="reason">拒绝原因。</param>
    Friend Shared Function Reject(reason As String) As DRAVOLIOFloatPolicyDecision
        ' Reject is the only factory that sets Allowed to False. Queue, Replace,
        ' CloseSameOwnerThenShow and Reuse all report Allowed = True, so a consumer must read
        ' Action to tell them apart.
        Return New DRAVOLIOFloatPolicyDecision() With {
            .Allowed = False,
            .Action = DRAVOLIOFloatPolicyAction.Reject,
            .Reason = NormalizeReason(reason)
        }
    End Function

    ''' <summary>
    ''' 创建“排队执行”的策略决策。
    ''' </summary>
    ''' <param name="reason">排队原因。</param>
    Friend Shared Function Queue(reason As String) As DRAVOLIOFloatPolicyDecision
        Return New DRAVOLIOFloatPolicyDecision() With {
            .Allowed = True,
            .Action = DRAVOLIOFloatPolicyAction.Queue,
            .Reason = NormalizeReason(reason)
        }
    End Function

    ''' <summary>
    ''' 创建“取消挂起并替换当前浮窗”的策略决策。
    ''' </summary>
    ''' <param name="reason">替换原因。</param>
    Friend Shared Function Replace(reason As String) As DRAVOLIOFloatPolicyDecision
        Return New DRAVOLIOFloatPolicyDecision() With {
            .Allowed = True,
            .Action = DRAVOLIOFloatPolicyAction.Replace,
            .Reason = NormalizeReason(reason)
        }
    End Function

    ''' <summary>
    ''' 创建“先关闭同 Owner 浮窗，再立即展示当前请求”的策略决策。
    ''' </summary>
    ''' <param name="reason">判定原因。</param>
    Friend Shared Function CloseSameOwnerThenShow(reason As String) As DRAVOLIOFloatPolicyDecision
        Return New DRAVOLIOFloatPolicyDecision() With {
            .Allowed = True,
            .Action = DRAVOLIOFloatPolicyAction.CloseSameOwnerThenShow,
            .Reason = NormalizeReason(reason)
        }
    End Function

    ''' <summary>
    ''' 创建“复用已有浮窗实例，不再新建”的策略决策。
    ''' </summary>
    ''' <param name="reason">复用原因。</param>
    Friend Shared Function Reuse(reason As String) As DRAVOLIOFloatPolicyDecision
        Return New DRAVOLIOFloatPolicyDecision() With {
            .Allowed = True,
            .Action = DRAVOLIOFloatPolicyAction.Reuse,
            .Reason = NormalizeReason(reason)
        }
    End Function

    ''' <summary>
    ''' Nothing, "" and whitespace-only text all become String.Empty, so Reason from these factories
    ''' is never Nothing. Other text is trimmed, for example "  busy " becomes "busy".
    ''' </summary>
    Private Shared Function NormalizeReason(reason As String) As String

        ' 统一裁剪原因文本，避免将纯空白写入调试信息或日志。
        If String.IsNullOrWhiteSpace(reason) Then
            Return String.Empty
        End If

        Return reason.Trim()
    End Function

End Class
End Namespace
