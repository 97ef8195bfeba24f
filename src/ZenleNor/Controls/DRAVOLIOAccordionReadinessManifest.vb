Imports System

Namespace ZenleNor.Controls

    ''' <summary>
    ''' Internal readiness manifest for the future DRAVOLIOAccordion family.
    ''' This is a design guard only. It must not expose a runtime DRAVOLIOAccordion control yet.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAccordionReadinessManifest

        ''' <summary>
        ''' The constructor is private and only CreateCurrent calls it, so every manifest carries
        ''' the flags the section policy reports at that moment.
        ''' </summary>
        Private Sub New(status As DRAVOLIOAccordionReadinessStatus, hasSectionPolicy As Boolean, reusesExpanderDisclosureRoute As Boolean, hasSingleOpenPolicy As Boolean, parallelSectionRegistryAbsent As Boolean, animationClockOwnerAbsent As Boolean)
            Me.Status = status
            Me.HasSectionPolicy = hasSectionPolicy
            Me.ReusesExpanderDisclosureRoute = reusesExpanderDisclosureRoute
            Me.HasSingleOpenPolicy = hasSingleOpenPolicy
            Me.ParallelSectionRegistryAbsent = parallelSectionRegistryAbsent
            Me.AnimationClockOwnerAbsent = animationClockOwnerAbsent
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOAccordionReadinessStatus
        Friend ReadOnly Property HasSectionPolicy As Boolean
        Friend ReadOnly Property ReusesExpanderDisclosureRoute As Boolean
        Friend ReadOnly Property HasSingleOpenPolicy As Boolean
        Friend ReadOnly Property ParallelSectionRegistryAbsent As Boolean
        Friend ReadOnly Property AnimationClockOwnerAbsent As Boolean

        ''' <summary>
        ''' True only when the status is Ready and all five flags are true. A single false flag
        ''' makes the whole manifest not ready.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOAccordionReadinessStatus.Ready AndAlso
                    HasSectionPolicy AndAlso
                    ReusesExpanderDisclosureRoute AndAlso
                    HasSingleOpenPolicy AndAlso
                    ParallelSectionRegistryAbsent AndAlso
                    AnimationClockOwnerAbsent
            End Get
        End Property

        ''' <summary>
        ''' The four route flags are read from DRAVOLIOAccordionSectionPolicy, so changing one of
        ''' those properties changes IsReady without editing this method. HasSectionPolicy is always
        ''' passed as True.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOAccordionReadinessManifest
            Return New DRAVOLIOAccordionReadinessManifest(
                DRAVOLIOAccordionReadinessStatus.Ready,
                True,
                DRAVOLIOAccordionSectionPolicy.ReusesExpanderDisclosureRoute,
                DRAVOLIOAccordionSectionPolicy.HasSingleOpenPolicy,
                DRAVOLIOAccordionSectionPolicy.HasNoParallelSectionRegistry,
                DRAVOLIOAccordionSectionPolicy.HasNoAnimationClockOwner)
        End Function

    End Class

End Namespace
