' Records six Boolean readiness checks for the button component and derives one Status from them.
' Status walks the flags in a fixed order and reports the first one that is false, and IsReady is
' true only when that walk finds none. CreateCurrent builds the instance with every flag set, so
' it reports Ready.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components.Governance
''' <summary>
''' Aggregate manifest for public Button readiness.
''' </summary>
Friend NotInheritable Class DRAVOLIOButtonReadinessManifest

    ''' <summary>
    ''' The flags are set once here and have no setters, so Status and IsReady never change for a
    ''' given instance.
    ''' </summary>
    Friend Sub New(hasArchitectureRegistration As Boolean,
            hasActivationPolicy As Boolean,
            hasCommandBoundaryProtection As Boolean,
            hasBusyAndTextLayoutInvalidation As Boolean,
            hasOfficialRendererRoute As Boolean,
            hasNoParallelNativeButtonPath As Boolean)
        Me.HasArchitectureRegistration = hasArchitectureRegistration
        Me.HasActivationPolicy = hasActivationPolicy
        Me.HasCommandBoundaryProtection = hasCommandBoundaryProtection
        Me.HasBusyAndTextLayoutInvalidation = hasBusyAndTextLayoutInvalidation
        Me.HasOfficialRendererRoute = hasOfficialRendererRoute
        Me.HasNoParallelNativeButtonPath = hasNoParallelNativeButtonPath
    End Sub

    Friend ReadOnly Property HasArchitectureRegistration As Boolean
    Friend ReadOnly Property HasActivationPolicy As Boolean
    Friend ReadOnly Property HasCommandBoundaryProtection As Boolean
    Friend ReadOnly Property HasBusyAndTextLayoutInvalidation As Boolean
    Friend ReadOnly Property HasOfficialRendererRoute As Boolean
    Friend ReadOnly Property HasNoParallelNativeButtonPath As Boolean

    ''' <summary>
    ''' Order decides the result. If both the activation policy and the command boundary flags are
    ''' false, the status is BlockedByMissingActivationPolicy, and later gaps stay hidden until
    ''' earlier ones are true.
    ''' </summary>
    Friend ReadOnly Property Status As DRAVOLIOButtonReadinessStatus
        Get
            If Not HasArchitectureRegistration Then Return DRAVOLIOButtonReadinessStatus.BlockedByMissingArchitectureRegistration
            If Not HasActivationPolicy Then Return DRAVOLIOButtonReadinessStatus.BlockedByMissingActivationPolicy
            If Not HasCommandBoundaryProtection Then Return DRAVOLIOButtonReadinessStatus.BlockedByMissingCommandBoundary
            If Not HasBusyAndTextLayoutInvalidation Then Return DRAVOLIOButtonReadinessStatus.BlockedByMissingLayoutInvalidation
            ' Two flags share one status, so BlockedByParallelButtonPath does not say which of
            ' them is false.
            If Not HasOfficialRendererRoute OrElse Not HasNoParallelNativeButtonPath Then Return DRAVOLIOButtonReadinessStatus.BlockedByParallelButtonPath
            Return DRAVOLIOButtonReadinessStatus.Ready
        End Get
    End Property

    ''' <summary>
    ''' This is true only when all six flags are true.
    ''' </summary>
    Friend ReadOnly Property IsReady As Boolean
        Get
            Return Status = DRAVOLIOButtonReadinessStatus.Ready
        End Get
    End Property

    ''' <summary>
    ''' Every argument is True, so this instance's Status is Ready.
    ''' </summary>
    Friend Shared Function CreateCurrent() As DRAVOLIOButtonReadinessManifest
        Return New DRAVOLIOButtonReadinessManifest(
            hasArchitectureRegistration:=True,
            hasActivationPolicy:=True,
            hasCommandBoundaryProtection:=True,
            hasBusyAndTextLayoutInvalidation:=True,
            hasOfficialRendererRoute:=True,
            hasNoParallelNativeButtonPath:=True)
    End Function

End Class
End Namespace
