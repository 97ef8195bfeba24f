Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Components
''' <summary>
''' Production handoff evidence for the Content Carousel control surface.
''' </summary>
Friend NotInheritable Class DRAVOLIOContentCarouselReadinessManifest
    ''' <summary>
    ''' Status matches the flags only when built by CreateDefault; the constructor accepts any
    ''' combination.
    ''' </summary>
    Friend ReadOnly Property Status As DRAVOLIOContentCarouselReadinessStatus
    ''' <summary>
    ''' CreateDefault collects seven policy checks from DRAVOLIOContentCarouselPolicy plus a fixed
    ''' official-surface flag, reduces them to one readiness status, and returns all of them
    ''' together in a manifest. Every property is ReadOnly and is set only in the constructor, so a
    ''' manifest cannot change after it is built. Callers can read both the overall status and each
    ''' individual check that produced it.
    ''' </summary>
    Friend ReadOnly Property HasOfficialControlSurface As Boolean
    ''' <summary>
    ''' Each HasNo flag is True when its policy check passed; a False value is what makes
    ''' CreateDefault pick the matching Blocked status.
    ''' </summary>
    Friend ReadOnly Property HasNoGalleryOrImageViewerPath As Boolean
    Friend ReadOnly Property HasNoImageLoadingPath As Boolean
    Friend ReadOnly Property HasNoSlideDeckEnginePath As Boolean
    Friend ReadOnly Property HasNoOnboardingFlowPath As Boolean
    Friend ReadOnly Property HasNoContentProviderPath As Boolean
    Friend ReadOnly Property HasNoAutoRotationClockPath As Boolean
    Friend ReadOnly Property HasNoTransitionSchedulerPath As Boolean

    ''' <summary>
    ''' Writes the underscore-prefixed backing fields that Visual Basic creates for each ReadOnly
    ''' auto-property, and copies the arguments as given without checking them.
    ''' </summary>
    Friend Sub New(
            status As DRAVOLIOContentCarouselReadinessStatus,
            hasOfficialControlSurface As Boolean,
            hasNoGalleryOrImageViewerPath As Boolean,
            hasNoImageLoadingPath As Boolean,
            hasNoSlideDeckEnginePath As Boolean,
            hasNoOnboardingFlowPath As Boolean,
            hasNoContentProviderPath As Boolean,
            hasNoAutoRotationClockPath As Boolean,
            hasNoTransitionSchedulerPath As Boolean)

        Me._Status = status
        Me._HasOfficialControlSurface = hasOfficialControlSurface
        Me._HasNoGalleryOrImageViewerPath = hasNoGalleryOrImageViewerPath
        Me._HasNoImageLoadingPath = hasNoImageLoadingPath
        Me._HasNoSlideDeckEnginePath = hasNoSlideDeckEnginePath
        Me._HasNoOnboardingFlowPath = hasNoOnboardingFlowPath
        Me._HasNoContentProviderPath = hasNoContentProviderPath
        Me._HasNoAutoRotationClockPath = hasNoAutoRotationClockPath
        Me._HasNoTransitionSchedulerPath = hasNoTransitionSchedulerPath
    End Sub

    ''' <summary>
    ''' Each failing check overwrites status, so the last failing check in this order wins. If both
    ''' image loading and transition scheduler fail, the result is BlockedByTransitionSchedulerLeak.
    ''' Reordering these blocks changes what is reported.
    ''' </summary>
    Friend Shared Function CreateDefault() As DRAVOLIOContentCarouselReadinessManifest
        ' Fixed True, so CreateDefault never reports IncompleteEvidence.
        Dim hasOfficialControlSurface As Boolean = True
        ' Each policy check is called once, in this order, and its result is kept in a local so
        ' the same value feeds both the status and the returned manifest.
        Dim hasNoGalleryOrImageViewerPath As Boolean = DRAVOLIOContentCarouselPolicy.HasNoGalleryOrImageViewerPath()
        Dim hasNoImageLoadingPath As Boolean = DRAVOLIOContentCarouselPolicy.HasNoImageLoadingPath()
        Dim hasNoSlideDeckEnginePath As Boolean = DRAVOLIOContentCarouselPolicy.HasNoSlideDeckEnginePath()
        Dim hasNoOnboardingFlowPath As Boolean = DRAVOLIOContentCarouselPolicy.HasNoOnboardingFlowPath()
        Dim hasNoContentProviderPath As Boolean = DRAVOLIOContentCarouselPolicy.HasNoContentProviderPath()
        Dim hasNoAutoRotationClockPath As Boolean = DRAVOLIOContentCarouselPolicy.HasNoAutoRotationClockPath()
        Dim hasNoTransitionSchedulerPath As Boolean = DRAVOLIOContentCarouselPolicy.HasNoTransitionSchedulerPath()

        ' Stays Ready only when every check below passes.
        Dim status As DRAVOLIOContentCarouselReadinessStatus = DRAVOLIOContentCarouselReadinessStatus.Ready
        ' IncompleteEvidence has the lowest priority, because a later failing leak check replaces
        ' it.
        If Not hasOfficialControlSurface Then
            status = DRAVOLIOContentCarouselReadinessStatus.IncompleteEvidence
        End If

        ' Suppose the gallery and content-provider checks both fail: status first becomes
        ' BlockedByGalleryOrImageViewerLeak, then the content-provider block below overwrites it
        ' with BlockedByContentProviderLeak.
        If Not hasNoGalleryOrImageViewerPath Then
            status = DRAVOLIOContentCarouselReadinessStatus.BlockedByGalleryOrImageViewerLeak
        End If

        If Not hasNoImageLoadingPath Then
            status = DRAVOLIOContentCarouselReadinessStatus.BlockedByImageLoadingLeak
        End If

        If Not hasNoSlideDeckEnginePath Then
            status = DRAVOLIOContentCarouselReadinessStatus.BlockedBySlideDeckEngineLeak
        End If

        If Not hasNoOnboardingFlowPath Then
            status = DRAVOLIOContentCarouselReadinessStatus.BlockedByOnboardingFlowLeak
        End If

        If Not hasNoContentProviderPath Then
            status = DRAVOLIOContentCarouselReadinessStatus.BlockedByContentProviderLeak
        End If

        ' An auto-rotation clock failure is reported only if the transition scheduler check, which
        ' runs after it, passes.
        If Not hasNoAutoRotationClockPath Then
            status = DRAVOLIOContentCarouselReadinessStatus.BlockedByAutoRotationClockLeak
        End If

        ' This is the final check, so its status replaces any earlier one.
        If Not hasNoTransitionSchedulerPath Then
            status = DRAVOLIOContentCarouselReadinessStatus.BlockedByTransitionSchedulerLeak
        End If

        ' The returned flags are the same locals that decided the status, so a manifest built here
        ' always has a status that agrees with its flags.
        Return New DRAVOLIOContentCarouselReadinessManifest(
            status,
            hasOfficialControlSurface,
            hasNoGalleryOrImageViewerPath,
            hasNoImageLoadingPath,
            hasNoSlideDeckEnginePath,
            hasNoOnboardingFlowPath,
            hasNoContentProviderPath,
            hasNoAutoRotationClockPath,
            hasNoTransitionSchedulerPath)
    End Function
End Class
End Namespace
