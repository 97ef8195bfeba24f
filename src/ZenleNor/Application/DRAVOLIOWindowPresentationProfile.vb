' Defines the six preset window profiles, plus the options that tell the planner how to start a
' window. Each profile pairs a kind with a layout size axis, width and height ratios of the
' working area, and minimum sizes. The presets are built once in shared read-only fields. FromKind
' maps a stored kind back to a preset, and Normalize turns Nothing into Standard, so planner code
' never branches on a missing profile. The options class carries the placement, restore and save
' switches. The planner runs its Normalize before any decision; it derives the size axis from the
' profile and turns persistence off when no key is set.
Option Strict On
Option Explicit On

Namespace ZenleNor.Application

    ''' <summary>
    ''' 描述窗体建议的呈现基准。
    ''' <para>该类型只表达窗体首次呈现时的默认尺寸建议，不绑定具体控件、页签或 Ribbon 状态。</para>
    ''' <para>宿主若需要持久化用户调整后的尺寸，应由显式选择恢复 Profile 的启动路径决定是否使用。</para>
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWindowPresentationProfile

        ''' <summary>
        ''' The presets are created once, when the class is first used, and are handed out by the
        ''' properties below. Their ratios and minimums come from the size tokens and pass through
        ''' the constructor's sanitizing.
        ''' </summary>
        Private Shared ReadOnly _utility As DRAVOLIOWindowPresentationProfile =
                new DRAVOLIOWindowPresentationProfile(DRAVOLIOWindowPresentationProfileKind.Utility,
                                                 ZenleNor.Layout.DRAVOLIOSizeProfileKind.Compact,
                                                 DRAVOLIOWindowPresentationSizeTokens.UtilityWidthRatio,
                                                 DRAVOLIOWindowPresentationSizeTokens.UtilityHeightRatio,
                                                 DRAVOLIOWindowPresentationSizeTokens.UtilityMinWidth,
                                                 DRAVOLIOWindowPresentationSizeTokens.UtilityMinHeight)
        ''' <summary>
        ''' Utility and Compact share the Compact size axis, and Spacious and Productive share
        ''' Comfortable; within each pair the presets differ only in kind and token values.
        ''' </summary>
        Private Shared ReadOnly _compact As DRAVOLIOWindowPresentationProfile =
                new DRAVOLIOWindowPresentationProfile(DRAVOLIOWindowPresentationProfileKind.Compact,
                                                 ZenleNor.Layout.DRAVOLIOSizeProfileKind.Compact,
                                                 DRAVOLIOWindowPresentationSizeTokens.CompactWidthRatio,
                                                 DRAVOLIOWindowPresentationSizeTokens.CompactHeightRatio,
                                                 DRAVOLIOWindowPresentationSizeTokens.CompactMinWidth,
                                                 DRAVOLIOWindowPresentationSizeTokens.CompactMinHeight)
        Private Shared ReadOnly _standard As DRAVOLIOWindowPresentationProfile =
                new DRAVOLIOWindowPresentationProfile(DRAVOLIOWindowPresentationProfileKind.Standard,
                                                 ZenleNor.Layout.DRAVOLIOSizeProfileKind.Default,
                                                 DRAVOLIOWindowPresentationSizeTokens.StandardWidthRatio,
                                                 DRAVOLIOWindowPresentationSizeTokens.StandardHeightRatio,
                                                 DRAVOLIOWindowPresentationSizeTokens.StandardMinWidth,
                                                 DRAVOLIOWindowPresentationSizeTokens.StandardMinHeight)
        Private Shared ReadOnly _spacious As DRAVOLIOWindowPresentationProfile =
                new DRAVOLIOWindowPresentationProfile(DRAVOLIOWindowPresentationProfileKind.Spacious,
                                                 ZenleNor.Layout.DRAVOLIOSizeProfileKind.Comfortable,
                                                 DRAVOLIOWindowPresentationSizeTokens.SpaciousWidthRatio,
                                                 DRAVOLIOWindowPresentationSizeTokens.SpaciousHeightRatio,
                                                 DRAVOLIOWindowPresentationSizeTokens.SpaciousMinWidth,
                                                 DRAVOLIOWindowPresentationSizeTokens.SpaciousMinHeight)
        Private Shared ReadOnly _productive As DRAVOLIOWindowPresentationProfile =
                new DRAVOLIOWindowPresentationProfile(DRAVOLIOWindowPresentationProfileKind.Productive,
                                                 ZenleNor.Layout.DRAVOLIOSizeProfileKind.Comfortable,
                                                 DRAVOLIOWindowPresentationSizeTokens.ProductiveWidthRatio,
                                                 DRAVOLIOWindowPresentationSizeTokens.ProductiveHeightRatio,
                                                 DRAVOLIOWindowPresentationSizeTokens.ProductiveMinWidth,
                                                 DRAVOLIOWindowPresentationSizeTokens.ProductiveMinHeight)
        ''' <summary>
        ''' Immersive is the only preset on the Large size axis.
        ''' </summary>
        Private Shared ReadOnly _immersive As DRAVOLIOWindowPresentationProfile =
                new DRAVOLIOWindowPresentationProfile(DRAVOLIOWindowPresentationProfileKind.Immersive,
                                                 ZenleNor.Layout.DRAVOLIOSizeProfileKind.Large,
                                                 DRAVOLIOWindowPresentationSizeTokens.ImmersiveWidthRatio,
                                                 DRAVOLIOWindowPresentationSizeTokens.ImmersiveHeightRatio,
                                                 DRAVOLIOWindowPresentationSizeTokens.ImmersiveMinWidth,
                                                 DRAVOLIOWindowPresentationSizeTokens.ImmersiveMinHeight)

        ''' <summary>
        ''' 建立窗体呈现基准。
        ''' </summary>
        ''' <param name="kind">窗体呈现基准家族。</param>
        ''' <param name="sizeProfileKind">建议沿用的尺寸轴。</param>
        ''' <param name="widthRatio">默认宽度占工作区比例。</param>
        ''' <param name="heightRatio">默认高度占工作区比例。</param>
        ''' <param name="minimumWidth">最小宽度下限。</param>
        ''' <param name="minimumHeight">最小高度下限。</param>
        Private Sub New(kind As DRAVOLIOWindowPresentationProfileKind,
                        sizeProfileKind As ZenleNor.Layout.DRAVOLIOSizeProfileKind,
                        widthRatio As Single,
                        heightRatio As Single,
                        minimumWidth As Integer,
                        minimumHeight As Integer)
            ' Only this class can create profiles. Ratios are sanitized, and minimums are raised
            ' to the visible minimum, so a preset's minimum is never below the floor that
            ' SanitizeAgainstWorkArea enforces anyway.
            Me.Kind = kind
            Me.SizeProfileKind = sizeProfileKind
            Me.WidthRatio = SanitizeRatio(widthRatio)
            Me.HeightRatio = SanitizeRatio(heightRatio)
            Me.MinimumWidth = Math.Max(DRAVOLIOWindowPresentationSizeTokens.MinimumVisibleWidth, minimumWidth)
            Me.MinimumHeight = Math.Max(DRAVOLIOWindowPresentationSizeTokens.MinimumVisibleHeight, minimumHeight)
        End Sub

        ''' <summary>
        ''' 获取工具窗口呈现基准。
        ''' </summary>
        Friend Shared ReadOnly Property Utility As DRAVOLIOWindowPresentationProfile
            Get
                Return _utility
            End Get
        End Property

        ''' <summary>
        ''' 获取紧凑窗口呈现基准。
        ''' </summary>
        Friend Shared ReadOnly Property Compact As DRAVOLIOWindowPresentationProfile
            Get
                Return _compact
            End Get
        End Property

        ''' <summary>
        ''' 获取标准工作窗口呈现基准。
        ''' </summary>
        Friend Shared ReadOnly Property Standard As DRAVOLIOWindowPresentationProfile
            Get
                Return _standard
            End Get
        End Property

        ''' <summary>
        ''' 获取宽松工作窗口呈现基准。
        ''' </summary>
        Friend Shared ReadOnly Property Spacious As DRAVOLIOWindowPresentationProfile
            Get
                Return _spacious
            End Get
        End Property

        ''' <summary>
        ''' 获取生产高效窗口呈现基准。
        ''' </summary>
        Friend Shared ReadOnly Property Productive As DRAVOLIOWindowPresentationProfile
            Get
                Return _productive
            End Get
        End Property

        ''' <summary>
        ''' 获取沉浸式窗口呈现基准。
        ''' </summary>
        Friend Shared ReadOnly Property Immersive As DRAVOLIOWindowPresentationProfile
            Get
                Return _immersive
            End Get
        End Property

        ''' <summary>
        ''' 获取窗体呈现基准家族。
        ''' </summary>
        Friend ReadOnly Property Kind As DRAVOLIOWindowPresentationProfileKind

        ''' <summary>
        ''' 获取建议沿用的尺寸轴。
        ''' </summary>
        Friend ReadOnly Property SizeProfileKind As ZenleNor.Layout.DRAVOLIOSizeProfileKind

        ''' <summary>
        ''' 获取默认宽度占工作区比例。
        ''' </summary>
        Friend ReadOnly Property WidthRatio As Single

        ''' <summary>
        ''' 获取默认高度占工作区比例。
        ''' </summary>
        Friend ReadOnly Property HeightRatio As Single

        ''' <summary>
        ''' 获取最小宽度下限。
        ''' </summary>
        Friend ReadOnly Property MinimumWidth As Integer

        ''' <summary>
        ''' 获取最小高度下限。
        ''' </summary>
        Friend ReadOnly Property MinimumHeight As Integer

        ''' <summary>
        ''' 将窗体呈现基准家族映射到当前平台提供的预设实例。
        ''' </summary>
        ''' <param name="kind">目标窗体呈现基准家族。</param>
        ''' <returns>对应窗体呈现基准实例。</returns>
        Friend Shared Function FromKind(kind As DRAVOLIOWindowPresentationProfileKind) As DRAVOLIOWindowPresentationProfile
            ' Utility, Compact, Spacious, Productive and Immersive map to their presets. Standard,
            ' and any value outside the named members (for example a number parsed from a stored
            ' file), falls to Case Else and gets Standard.
            Select Case kind
                Case DRAVOLIOWindowPresentationProfileKind.Utility
                    Return Utility
                Case DRAVOLIOWindowPresentationProfileKind.Compact
                    Return Compact
                Case DRAVOLIOWindowPresentationProfileKind.Spacious
                    Return Spacious
                Case DRAVOLIOWindowPresentationProfileKind.Productive
                    Return Productive
                Case DRAVOLIOWindowPresentationProfileKind.Immersive
                    Return Immersive
                Case Else
                    Return Standard
            End Select
        End Function

        ''' <summary>
        ''' 防止调用方传入缺省基准时再次分支。
        ''' </summary>
        ''' <param name="profile">建议窗体呈现基准。</param>
        ''' <returns>可直接消费的窗体呈现基准。</returns>
        Friend Shared Function Normalize(profile As DRAVOLIOWindowPresentationProfile) As DRAVOLIOWindowPresentationProfile
            ' Nothing becomes Standard; any other instance is returned unchanged, so custom values
            ' are never re-checked here.
            If profile Is Nothing Then
                Return Standard
            End If

            Return profile
        End Function

        ''' <summary>
        ''' 将外部建议比例限制到有限且可用的区间。
        ''' </summary>
        ''' <param name="value">原始比例。</param>
        ''' <returns>已净化的比例。</returns>
        Private Shared Function SanitizeRatio(value As Single) As Single
            ' NaN, infinities, zero and negatives get the fallback 0.7. Other values are clamped
            ' to the range 0.2 to 0.98, so 1.5 becomes 0.98 and 0.1 becomes 0.2, which keeps a
            ' default window between a fifth and nearly all of the guarded area.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0F Then
                Return 0.7F
            End If

            Return Math.Max(0.2F, Math.Min(0.98F, value))
        End Function

    End Class

    ''' <summary>
    ''' 描述窗体呈现启动方式。
    ''' <para>启动方式决定宿主是复用当前窗体状态、恢复用户上次选择，还是回到当前 Profile 的默认呈现。</para>
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWindowPresentationOptions

        ''' <summary>
        ''' 获取或设置内部稳定存储键。
        ''' </summary>
        Friend Property PersistenceKey As String

        ''' <summary>
        ''' 获取或设置启动呈现策略。
        ''' </summary>
        Friend Property StartupPlacement As DRAVOLIOWindowStartupPlacement = DRAVOLIOWindowStartupPlacement.Auto

        ''' <summary>
        ''' 获取或设置是否恢复用户上次保存的窗口布局。
        ''' </summary>
        Friend Property RestoreUserChoice As Boolean = True

        ''' <summary>
        ''' 获取或设置用户未选择过呈现方式时，是否允许采用当前 Profile 的默认矩形。
        ''' </summary>
        Friend Property RestoreProfileChoice As Boolean = True

        ''' <summary>
        ''' 获取或设置用户调整后是否需要保存呈现方式。
        ''' </summary>
        Friend Property SaveUserChoice As Boolean = True

        ''' <summary>
        ''' 获取或设置宿主是否指定尺寸轴。
        ''' <para>控制窗体 Profile 的显式入口可打开该开关，用同一个轴同步尺寸、密度和字体预算；普通界面入口保持关闭，避免启动尺寸和界面密度被分开管理。</para>
        ''' </summary>
        Friend Property ApplySizeProfile As Boolean = False

        ''' <summary>
        ''' 获取或设置宿主指定的尺寸 Profile。
        ''' <para>尺寸 Profile 会同步驱动授权列宽、KPI 预算和字体相对系数，可用于需要区分启动尺寸与内容密度的控制窗体。</para>
        ''' </summary>
        Friend Property SizeProfileKind As ZenleNor.Layout.DRAVOLIOSizeProfileKind = ZenleNor.Layout.DRAVOLIOSizeProfileKind.Default

        ''' <summary>
        ''' 建立用户偏好的呈现选项。
        ''' </summary>
        ''' <param name="persistenceKey">呈现状态稳定键。</param>
        ''' <returns>用户偏好的呈现选项。</returns>
        Friend Shared Function UserPreferences(persistenceKey As String) As DRAVOLIOWindowPresentationOptions
            ' Preset for windows that remember their layout: placement RestoreUserChoice with the
            ' restore and save switches on. These survive Normalize only when persistenceKey is
            ' non-blank; otherwise the placement degrades to Auto and nothing is restored or
            ' saved.
            Return New DRAVOLIOWindowPresentationOptions() With {
                .PersistenceKey = persistenceKey,
                .StartupPlacement = DRAVOLIOWindowStartupPlacement.RestoreUserChoice,
                .RestoreUserChoice = True,
                .RestoreProfileChoice = True,
                .SaveUserChoice = True
            }
        End Function

        ''' <summary>
        ''' 建立一次性的呈现选项。
        ''' </summary>
        ''' <param name="placement">指定启动呈现策略。</param>
        ''' <returns>一次性呈现选项。</returns>
        Friend Shared Function OneShot(Optional placement As DRAVOLIOWindowStartupPlacement = DRAVOLIOWindowStartupPlacement.CenterOnScreen) As DRAVOLIOWindowPresentationOptions
            ' Preset for windows that remember nothing: every restore and save switch is off and
            ' no key is set, so Plan goes straight to the requested placement or the profile
            ' default. Plan has no branch for CenterOnScreen; it reaches the centred profile
            ' rectangle by falling through.
            Return New DRAVOLIOWindowPresentationOptions() With {
                .StartupPlacement = placement,
                .RestoreUserChoice = False,
                .RestoreProfileChoice = False,
                .SaveUserChoice = False
            }
        End Function

        ''' <summary>
        ''' 规范化呈现选项。
        ''' </summary>
        ''' <param name="options">调用方给出的呈现选项。</param>
        ''' <param name="profile">默认呈现 Profile。</param>
        ''' <returns>供呈现计划阶段消费的规范化选项。</returns>
        Friend Shared Function Normalize(options As DRAVOLIOWindowPresentationOptions,
                                         profile As DRAVOLIOWindowPresentationProfile) As DRAVOLIOWindowPresentationOptions
            ' When options are supplied, the same instance is changed and returned, so the
            ' caller's object carries the adjusted flags afterwards. Nothing becomes a fresh
            ' instance with placement Auto, no key, and the restore and save switches on.
            Dim normalizedOptions As DRAVOLIOWindowPresentationOptions = If(options, New DRAVOLIOWindowPresentationOptions())
            Dim normalizedProfile As DRAVOLIOWindowPresentationProfile =
                    DRAVOLIOWindowPresentationProfile.Normalize(profile)

            ' Unless the host opted in with ApplySizeProfile, the size axis is overwritten with
            ' the profile's, so a SizeProfileKind set without the flag is ignored.
            If Not normalizedOptions.ApplySizeProfile Then
                normalizedOptions.SizeProfileKind = normalizedProfile.SizeProfileKind
            End If

            ' Without a usable key nothing can be loaded or saved, so all three persistence
            ' switches are cleared and a RestoreUserChoice placement is downgraded to Auto; for
            ' that reason default options passed without a key never restore.
            If String.IsNullOrWhiteSpace(normalizedOptions.PersistenceKey) Then
                normalizedOptions.RestoreUserChoice = False
                normalizedOptions.RestoreProfileChoice = False
                normalizedOptions.SaveUserChoice = False
                If normalizedOptions.StartupPlacement = DRAVOLIOWindowStartupPlacement.RestoreUserChoice Then
                    normalizedOptions.StartupPlacement = DRAVOLIOWindowStartupPlacement.Auto
                End If
            End If

            Return normalizedOptions
        End Function

    End Class

End Namespace
