' Captures the readiness of the avatar group as one status value plus eleven Boolean policy flags,
' all read-only and set only through the constructor. CreateCurrent builds the manifest by asking
' DRAVOLIOAvatarGroupLayoutPolicy for most flags and passing the answers in by position. The
' result is a snapshot taken at the moment of the call. It does not follow later changes in the
' policy, so code that needs fresh values must call CreateCurrent again.
Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOAvatarGroupReadinessManifest
        Friend ReadOnly Property Status As DRAVOLIOAvatarGroupReadinessStatus
        Friend ReadOnly Property HasLayoutPolicy As Boolean
        Friend ReadOnly Property HasOverflowCounterPolicy As Boolean
        Friend ReadOnly Property HasRtlOrderingPolicy As Boolean
        Friend ReadOnly Property HasKeyboardSelectionPolicy As Boolean
        Friend ReadOnly Property HasDisplayFirstSelectionPolicy As Boolean
        Friend ReadOnly Property HasPointerTopLayerPolicy As Boolean
        Friend ReadOnly Property HasHoverTopLayerSuppressedPolicy As Boolean
        Friend ReadOnly Property HasCircularVisualHitTestingPolicy As Boolean
        Friend ReadOnly Property HasActionableOverflowPopoverPolicy As Boolean
        Friend ReadOnly Property HasNoProfileEditorRoute As Boolean
        Friend ReadOnly Property ParallelPeopleDirectoryRouteAbsent As Boolean

        ''' <summary>
        ''' Every flag parameter is Boolean and is matched by position. Swapping two arguments still
        ''' compiles without any warning, so each call must follow the property order from
        ''' HasLayoutPolicy through ParallelPeopleDirectoryRouteAbsent.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOAvatarGroupReadinessStatus,
                       hasLayoutPolicy As Boolean,
                       hasOverflowCounterPolicy As Boolean,
                       hasRtlOrderingPolicy As Boolean,
                       hasKeyboardSelectionPolicy As Boolean,
                       hasDisplayFirstSelectionPolicy As Boolean,
                       hasPointerTopLayerPolicy As Boolean,
                       hasHoverTopLayerSuppressedPolicy As Boolean,
                       hasCircularVisualHitTestingPolicy As Boolean,
                       hasActionableOverflowPopoverPolicy As Boolean,
                       hasNoProfileEditorRoute As Boolean,
                       parallelPeopleDirectoryRouteAbsent As Boolean)
            ' ReadOnly auto-properties can be assigned only here, in the constructor. Once
            ' construction finishes, neither Status nor any flag can change, which is what lets
            ' callers treat an instance as a fixed snapshot.
            Me.Status = status
            Me.HasLayoutPolicy = hasLayoutPolicy
            Me.HasOverflowCounterPolicy = hasOverflowCounterPolicy
            Me.HasRtlOrderingPolicy = hasRtlOrderingPolicy
            Me.HasKeyboardSelectionPolicy = hasKeyboardSelectionPolicy
            Me.HasDisplayFirstSelectionPolicy = hasDisplayFirstSelectionPolicy
            Me.HasPointerTopLayerPolicy = hasPointerTopLayerPolicy
            Me.HasHoverTopLayerSuppressedPolicy = hasHoverTopLayerSuppressedPolicy
            Me.HasCircularVisualHitTestingPolicy = hasCircularVisualHitTestingPolicy
            Me.HasActionableOverflowPopoverPolicy = hasActionableOverflowPopoverPolicy
            Me.HasNoProfileEditorRoute = hasNoProfileEditorRoute
            Me.ParallelPeopleDirectoryRouteAbsent = parallelPeopleDirectoryRouteAbsent
        End Sub

        ''' <summary>
        ''' Most flags come from DRAVOLIOAvatarGroupLayoutPolicy each time this is called; only
        ''' layout and keyboard selection are fixed True. Status is Ready whatever those checks
        ''' return, so callers must read the flags, not Status alone. The last argument,
        ''' HasNoPeopleDirectoryRoute, fills ParallelPeopleDirectoryRouteAbsent.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOAvatarGroupReadinessManifest
            ' The arguments map by position: the first True fills HasLayoutPolicy and the second
            ' fills HasKeyboardSelectionPolicy. The policy calls run in argument order on every
            ' call, so each new manifest reflects only the policy answers at that moment.
            Return New DRAVOLIOAvatarGroupReadinessManifest(
                DRAVOLIOAvatarGroupReadinessStatus.Ready,
                True,
                DRAVOLIOAvatarGroupLayoutPolicy.HasOverflowCounterPolicy(),
                DRAVOLIOAvatarGroupLayoutPolicy.HasRtlOrderingPolicy(),
                True,
                DRAVOLIOAvatarGroupLayoutPolicy.HasDisplayFirstSelectionPolicy(),
                DRAVOLIOAvatarGroupLayoutPolicy.HasPointerTopLayerPolicy(),
                DRAVOLIOAvatarGroupLayoutPolicy.HasHoverTopLayerSuppressedPolicy(),
                DRAVOLIOAvatarGroupLayoutPolicy.HasCircularVisualHitTestingPolicy(),
                DRAVOLIOAvatarGroupLayoutPolicy.HasActionableOverflowPopoverPolicy(),
                DRAVOLIOAvatarGroupLayoutPolicy.HasNoProfileEditorRoute(),
                DRAVOLIOAvatarGroupLayoutPolicy.HasNoPeopleDirectoryRoute())
        End Function
    End Class
End Namespace
