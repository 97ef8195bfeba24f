' Builds a snapshot of readiness flags for the group box surface and folds them into a single
' IsReady answer. Outside code gets an instance only through CreateCurrent, which sets the status
' to Ready and reads most flags from the shared properties of DRAVOLIOGroupBoxSurfacePolicy. The
' private constructor copies its arguments into read-only properties, so a manifest never changes
' after it is created.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Controls

Friend NotInheritable Class DRAVOLIOGroupBoxReadinessManifest
    ''' <summary>
    ''' Private, so CreateCurrent is the only way to build a manifest; the arguments are stored as
    ''' given, with no checks.
    ''' </summary>
    Private Sub New(
        ByVal statusValue As DRAVOLIOGroupBoxReadinessStatus,
        ByVal hasSurfacePolicyValue As Boolean,
        ByVal hasSurfaceMaterialRouteValue As Boolean,
        ByVal hasChildSlotPolicyValue As Boolean,
        ByVal hasTitlePlatePolicyValue As Boolean,
        ByVal nativeGroupBoxWrapperAbsentValue As Boolean,
        ByVal parallelSurfaceRouteAbsentValue As Boolean)
        Me.Status = statusValue
        Me.HasSurfacePolicy = hasSurfacePolicyValue
        Me.HasSurfaceMaterialRoute = hasSurfaceMaterialRouteValue
        Me.HasChildSlotPolicy = hasChildSlotPolicyValue
        Me.HasTitlePlatePolicy = hasTitlePlatePolicyValue
        Me.NativeGroupBoxWrapperAbsent = nativeGroupBoxWrapperAbsentValue
        Me.ParallelSurfaceRouteAbsent = parallelSurfaceRouteAbsentValue
    End Sub

    ''' <summary>
    ''' IsReady compares this to Ready, so any other status value makes IsReady False whatever the
    ''' flags say.
    ''' </summary>
    Friend ReadOnly Property Status As DRAVOLIOGroupBoxReadinessStatus
    Friend ReadOnly Property HasSurfacePolicy As Boolean
    Friend ReadOnly Property HasSurfaceMaterialRoute As Boolean
    Friend ReadOnly Property HasChildSlotPolicy As Boolean
    Friend ReadOnly Property HasTitlePlatePolicy As Boolean
    ''' <summary>
    ''' The two Absent flags mean something is missing, yet True here still counts toward readiness,
    ''' the same way the Has flags do.
    ''' </summary>
    Friend ReadOnly Property NativeGroupBoxWrapperAbsent As Boolean
    Friend ReadOnly Property ParallelSurfaceRouteAbsent As Boolean

    Friend ReadOnly Property IsReady As Boolean
        Get
            ' Ready only when the status is Ready and every flag is True. A single False
            ' flag makes the whole manifest not ready.
            Return Status = DRAVOLIOGroupBoxReadinessStatus.Ready _
                AndAlso HasSurfacePolicy _
                AndAlso HasSurfaceMaterialRoute _
                AndAlso HasChildSlotPolicy _
                AndAlso HasTitlePlatePolicy _
                AndAlso NativeGroupBoxWrapperAbsent _
                AndAlso ParallelSurfaceRouteAbsent
        End Get
    End Property

    ''' <summary>
    ''' Surface policy presence is passed as a literal True, while the other flags come from
    ''' DRAVOLIOGroupBoxSurfacePolicy. Changing any of those properties changes IsReady.
    ''' </summary>
    Friend Shared Function CreateCurrent() As DRAVOLIOGroupBoxReadinessManifest
        ' Every policy property passed here currently returns True, so the manifest built here
        ' reports IsReady as True.
        Return New DRAVOLIOGroupBoxReadinessManifest(
            DRAVOLIOGroupBoxReadinessStatus.Ready,
            True,
            DRAVOLIOGroupBoxSurfacePolicy.HasSurfaceMaterialRoute,
            DRAVOLIOGroupBoxSurfacePolicy.HasChildSlotPolicy,
            DRAVOLIOGroupBoxSurfacePolicy.HasTitlePlatePolicy,
            DRAVOLIOGroupBoxSurfacePolicy.HasNoNativeGroupBoxWrapper,
            DRAVOLIOGroupBoxSurfacePolicy.HasNoParallelSurfaceRoute)
    End Function
End Class

End Namespace
