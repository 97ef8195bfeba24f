' Holds five readiness flags for the toggle switch and turns them into a single status. The first
' false flag, in declaration order, decides the block. Status is recomputed on each read from the
' read-only flags, and IsReady tests it against Ready. CreateCurrent sets every flag to True, so
' its instance is Ready.
Namespace ZenleNor.Components.Governance

    ''' <summary>
    ''' Controls architecture-level readiness for the DRAVOLIO toggle switch component
    ''' without activating renderer/theme implementation files.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOToggleSwitchReadinessManifest

        ''' <summary>
        ''' Only stores the flags. Any combination is accepted, and the instance does not change
        ''' afterwards.
        ''' </summary>
        Friend Sub New(hasInteractionPolicy As Boolean, hasKeyboardStateRules As Boolean, hasPremiumThumbGeometry As Boolean, hasOfficialThemeSurfaceRoute As Boolean, hasNoPublicApiLeak As Boolean)
            Me.HasInteractionPolicy = hasInteractionPolicy
            Me.HasKeyboardStateRules = hasKeyboardStateRules
            Me.HasPremiumThumbGeometry = hasPremiumThumbGeometry
            Me.HasOfficialThemeSurfaceRoute = hasOfficialThemeSurfaceRoute
            Me.HasNoPublicApiLeak = hasNoPublicApiLeak
        End Sub

        Friend ReadOnly Property HasInteractionPolicy As Boolean
        Friend ReadOnly Property HasKeyboardStateRules As Boolean
        Friend ReadOnly Property HasPremiumThumbGeometry As Boolean
        Friend ReadOnly Property HasOfficialThemeSurfaceRoute As Boolean
        Friend ReadOnly Property HasNoPublicApiLeak As Boolean

        ''' <summary>
        ''' Checks run in this order: interaction policy, keyboard state rules, thumb geometry,
        ''' theme surface route, public API leak. With HasKeyboardStateRules and
        ''' HasOfficialThemeSurfaceRoute both false, Status returns
        ''' BlockedByMissingKeyboardStateRules.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOToggleSwitchReadinessStatus
            Get
                If Not HasInteractionPolicy Then Return DRAVOLIOToggleSwitchReadinessStatus.BlockedByMissingInteractionPolicy
                If Not HasKeyboardStateRules Then Return DRAVOLIOToggleSwitchReadinessStatus.BlockedByMissingKeyboardStateRules
                If Not HasPremiumThumbGeometry Then Return DRAVOLIOToggleSwitchReadinessStatus.BlockedByMissingPremiumThumbGeometry
                If Not HasOfficialThemeSurfaceRoute Then Return DRAVOLIOToggleSwitchReadinessStatus.BlockedByMissingOfficialThemeSurfaceRoute
                ' HasNoPublicApiLeak is phrased negatively: False means a leak is present, which
                ' yields BlockedByPublicApiLeak.
                If Not HasNoPublicApiLeak Then Return DRAVOLIOToggleSwitchReadinessStatus.BlockedByPublicApiLeak

                Return DRAVOLIOToggleSwitchReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' True only when all five flags are true, since each false flag returns a block before
        ''' Ready.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOToggleSwitchReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' All five arguments are True, so IsReady is True. Setting any argument to False makes
        ''' Status report the earliest false flag's block.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOToggleSwitchReadinessManifest
            Return New DRAVOLIOToggleSwitchReadinessManifest(
                hasInteractionPolicy:=True,
                hasKeyboardStateRules:=True,
                hasPremiumThumbGeometry:=True,
                hasOfficialThemeSurfaceRoute:=True,
                hasNoPublicApiLeak:=True)
        End Function

    End Class

End Namespace
