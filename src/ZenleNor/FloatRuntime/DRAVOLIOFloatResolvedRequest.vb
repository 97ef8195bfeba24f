' Merges a caller's request with a descriptor's defaults into one record used downstream. Create
' rejects Nothing for either input and works on descriptor.Clone() and request.CloneShallow()
' instead of the passed instances. For each setting it takes the request's value when one is
' supplied and otherwise uses the descriptor's default.
Option Strict On
Option Explicit On
Option Infer Off

Imports System

Namespace ZenleNor.FloatRuntime
''' <summary>
'''
''' DRAVOLIOFloatResolvedRequest
''' 已解析浮窗请求。
'''
''' 职责：
''' 1. 将外部原始请求与 Descriptor 默认值完成统一合并；
''' 2. 确定某次实际调用的 Slot / Scope / Layer / Presentation；
''' 3. 作为后续策略判定、排队存储、实例创建的唯一输入；
''' 4. 避免后续组件重复处理默认值、空引用和非法回退。
'''
''' 说明：
''' - 本类型不直接写模块内控件；
''' - 本类型不决定业务 ViewModel；
''' - 本类型属于运行期模型，归入 FloatRuntime 命名空间；
''' - 原始请求来自调用方，已解析请求来自运行期。
'''
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatResolvedRequest

    ''' <summary>
    ''' 实际使用的浮窗模板。
    ''' </summary>
    Friend Property Descriptor As DRAVOLIOFloatDescriptor

    ''' <summary>
    ''' 原始打开请求。
    ''' </summary>
    Friend Property Request As DRAVOLIOFloatRequest

    ''' <summary>
    ''' 本次实际占用的槽位。
    ''' </summary>
    Friend Property Slot As DRAVOLIOFloatSlot

    ''' <summary>
    ''' 本次实际归属的作用域。
    ''' </summary>
    Friend Property Scope As DRAVOLIOFloatScope

    ''' <summary>
    ''' 本次实际采用的层级。
    ''' </summary>
    Friend Property Layer As DRAVOLIOFloatLayerLevel

    ''' <summary>
    ''' 本次实际生效的呈现配置。
    ''' </summary>
    Friend Property Presentation As DRAVOLIOFloatPresentation

    ''' <summary>
    ''' 本次实际生效的遮罩配置。
    ''' </summary>
    Friend Property Shield As DRAVOLIOFloatShieldOptions

    ''' <summary>
    ''' 根据 Descriptor 与调用方请求创建已解析请求。
    ''' </summary>
    Friend Shared Function Create(descriptor As DRAVOLIOFloatDescriptor,
                                  request As DRAVOLIOFloatRequest) As DRAVOLIOFloatResolvedRequest

        ' Descriptor 是默认值来源，缺失后无法构造有效运行期请求。
        If descriptor Is Nothing Then
            Throw New ArgumentNullException(NameOf(descriptor))
        End If

        ' 外部请求允许为轻量构造块，但不允许为空对象。
        If request Is Nothing Then
            Throw New ArgumentNullException(NameOf(request))
        End If

        ' From here on only these clones are read, and the result stores them rather than the
        ' caller's objects.
        Dim safeDescriptor As DRAVOLIOFloatDescriptor = descriptor.Clone()
        Dim safeRequest As DRAVOLIOFloatRequest = request.CloneShallow()

        ' Presentation 以请求体现优先，未提供时回退到 Descriptor 默认值。
        Dim resolvedPresentation As DRAVOLIOFloatPresentation =
            If(safeRequest.RequestedPresentation IsNot Nothing,
               safeRequest.RequestedPresentation.Clone(),
               If(safeDescriptor.DefaultPresentation IsNot Nothing,
                  safeDescriptor.DefaultPresentation.Clone(),
                  New DRAVOLIOFloatPresentation()))

        ' When neither request nor descriptor carries a presentation, a fresh
        ' DRAVOLIOFloatPresentation is used. Shield has no descriptor fallback: a request without
        ' Shield gets a clone of DRAVOLIOFloatShieldOptions.None.
        Dim resolvedShield As DRAVOLIOFloatShieldOptions =
            If(safeRequest.Shield Is Nothing,
               DRAVOLIOFloatShieldOptions.None.Clone(),
               safeRequest.Shield.Clone())

        ' The two-argument If picks the requested value when present; e.g. a request with no
        ' RequestedSlot takes DefaultSlot, while a request whose RequestedLayer is set keeps it
        ' whatever DefaultLayer holds.
        Dim resolved As New DRAVOLIOFloatResolvedRequest() With {
            .Descriptor = safeDescriptor,
            .Request = safeRequest,
            .Slot = If(safeRequest.RequestedSlot, safeDescriptor.DefaultSlot),
            .Scope = If(safeRequest.RequestedScope, safeDescriptor.DefaultScope),
            .Layer = If(safeRequest.RequestedLayer, safeDescriptor.DefaultLayer),
            .Presentation = resolvedPresentation,
            .Shield = resolvedShield
        }

        Return resolved
    End Function

End Class
End Namespace
