Namespace ZenleNor.Controls
    ''' <summary>
    ''' Immutable set of tooltip readiness flags, assigned only through the constructor.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltipReadinessManifest
        ''' <summary>
        ''' Carries a readiness status and six Boolean flags that describe tooltip support. The
        ''' constructor copies each argument unchanged into a read-only auto-property, and
        ''' CreateCurrent is the factory that supplies the fixed values.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOTooltipReadinessStatus,
                       hasVisualPolicy As Boolean,
                       hasDelayGracePolicy As Boolean,
                       hasRtlTextPolicy As Boolean,
                       hasFloatRuntimeBoundary As Boolean,
                       publicTooltipContentRouteAbsent As Boolean,
                       parallelTooltipServiceAbsent As Boolean)
            ' No validation happens here, so any status value is stored as given, including one
            ' outside the enum's named members.
            Me.Status = status
            Me.HasVisualPolicy = hasVisualPolicy
            Me.HasDelayGracePolicy = hasDelayGracePolicy
            Me.HasRtlTextPolicy = hasRtlTextPolicy
            Me.HasFloatRuntimeBoundary = hasFloatRuntimeBoundary
            Me.PublicTooltipContentRouteAbsent = publicTooltipContentRouteAbsent
            Me.ParallelTooltipServiceAbsent = parallelTooltipServiceAbsent
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOTooltipReadinessStatus

        Friend ReadOnly Property HasVisualPolicy As Boolean

        Friend ReadOnly Property HasDelayGracePolicy As Boolean

        Friend ReadOnly Property HasRtlTextPolicy As Boolean

        Friend ReadOnly Property HasFloatRuntimeBoundary As Boolean

        ''' <summary>
        ''' Unlike the Has flags, True here and in ParallelTooltipServiceAbsent reports that
        ''' something is absent, so a manifest with every flag True still reads as fully ready.
        ''' </summary>
        Friend ReadOnly Property PublicTooltipContentRouteAbsent As Boolean

        Friend ReadOnly Property ParallelTooltipServiceAbsent As Boolean

        ''' <summary>
        ''' Returns a fixed manifest with status Ready and every flag True. Nothing is inspected at
        ''' runtime to produce these values.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOTooltipReadinessManifest
            ' The flags are passed by name, so reordering the constructor's Boolean parameters
            ' cannot silently swap values in this call.
            Return New DRAVOLIOTooltipReadinessManifest(
                DRAVOLIOTooltipReadinessStatus.Ready,
                hasVisualPolicy:=True,
                hasDelayGracePolicy:=True,
                hasRtlTextPolicy:=True,
                hasFloatRuntimeBoundary:=True,
                publicTooltipContentRouteAbsent:=True,
                parallelTooltipServiceAbsent:=True)
        End Function
    End Class
End Namespace
