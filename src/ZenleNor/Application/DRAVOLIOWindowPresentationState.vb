' Holds the result of one plan or capture: the normal-window rectangle, the window state and the
' profile kind, as passed between the planner and the store.
Option Strict On
Option Explicit On

Namespace ZenleNor.Application

    ''' <summary>
    ''' 描述一次窗体呈现结果。
    ''' <para>呈现状态同时记录实际窗口矩形、窗口状态和建议 Profile；存储层只保存这些边界信息，不接管业务内容状态。</para>
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWindowPresentationState

        ''' <summary>
        ''' 获取或设置窗口还原矩形。
        ''' </summary>
        Friend Property Bounds As Rectangle = Rectangle.Empty

        ''' <summary>
        ''' 获取或设置窗口状态。
        ''' </summary>
        Friend Property WindowState As FormWindowState = FormWindowState.Normal

        ''' <summary>
        ''' 获取或设置当次呈现对应的建议 Profile。
        ''' </summary>
        Friend Property ProfileKind As DRAVOLIOWindowPresentationProfileKind = DRAVOLIOWindowPresentationProfileKind.Standard

        ''' <summary>
        ''' 获取窗口矩形是否具有可用尺寸。
        ''' </summary>
        Friend ReadOnly Property HasBounds As Boolean
            Get
                ' Both sides must be positive, so the default Rectangle.Empty gives False and a
                ' fresh state has no bounds.
                Return Bounds.Width > 0 AndAlso Bounds.Height > 0
            End Get
        End Property

    End Class

End Namespace
