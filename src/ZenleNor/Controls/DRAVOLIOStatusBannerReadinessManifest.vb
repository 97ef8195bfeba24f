' Holds an immutable readiness record for the status banner: one status value plus seven boolean
' policy flags. The constructor sets them once and the properties only read them back.
' CreateCurrent yields the single configuration built here, Ready with all seven flags True.
Namespace ZenleNor.Controls
    Friend NotInheritable Class DRAVOLIOStatusBannerReadinessManifest
        ''' <summary>
        ''' Every argument is a positional Boolean except the first, so reordering these parameters
        ''' would silently shift meanings in CreateCurrent without a compile error.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOStatusBannerReadinessStatus,
                       hasVisualPolicy As Boolean,
                       hasSemanticTonePolicy As Boolean,
                       hasOfficialIconPolicy As Boolean,
                       hasWrappingPolicy As Boolean,
                       hasRtlTextPolicy As Boolean,
                       hasIntegratedAccentShapePolicy As Boolean,
                       parallelNotificationRouteAbsent As Boolean)
            Me.Status = status
            Me.HasVisualPolicy = hasVisualPolicy
            Me.HasSemanticTonePolicy = hasSemanticTonePolicy
            Me.HasOfficialIconPolicy = hasOfficialIconPolicy
            Me.HasWrappingPolicy = hasWrappingPolicy
            Me.HasRtlTextPolicy = hasRtlTextPolicy
            Me.HasIntegratedAccentShapePolicy = hasIntegratedAccentShapePolicy
            Me.ParallelNotificationRouteAbsent = parallelNotificationRouteAbsent
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOStatusBannerReadinessStatus
        Friend ReadOnly Property HasVisualPolicy As Boolean
        Friend ReadOnly Property HasSemanticTonePolicy As Boolean
        Friend ReadOnly Property HasOfficialIconPolicy As Boolean
        Friend ReadOnly Property HasWrappingPolicy As Boolean
        Friend ReadOnly Property HasRtlTextPolicy As Boolean
        Friend ReadOnly Property HasIntegratedAccentShapePolicy As Boolean
        ''' <summary>
        ''' This flag is phrased as an absence, so True is its ready value, like the other flags.
        ''' </summary>
        Friend ReadOnly Property ParallelNotificationRouteAbsent As Boolean

        Friend Shared Function CreateCurrent() As DRAVOLIOStatusBannerReadinessManifest
            Return New DRAVOLIOStatusBannerReadinessManifest(
                DRAVOLIOStatusBannerReadinessStatus.Ready,
                True,
                True,
                True,
                True,
                True,
                True,
                True)
        End Function
    End Class
End Namespace
