' Decides where and in what state a form first appears, and captures its current geometry so it
' can be stored. Plan normalizes the profile and options first. It then follows an explicit
' PreserveCurrent or Maximized placement, or tries the stored state when RestoreUserChoice is on,
' or falls back to a profile-sized rectangle centred on the owner's screen. Every rectangle it
' returns, restored or computed, passes through SanitizeAgainstWorkArea, which shrinks it into the
' guard-inset working area and pulls it back on screen. Capture builds the state that the store
' writes, and Plan consumes what the store reads back.
Option Strict On
Option Explicit On

Imports ZenleNor.Diagnostics

Namespace ZenleNor.Application

    ''' <summary>
    ''' 规划窗体首次呈现位置。
    ''' <para>规划器只接收窗体、工作区和持久化呈现状态，不读取业务内容；它决定恢复偏好、采用 Profile 默认矩形或进入最大化。</para>
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWindowPresentationPlanner

        Private Sub New()
        End Sub

        ''' <summary>
        ''' 规划一次窗体呈现状态。
        ''' </summary>
        ''' <param name="owner">承载窗体。</param>
        ''' <param name="profile">建议呈现 Profile。</param>
        ''' <param name="options">呈现选项。</param>
        ''' <param name="storedState">已读取的历史呈现状态。</param>
        ''' <returns>本次应应用的呈现状态。</returns>
        Friend Shared Function Plan(owner As Form,
                                    profile As DRAVOLIOWindowPresentationProfile,
                                    options As DRAVOLIOWindowPresentationOptions,
                                    storedState As DRAVOLIOWindowPresentationState) As DRAVOLIOWindowPresentationState
            ' A missing owner is an error here, unlike in Capture, because every branch below
            ' needs the form's screen or bounds.
            If owner Is Nothing Then
                Throw New ArgumentNullException(NameOf(owner))
            End If

            ' Both normalizations run before any branch. A null profile becomes Standard. The
            ' options may be replaced by defaults, or have their restore flags cleared when there
            ' is no persistence key, and that decides whether the stored-state path below can be
            ' reached.
            Dim normalizedProfile As DRAVOLIOWindowPresentationProfile = DRAVOLIOWindowPresentationProfile.Normalize(profile)
            Dim normalizedOptions As DRAVOLIOWindowPresentationOptions =
                    DRAVOLIOWindowPresentationOptions.Normalize(options, normalizedProfile)
            ' The plan starts as Normal with empty bounds; every exit path below fills in Bounds
            ' before returning it.
            Dim planned As DRAVOLIOWindowPresentationState = New DRAVOLIOWindowPresentationState() With {
                .ProfileKind = normalizedProfile.Kind,
                .WindowState = FormWindowState.Normal
            }

            ' Only PreserveCurrent and Maximized return early; every other placement continues to
            ' the stored-state check and then the profile default.
            Select Case normalizedOptions.StartupPlacement
                Case DRAVOLIOWindowStartupPlacement.PreserveCurrent
                    ' 宿主明确选择保留当前 Form 的呈现：规划器只保留几何安全属性，不再追加 Profile 推断出的窗口状态。
                    planned.Bounds = SanitizeAgainstWorkArea(owner.Bounds, ResolveWorkingArea(owner), normalizedProfile)
                    ' The form's own state is copied unchanged, including Minimized, and no stored
                    ' state is consulted in this branch.
                    planned.WindowState = owner.WindowState
                    Return planned

                Case DRAVOLIOWindowStartupPlacement.Maximized
                    ' 宿主明确要求一次性最大化时，仍写入一份可恢复的普通矩形；这样用户取消最大化后不会退回不可编辑的占位矩形。
                    planned.Bounds = PlanProfileBounds(owner, normalizedProfile)
                    planned.WindowState = FormWindowState.Maximized
                    Return planned

            End Select

            ' Restoring depends on the RestoreUserChoice flag, not on the placement value; OneShot
            ' options clear that flag, so one-shot windows never use a stored state.
            If normalizedOptions.RestoreUserChoice AndAlso storedState IsNot Nothing Then
                Dim restored As DRAVOLIOWindowPresentationState = TryRestoreStoredState(owner,
                                                                                  normalizedProfile,
                                                                                  storedState)
                ' Nothing means the stored state had no usable size or lies off every screen; that
                ' case quietly falls through to the profile rectangle instead of failing.
                If restored IsNot Nothing Then
                    Return restored
                End If
            End If

            planned.Bounds = PlanProfileBounds(owner, normalizedProfile)
            If normalizedOptions.StartupPlacement = DRAVOLIOWindowStartupPlacement.Maximized Then
                planned.WindowState = FormWindowState.Maximized
            End If

            Return planned
        End Function

        ''' <summary>
        ''' 捕获当前窗体呈现状态。
        ''' <para>该方法只在窗口仍处于可见轴向或已经最大化时使用；普通轴向的 <see cref="Form.Bounds"/> 在最小化时可能携带任务栏占位矩形，调用方不应把这份几何当成真实用户布局。</para>
        ''' </summary>
        ''' <param name="owner">承载窗体。</param>
        ''' <param name="profile">建议呈现 Profile。</param>
        ''' <returns>当前窗体呈现状态；无效窗体返回 Nothing。</returns>
        Friend Shared Function Capture(owner As Form, profile As DRAVOLIOWindowPresentationProfile) As DRAVOLIOWindowPresentationState
            ' Unlike Plan, a missing form is not an error here; the caller gets Nothing and has
            ' nothing to save.
            If owner Is Nothing Then
                Return Nothing
            End If

            Dim normalizedProfile As DRAVOLIOWindowPresentationProfile = DRAVOLIOWindowPresentationProfile.Normalize(profile)
            ' WindowState is recorded as it is, so a Minimized form produces a Minimized state,
            ' while the bounds below are the normal-window rectangle in every case.
            Dim state As New DRAVOLIOWindowPresentationState() With {
                .ProfileKind = normalizedProfile.Kind,
                .WindowState = owner.WindowState
            }
            If owner.WindowState = FormWindowState.Normal Then
                ' The rectangle is clamped against the form's current screen before it is
                ' returned, so a window dragged partly off screen is captured as an on-screen
                ' rectangle.
                state.Bounds = SanitizeAgainstWorkArea(owner.Bounds, ResolveWorkingArea(owner), normalizedProfile)
            Else
                ' 最大化/最小化时 RestoreBounds 才是准确的普通窗口矩形。
                state.Bounds = SanitizeAgainstWorkArea(owner.RestoreBounds, ResolveWorkingArea(owner), normalizedProfile)
            End If
            Return state
        End Function

        ''' <summary>
        ''' 尝试恢复已展示的用户布局。
        ''' <para>位置恢复必须仍被任一工作区接住；分辨率、DPI 或外接屏变化导致不可见时，不能恢复成屏幕外窗体。</para>
        ''' </summary>
        ''' <param name="owner">承载窗体。</param>
        ''' <param name="profile">建议呈现 Profile。</param>
        ''' <param name="storedState">历史呈现状态。</param>
        ''' <returns>恢复成功时返回该状态；否则返回 Nothing。</returns>
        Private Shared Function TryRestoreStoredState(owner As Form,
                                                      profile As DRAVOLIOWindowPresentationProfile,
                                                      storedState As DRAVOLIOWindowPresentationState) As DRAVOLIOWindowPresentationState
            If storedState Is Nothing Then
                Return Nothing
            End If

            Dim normalizedProfile As DRAVOLIOWindowPresentationProfile = DRAVOLIOWindowPresentationProfile.Normalize(profile)
            Dim bounds As Rectangle = storedState.Bounds

            ' A maximized state with a saved rectangle skips the on-screen test below. Its
            ' rectangle is clamped into the working area of the screen Screen.FromRectangle picks
            ' for it (the one it overlaps most, or the nearest), so un-maximizing lands on screen
            ' even if that monitor is gone. A maximized state without a rectangle fails the
            ' HasBounds test below and yields Nothing.
            If storedState.WindowState = FormWindowState.Maximized AndAlso storedState.HasBounds Then
                Return New DRAVOLIOWindowPresentationState() With {
                    .ProfileKind = normalizedProfile.Kind,
                    .WindowState = FormWindowState.Maximized,
                    .Bounds = SanitizeAgainstWorkArea(bounds,
                                                     ResolveWorkingAreaForBounds(owner, bounds),
                                                     normalizedProfile)
                }
            End If

            If Not storedState.HasBounds Then
                Return Nothing
            End If

            ' A normal-state rectangle must still overlap at least one screen's working area; one
            ' left over from a disconnected monitor is rejected instead of being dragged onto
            ' another screen.
            If Not IntersectsAnyWorkingArea(bounds) Then
                Return Nothing
            End If

            ' The working area comes from the screen the stored rectangle sits on, not the screen
            ' the form is on now, so a window saved on a second monitor is clamped there.
            Dim workArea As Rectangle = ResolveWorkingAreaForBounds(owner, bounds)
            Dim restoredBounds As Rectangle = SanitizeAgainstWorkArea(bounds, workArea, normalizedProfile)
            Return New DRAVOLIOWindowPresentationState() With {
                .ProfileKind = normalizedProfile.Kind,
                .WindowState = FormWindowState.Normal,
                .Bounds = restoredBounds
            }
        End Function

        ''' <summary>
        ''' 根据建议比例规划默认窗体矩形。
        ''' </summary>
        ''' <param name="owner">承载窗体。</param>
        ''' <param name="profile">建议呈现 Profile。</param>
        ''' <returns>默认普通窗口矩形。</returns>
        Private Shared Function PlanProfileBounds(owner As Form,
                                                  profile As DRAVOLIOWindowPresentationProfile) As Rectangle
            Dim normalizedProfile As DRAVOLIOWindowPresentationProfile = DRAVOLIOWindowPresentationProfile.Normalize(profile)
            Dim workArea As Rectangle = ResolveWorkingArea(owner)
            ' 默认矩形在完整工作区上预留少量安全边距，为标题栏保留可拖拽余量。
            Dim guardedArea As Rectangle = ApplyGuardInset(workArea)
            ' The size is a rounded share of the guarded area; for example, a 1000 by 600 guarded
            ' area with ratios 0.8 and 0.7 gives 800 by 420 before the minimum checks.
            Dim width As Integer = CInt(Math.Round(guardedArea.Width * normalizedProfile.WidthRatio))
            Dim height As Integer = CInt(Math.Round(guardedArea.Height * normalizedProfile.HeightRatio))

            ' Order matters: profile minimums are applied first, then capped to the guarded area
            ' so a large minimum cannot exceed the screen, and only then is the visible minimum
            ' enforced; SanitizeAgainstWorkArea caps again if that last step overshoots.
            width = Math.Max(normalizedProfile.MinimumWidth, width)
            height = Math.Max(normalizedProfile.MinimumHeight, height)
            width = Math.Min(guardedArea.Width, width)
            height = Math.Min(guardedArea.Height, height)

            width = Math.Max(DRAVOLIOWindowPresentationSizeTokens.MinimumVisibleWidth, width)
            height = Math.Max(DRAVOLIOWindowPresentationSizeTokens.MinimumVisibleHeight, height)

            ' The rectangle is centred with integer division; continuing the example, left =
            ' guarded Left + (1000 - 800) \ 2 = Left + 100, and top = Top + (600 - 420) \ 2 = Top
            ' + 90.
            Dim left As Integer = guardedArea.Left + (guardedArea.Width - width) \ 2
            Dim top As Integer = guardedArea.Top + (guardedArea.Height - height) \ 2
            Return SanitizeAgainstWorkArea(New Rectangle(left, top, width, height), workArea, normalizedProfile)
        End Function

        ''' <summary>
        ''' 将窗体矩形限制在工作区内。
        ''' </summary>
        ''' <param name="bounds">建议窗体矩形。</param>
        ''' <param name="workArea">有效工作区。</param>
        ''' <param name="profile">兜底尺寸 Profile。</param>
        ''' <returns>已限制的窗体矩形。</returns>
        Private Shared Function SanitizeAgainstWorkArea(bounds As Rectangle,
                                                       workArea As Rectangle,
                                                       profile As DRAVOLIOWindowPresentationProfile) As Rectangle
            Dim normalizedProfile As DRAVOLIOWindowPresentationProfile = DRAVOLIOWindowPresentationProfile.Normalize(profile)
            ' A zero or negative work area is replaced by the primary screen's working area, and
            ' the guard inset is applied here, so callers pass the raw working area.
            Dim usableArea As Rectangle = If(workArea.Width > 0 AndAlso workArea.Height > 0,
                                             workArea,
                                             Screen.PrimaryScreen.WorkingArea)
            usableArea = ApplyGuardInset(usableArea)

            Dim width As Integer = bounds.Width
            Dim height As Integer = bounds.Height
            ' A missing size, as in an empty rectangle, falls back to the profile minimum limited
            ' to the usable area.
            If width <= 0 Then
                width = Math.Min(usableArea.Width, normalizedProfile.MinimumWidth)
            End If
            If height <= 0 Then
                height = Math.Min(usableArea.Height, normalizedProfile.MinimumHeight)
            End If

            ' The visible minimum is applied before the usable-area cap, so when the usable area
            ' is smaller than that minimum the cap wins and the window is shrunk to fit.
            width = Math.Max(DRAVOLIOWindowPresentationSizeTokens.MinimumVisibleWidth, width)
            height = Math.Max(DRAVOLIOWindowPresentationSizeTokens.MinimumVisibleHeight, height)
            width = Math.Min(usableArea.Width, width)
            height = Math.Min(usableArea.Height, height)

            Dim left As Integer = bounds.X
            Dim top As Integer = bounds.Y
            ' Position is clamped in two passes: pull the top-left corner inside, shift left or up
            ' if the far edge overflows, then re-check the top-left so that edge wins any
            ' conflict. Example, assuming the visible minimums are below 400 by 300: with usable
            ' area (10, 10, 1000, 600) and bounds (900, -50, 400, 300), top becomes 10, the right
            ' edge 1300 exceeds 1010 so left becomes 610, giving (610, 10, 400, 300).
            If left < usableArea.Left Then
                left = usableArea.Left
            End If
            If top < usableArea.Top Then
                top = usableArea.Top
            End If
            If left + width > usableArea.Right Then
                left = usableArea.Right - width
            End If
            If top + height > usableArea.Bottom Then
                top = usableArea.Bottom - height
            End If

            If left < usableArea.Left Then
                left = usableArea.Left
            End If
            If top < usableArea.Top Then
                top = usableArea.Top
            End If

            Return New Rectangle(left, top, width, height)
        End Function

        ''' <summary>
        ''' 解析窗体所在屏幕工作区。
        ''' </summary>
        ''' <param name="owner">承载窗体。</param>
        ''' <returns>有效工作区。</returns>
        Private Shared Function ResolveWorkingArea(owner As Form) As Rectangle
            Try
                If owner IsNot Nothing Then
                    ' Screen.FromControl picks the screen holding the largest part of the form;
                    ' any failure is logged as diagnostic-only and the primary screen is used
                    ' instead.
                    Return Screen.FromControl(owner).WorkingArea
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                   "WindowPresentation.ResolveWorkingArea",
                                                   DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                   NameOf(ResolveWorkingArea))
            End Try

            Return Screen.PrimaryScreen.WorkingArea
        End Function

        ''' <summary>
        ''' 按运行时矩形解析工作区，避免跨屏恢复时仍使用旧控件所在屏幕。
        ''' </summary>
        ''' <param name="owner">承载窗体。</param>
        ''' <param name="bounds">建议窗体矩形。</param>
        ''' <returns>用于兜底约束的工作区。</returns>
        Private Shared Function ResolveWorkingAreaForBounds(owner As Form,
                                                           bounds As Rectangle) As Rectangle
            Try
                If bounds.Width > 0 AndAlso bounds.Height > 0 Then
                    ' Only a rectangle with positive size is mapped through Screen.FromRectangle;
                    ' an empty one, or a failed lookup, falls back to the owner's screen.
                    Return Screen.FromRectangle(bounds).WorkingArea
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                   "WindowPresentation.ResolveWorkingAreaForBounds",
                                                   DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                   NameOf(ResolveWorkingAreaForBounds))
            End Try

            Return ResolveWorkingArea(owner)
        End Function

        ''' <summary>
        ''' 从完整物理工作区中预留窗体操作边距。
        ''' </summary>
        ''' <param name="workArea">系统工作区。</param>
        ''' <returns>用于默认呈现和越界/不可见恢复兜底的安全区。</returns>
        Private Shared Function ApplyGuardInset(workArea As Rectangle) As Rectangle
            Dim inset As Integer = DRAVOLIOWindowPresentationSizeTokens.WorkAreaGuardInset
            ' The inset is taken from every side, so it is skipped when the area is not more than
            ' twice the inset in either direction; an inset n turns (X, Y, W, H) into (X + n, Y +
            ' n, W - 2n, H - 2n).
            If workArea.Width <= inset * 2 OrElse workArea.Height <= inset * 2 Then
                Return workArea
            End If

            Return New Rectangle(workArea.Left + inset,
                                 workArea.Top + inset,
                                 workArea.Width - inset * 2,
                                 workArea.Height - inset * 2)
        End Function

        ''' <summary>
        ''' 判断窗体矩形是否仍落在任一屏幕工作区内。
        ''' </summary>
        ''' <param name="bounds">建议窗体矩形。</param>
        ''' <returns>至少碰到一个工作区时返回 True。</returns>
        Private Shared Function IntersectsAnyWorkingArea(bounds As Rectangle) As Boolean
            If bounds.Width <= 0 OrElse bounds.Height <= 0 Then
                Return False
            End If

            Try
                For Each candidateScreen As Screen In Screen.AllScreens
                    If candidateScreen Is Nothing Then
                        Continue For
                    End If

                    ' Any overlap at all with any screen's working area is enough; partial
                    ' visibility is corrected later by SanitizeAgainstWorkArea.
                    If candidateScreen.WorkingArea.IntersectsWith(bounds) Then
                        Return True
                    End If
                Next
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                   "WindowPresentation.IntersectsAnyWorkingArea",
                                                   DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                   NameOf(IntersectsAnyWorkingArea))
                ' If enumerating screens fails, the rectangle is treated as visible, so restoring
                ' goes ahead and the rectangle is still clamped afterwards.
                Return True
            End Try

            Return False
        End Function

    End Class

End Namespace
