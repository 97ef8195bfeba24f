' Builds the default DRAVOLIOFloatPresentation for each kind of float layer, and ForKey maps a
' float key to one of these profiles. Every profile method returns a newly constructed object that
' fills in placement, open and close transition flags, duration, easing, dimming and transition
' origin, so a caller may change its copy without affecting any other caller. The transition
' engine in this document reads Transition, CloseTransition, DurationMs, Easing and
' TransitionOrigin from the presentation attached to a lifecycle record, so these values decide
' how a float animates in and out.
Imports System
Imports ZenleNor.FloatRuntime

Namespace ZenleNor.FloatRuntime
    ''' <summary>
    ''' 浮层 presentation profile 推导层。
    ''' Presentation / Placement 的唯一推导入口。
    ''' 控件不应重复实现各自的 placement 计算，必须从这里获取默认 Presentation。
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatPresentationProfiles

        ''' <summary>
        ''' The private constructor keeps the class from being instantiated, because every member is
        ''' Shared and is called on the type itself.
        ''' </summary>
        Private Sub New()
        End Sub

        ' ============================================================
        ' 预设 Profile
        ' ============================================================

        ''' <summary>
        ''' 模态对话框 / ContentDialog：居中 + fade/scale 轻量入场。
        ''' </summary>
        Friend Shared Function Modal(Optional dimOpacity As Single = 0.32F) As DRAVOLIOFloatPresentation
            ' Only this profile takes a caller value, and that value goes through ClampOpacity:
            ' Modal(1.5F) dims at 1.0, Modal(-0.2F) dims at 0.0, and Modal(Single.NaN) falls back
            ' to 0.32, the same as the default argument.
            Return New DRAVOLIOFloatPresentation() With {
                .Placement = DRAVOLIOFloatPlacement.Center,
                .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
                .CloseTransition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
                .DurationMs = 180,
                .Easing = DRAVOLIOFloatEasing.Standard,
                .DimBackground = True,
                .DimOpacity = ClampOpacity(dimOpacity),
                .TransitionOrigin = DRAVOLIOFloatTransitionOriginKind.BoundsCenter
            }
        End Function

        ''' <summary>
        ''' 进度层：居中短时长 fade/scale → 区别于 modal 的 dialog 表达。
        ''' </summary>
        Friend Shared Function Progress() As DRAVOLIOFloatPresentation
            ' Uses the same centred Fade-plus-Scale shape as Modal, but it is shorter (120 ms
            ' against 180) and has no dimmed background.
            Return New DRAVOLIOFloatPresentation() With {
                .Placement = DRAVOLIOFloatPlacement.Center,
                .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
                .CloseTransition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
                .DurationMs = 120,
                .Easing = DRAVOLIOFloatEasing.Standard,
                .DimBackground = False,
                .DimOpacity = 0.0F,
                .TransitionOrigin = DRAVOLIOFloatTransitionOriginKind.BoundsCenter
            }
        End Function

        ''' <summary>
        ''' Toast：固定区域入场（从底部淡入滑入）。
        ''' </summary>
        Friend Shared Function Toast() As DRAVOLIOFloatPresentation
            ' The toast is hosted with Fullscreen placement, and its visible motion comes from the
            ' SlideFromBottom flag and an origin at the bottom centre of the bounds. Opening and
            ' closing use identical flags, so the engine plays the same slide in reverse.
            Return New DRAVOLIOFloatPresentation() With {
                .Placement = DRAVOLIOFloatPlacement.Fullscreen,
                .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.SlideFromBottom,
                .CloseTransition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.SlideFromBottom,
                .DurationMs = 120,
                .Easing = DRAVOLIOFloatEasing.Decelerate,
                .DimBackground = False,
                .DimOpacity = 0.0F,
                .TransitionOrigin = DRAVOLIOFloatTransitionOriginKind.BoundsBottomCenter
            }
        End Function

        ''' <summary>
        ''' Tooltip：轻微 fade / near target 的视觉语言，不做大 scale。
        ''' </summary>
        Friend Shared Function Tooltip() As DRAVOLIOFloatPresentation
            ' Opening fades and scales, but closing only fades, so no scale is applied while a
            ' tooltip disappears. The anchor top-centre origin is used only when the request
            ' carries an anchor rectangle with area; otherwise the engine falls back to a centre
            ' point.
            Return New DRAVOLIOFloatPresentation() With {
                .Placement = DRAVOLIOFloatPlacement.Fullscreen,
                .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
                .CloseTransition = DRAVOLIOFloatTransitionKind.Fade,
                .DurationMs = 90,
                .Easing = DRAVOLIOFloatEasing.Decelerate,
                .DimBackground = False,
                .DimOpacity = 0.0F,
                .TransitionOrigin = DRAVOLIOFloatTransitionOriginKind.AnchorTopCenter
            }
        End Function

        ''' <summary>
        ''' 锚定下拉菜单 / 下拉列表：fullscreen 承载 + anchor placement。
        ''' </summary>
        Friend Shared Function AnchoredDropDownMenu() As DRAVOLIOFloatPresentation
            ' Combines three flags, so the menu fades, scales and is offset upward at the same
            ' time. ForKey also returns this profile for any key it does not list.
            Return New DRAVOLIOFloatPresentation() With {
                .Placement = DRAVOLIOFloatPlacement.Fullscreen,
                .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale Or DRAVOLIOFloatTransitionKind.SlideFromTop,
                .CloseTransition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale Or DRAVOLIOFloatTransitionKind.SlideFromTop,
                .DurationMs = 150,
                .Easing = DRAVOLIOFloatEasing.Decelerate,
                .DimBackground = False,
                .DimOpacity = 0.0F,
                .TransitionOrigin = DRAVOLIOFloatTransitionOriginKind.AnchorBottomLeft
            }
        End Function

        ''' <summary>
        ''' 锚定上下文菜单。
        ''' </summary>
        Friend Shared Function AnchoredContextMenu() As DRAVOLIOFloatPresentation
            ' Same as the drop-down menu without SlideFromTop, at 130 ms, with the origin at the
            ' anchor's top-left corner.
            Return New DRAVOLIOFloatPresentation() With {
                .Placement = DRAVOLIOFloatPlacement.Fullscreen,
                .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
                .CloseTransition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
                .DurationMs = 130,
                .Easing = DRAVOLIOFloatEasing.Decelerate,
                .DimBackground = False,
                .DimOpacity = 0.0F,
                .TransitionOrigin = DRAVOLIOFloatTransitionOriginKind.AnchorTopLeft
            }
        End Function

        ''' <summary>
        ''' 抽屉：dock 入场 + 轻微 fade。
        ''' </summary>
        Friend Shared Function Drawer(Optional placement As DRAVOLIOFloatPlacement = DRAVOLIOFloatPlacement.DockRight) As DRAVOLIOFloatPresentation
            ' Only DockLeft is kept as given, and every other value resolves to DockRight; for
            ' example, Drawer(DRAVOLIOFloatPlacement.Center) docks right.
            Dim resolvedPlacement As DRAVOLIOFloatPlacement = If(placement = DRAVOLIOFloatPlacement.DockLeft, DRAVOLIOFloatPlacement.DockLeft, DRAVOLIOFloatPlacement.DockRight)
            Dim isLeft As Boolean = resolvedPlacement = DRAVOLIOFloatPlacement.DockLeft
            ' The chosen side drives both the slide direction and the origin kind, so a left
            ' drawer slides in from the left and a right drawer mirrors it.
            Dim transitionSlide As DRAVOLIOFloatTransitionKind = If(isLeft, DRAVOLIOFloatTransitionKind.SlideFromLeft, DRAVOLIOFloatTransitionKind.SlideFromRight)
            Dim originKind As DRAVOLIOFloatTransitionOriginKind = If(isLeft, DRAVOLIOFloatTransitionOriginKind.BoundsLeftCenter, DRAVOLIOFloatTransitionOriginKind.BoundsRightCenter)
            ' Unlike Modal's, this dim opacity is a fixed 0.22 and does not pass through
            ' ClampOpacity.
            Return New DRAVOLIOFloatPresentation() With {
                .Placement = resolvedPlacement,
                .Transition = DRAVOLIOFloatTransitionKind.Fade Or transitionSlide,
                .CloseTransition = DRAVOLIOFloatTransitionKind.Fade Or transitionSlide,
                .DurationMs = 170,
                .Easing = DRAVOLIOFloatEasing.Decelerate,
                .DimBackground = True,
                .DimOpacity = 0.22F,
                .TransitionOrigin = originKind
            }
        End Function

        ''' <summary>
        ''' DropDownList 相关控件的统一 profile。
        ''' </summary>
        Friend Shared Function DropDownList() As DRAVOLIOFloatPresentation
            ' ExplicitBounds placement sets this profile apart from the Fullscreen-hosted menus.
            ' ForKey shares it among the Popover, DropDownList, date-picker calendar and
            ' time-picker clock keys.
            Return New DRAVOLIOFloatPresentation() With {
                .Placement = DRAVOLIOFloatPlacement.ExplicitBounds,
                .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale Or DRAVOLIOFloatTransitionKind.SlideFromTop,
                .CloseTransition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale Or DRAVOLIOFloatTransitionKind.SlideFromTop,
                .DurationMs = 120,
                .Easing = DRAVOLIOFloatEasing.Decelerate,
                .DimBackground = False,
                .DimOpacity = 0.0F,
                .TransitionOrigin = DRAVOLIOFloatTransitionOriginKind.BoundsTopCenter
            }
        End Function

        ''' <summary>
        ''' 根据浮层 Key 返回对应的 profile。
        ''' </summary>
        Friend Shared Function ForKey(floatKey As String) As DRAVOLIOFloatPresentation
            ' Nothing becomes an empty string and surrounding whitespace is ignored, so "
            ' DRAVOLIO.Toast " still matches.
            Dim key As String = If(floatKey, String.Empty).Trim()

            Select Case key
                Case "DRAVOLIO.ContextMenu"
                    Return AnchoredContextMenu()
                Case "DRAVOLIO.Popover"
                    Return DropDownList()
                ' A drawer reached by key always docks right; a left drawer needs a direct
                ' Drawer(DRAVOLIOFloatPlacement.DockLeft) call.
                Case "DRAVOLIO.Drawer"
                    Return Drawer(DRAVOLIOFloatPlacement.DockRight)
                Case "DRAVOLIO.DropDownList", "DRAVOLIO.DatePicker.Calendar", "DRAVOLIO.TimePicker.Clock"
                    Return DropDownList()
                Case "DRAVOLIO.Tooltip"
                    Return Tooltip()
                Case "DRAVOLIO.Toast"
                    Return Toast()
                Case "DRAVOLIO.Progress"
                    Return Progress()
                ' Any unlisted key, including an empty one and DRAVOLIO.DropDownMenu, gets the
                ' anchored drop-down menu profile.
                Case Else
                    Return AnchoredDropDownMenu()
            End Select
        End Function

        ''' <summary>
        ''' Keeps Modal's dim opacity within 0..1. Non-finite input is checked before the range
        ''' checks, so positive infinity returns 0.32 rather than 1.0.
        ''' </summary>
        Private Shared Function ClampOpacity(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 0.32F
            End If

            If value < 0.0F Then
                Return 0.0F
            End If

            If value > 1.0F Then
                Return 1.0F
            End If

            Return value
        End Function

    End Class

End Namespace
