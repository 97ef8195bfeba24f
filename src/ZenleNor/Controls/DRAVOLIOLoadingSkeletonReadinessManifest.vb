Option Strict On
Option Explicit On


Namespace ZenleNor.Controls

  ''' <summary>
  ''' Immutable readiness record: every value is set once in the constructor, and only read-only
  ''' getters are exposed.
  ''' </summary>
  Friend NotInheritable Class DRAVOLIOLoadingSkeletonReadinessManifest


    '============================================================
    '$ 欄位定義 - Readiness 與 policy state | Backing state for readiness and policies
    '############################################################

    Private _Status As DRAVOLIOLoadingSkeletonReadinessStatus
    Private _HasVisualPolicy As Boolean
    Private _HasVariantGeometryPolicy As Boolean
    Private _HasDeterministicLineWidthPolicy As Boolean
    Private _HasReducedMotionStableRenderPolicy As Boolean
    ''' <summary>
    ''' The two Absent flags have the opposite sense to the Has flags: True means the route is not
    ''' needed, not that a policy exists.
    ''' </summary>
    Private _ClockOrMotionRouteAbsent As Boolean
    Private _ParallelLoadingRouteAbsent As Boolean

    ''' <summary>
    ''' Arguments are positional: status, then four Has flags, then two Absent flags. All are
    ''' Boolean, so a swapped pair still compiles without any warning.
    ''' </summary>
    Friend Sub New(status As DRAVOLIOLoadingSkeletonReadinessStatus, hasVisualPolicy As Boolean, hasVariantGeometryPolicy As Boolean, hasDeterministicLineWidthPolicy As Boolean, hasReducedMotionStableRenderPolicy As Boolean, clockOrMotionRouteAbsent As Boolean, parallelLoadingRouteAbsent As Boolean)
      _Status = status
      _HasVisualPolicy = hasVisualPolicy
      _HasVariantGeometryPolicy = hasVariantGeometryPolicy
      _HasDeterministicLineWidthPolicy = hasDeterministicLineWidthPolicy
      _HasReducedMotionStableRenderPolicy = hasReducedMotionStableRenderPolicy
      _ClockOrMotionRouteAbsent = clockOrMotionRouteAbsent
      _ParallelLoadingRouteAbsent = parallelLoadingRouteAbsent
    End Sub

    Friend ReadOnly Property Status() As DRAVOLIOLoadingSkeletonReadinessStatus
      Get
        '--------------------------------------------------------------------------
        'EN: Return the overall readiness status consumed by preview gates and docs.
        'TW: 回傳 preview gate 與文件驗證可消費的整體 readiness 狀態。
        '--------------------------------------------------------------------------
        Return _Status
      End Get
    End Property

    Friend ReadOnly Property HasVisualPolicy() As Boolean
      Get
        '-----------------------------------------------------------------------
        'EN: Return whether visual parameters are present.
        'TW: 回傳視覺參數是否已存在。
        '-----------------------------------------------------------------------
        Return _HasVisualPolicy
      End Get
    End Property

    Friend ReadOnly Property HasVariantGeometryPolicy() As Boolean
      Get
        '----------------------------------------------------------------------
        'EN: Return whether Inline, Block, and Screen geometry policy is present.
        'TW: 回傳 Inline、Block、Screen 幾何規則是否已存在。
        '----------------------------------------------------------------------
        Return _HasVariantGeometryPolicy
      End Get
    End Property

    Friend ReadOnly Property HasDeterministicLineWidthPolicy() As Boolean
      Get
        '--------------------------------------------------------------------------
        'EN: Return whether deterministic text line-width policy is present.
        'TW: 回傳 text line-width policy 是否使用固定可重現的寬度規則。
        '--------------------------------------------------------------------------
        Return _HasDeterministicLineWidthPolicy
      End Get
    End Property

    Friend ReadOnly Property HasReducedMotionStableRenderPolicy() As Boolean
      Get
        '-------------------------------------------------------------------------------
        'EN: Return whether reduced-motion or CLI stable rendering policy is present.
        'TW: 回傳 reduced-motion 或 CLI stable render policy 是否已存在。
        '-------------------------------------------------------------------------------
        Return _HasReducedMotionStableRenderPolicy
      End Get
    End Property

    Friend ReadOnly Property ClockOrMotionRouteAbsent() As Boolean
      Get
        '---------------------------------------------------------------------------
        'EN: Return whether no FrameClock, Render loop, Storyboard, or Animation route is required.
        'TW: 回傳系統是否不需要任何 FrameClock、Render loop、Storyboard 或 Animation 驅動。
        '---------------------------------------------------------------------------
        Return _ClockOrMotionRouteAbsent
      End Get
    End Property

    Friend ReadOnly Property ParallelLoadingRouteAbsent() As Boolean
      Get
        '-----------------------------------------------------------------------
        'EN: Return whether the system avoids a parallel loading layout pass.
        'TW: 回傳系統是否避免第二次平行 loading layout pass。
        '-----------------------------------------------------------------------
        Return _ParallelLoadingRouteAbsent
      End Get
    End Property

    ''' <summary>
    ''' Status is not derived from the flags. Ready is passed directly, so setting any flag to False
    ''' here leaves Status reporting Ready.
    ''' </summary>
    Friend Shared Function CreateCurrent() As DRAVOLIOLoadingSkeletonReadinessManifest
      ' A flag added to the constructor also needs a value here, in the same position.
      Return New DRAVOLIOLoadingSkeletonReadinessManifest(DRAVOLIOLoadingSkeletonReadinessStatus.Ready, True, True, True, True, True, True)
    End Function


  End Class

End Namespace
