' Records six Boolean readiness checks for the split button and derives one Status. Status walks
' the flags in a fixed order and returns the first blocking reason. The last two flags share a
' single reason, so that reason cannot tell them apart. IsReady compares Status with Ready, and
' CreateCurrent builds the all-true instance, which reports Ready.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components.Governance
''' <summary>
''' Aggregate manifest for SplitButton enterprise component readiness.
''' </summary>
Friend NotInheritable Class DRAVOLIOSplitButtonReadinessManifest

    ''' <summary>
    ''' The flags are captured once and exposed read-only, so Status is stable.
    ''' </summary>
    Friend Sub New(hasArchitectureRegistration As Boolean,
            hasSegmentPolicy As Boolean,
            hasKeyboardSegmentSemantics As Boolean,
            hasMenuMutationClosePolicy As Boolean,
            hasOfficialFloatMenuRoute As Boolean,
            hasNoParallelMenuOrWrapperPath As Boolean)
        Me.HasArchitectureRegistration = hasArchitectureRegistration
        Me.HasSegmentPolicy = hasSegmentPolicy
        Me.HasKeyboardSegmentSemantics = hasKeyboardSegmentSemantics
        Me.HasMenuMutationClosePolicy = hasMenuMutationClosePolicy
        Me.HasOfficialFloatMenuRoute = hasOfficialFloatMenuRoute
        Me.HasNoParallelMenuOrWrapperPath = hasNoParallelMenuOrWrapperPath
    End Sub

    Friend ReadOnly Property HasArchitectureRegistration As Boolean
    Friend ReadOnly Property HasSegmentPolicy As Boolean
    Friend ReadOnly Property HasKeyboardSegmentSemantics As Boolean
    Friend ReadOnly Property HasMenuMutationClosePolicy As Boolean
    Friend ReadOnly Property HasOfficialFloatMenuRoute As Boolean
    Friend ReadOnly Property HasNoParallelMenuOrWrapperPath As Boolean

    ''' <summary>
    ''' The first false flag in this order decides the status. With both segment policy and keyboard
    ''' semantics false, the result is BlockedByMissingSegmentPolicy.
    ''' </summary>
    Friend ReadOnly Property Status As DRAVOLIOSplitButtonReadinessStatus
        Get
            If Not HasArchitectureRegistration Then Return DRAVOLIOSplitButtonReadinessStatus.BlockedByMissingArchitectureRegistration
            If Not HasSegmentPolicy Then Return DRAVOLIOSplitButtonReadinessStatus.BlockedByMissingSegmentPolicy
            If Not HasKeyboardSegmentSemantics Then Return DRAVOLIOSplitButtonReadinessStatus.BlockedByMissingKeyboardSemantics
            ' The menu mutation close flag reports as BlockedByMissingMenuLifecycle.
            If Not HasMenuMutationClosePolicy Then Return DRAVOLIOSplitButtonReadinessStatus.BlockedByMissingMenuLifecycle
            ' A false float menu route or a false no-parallel-path flag both lead to
            ' BlockedByParallelMenuPath.
            If Not HasOfficialFloatMenuRoute OrElse Not HasNoParallelMenuOrWrapperPath Then
                Return DRAVOLIOSplitButtonReadinessStatus.BlockedByParallelMenuPath
            End If
            Return DRAVOLIOSplitButtonReadinessStatus.Ready
        End Get
    End Property

    ''' <summary>
    ''' This is true only when all six flags are true.
    ''' </summary>
    Friend ReadOnly Property IsReady As Boolean
        Get
            Return Status = DRAVOLIOSplitButtonReadinessStatus.Ready
        End Get
    End Property

    ''' <summary>
    ''' Every argument is True, so this instance reports Ready.
    ''' </summary>
    Friend Shared Function CreateCurrent() As DRAVOLIOSplitButtonReadinessManifest
        Return New DRAVOLIOSplitButtonReadinessManifest(
            hasArchitectureRegistration:=True,
            hasSegmentPolicy:=True,
            hasKeyboardSegmentSemantics:=True,
            hasMenuMutationClosePolicy:=True,
            hasOfficialFloatMenuRoute:=True,
            hasNoParallelMenuOrWrapperPath:=True)
    End Function

End Class
End Namespace
