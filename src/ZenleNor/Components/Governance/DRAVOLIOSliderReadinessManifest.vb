' Holds eight readiness flags for the slider and groups them into four possible blocks plus Ready.
' Unlike the other manifests, several flags share one block through OrElse checks, so the status
' alone does not say which flag in a group is false. Status is recomputed on each read, and
' IsReady compares it with Ready. CreateCurrent sets all flags true, so it reports Ready.
Namespace ZenleNor.Components.Governance

    Friend NotInheritable Class DRAVOLIOSliderReadinessManifest

        ''' <summary>
        ''' Only stores the eight flags, with no checks. Any combination is accepted.
        ''' </summary>
        Friend Sub New(hasArchitectureRegistration As Boolean, hasApplicationGateway As Boolean, hasPremiumInputSurface As Boolean, hasRangeNormalizationPolicy As Boolean, hasKeyboardStepPolicy As Boolean, hasCultureAwareValueFormatting As Boolean, hasNoParallelRangeOrBindingPath As Boolean, hasNoRunnerOrNativeWrapperPath As Boolean)
            Me.HasArchitectureRegistration = hasArchitectureRegistration
            Me.HasApplicationGateway = hasApplicationGateway
            Me.HasPremiumInputSurface = hasPremiumInputSurface
            Me.HasRangeNormalizationPolicy = hasRangeNormalizationPolicy
            Me.HasKeyboardStepPolicy = hasKeyboardStepPolicy
            Me.HasCultureAwareValueFormatting = hasCultureAwareValueFormatting
            Me.HasNoParallelRangeOrBindingPath = hasNoParallelRangeOrBindingPath
            Me.HasNoRunnerOrNativeWrapperPath = hasNoRunnerOrNativeWrapperPath
        End Sub

        Friend ReadOnly Property HasArchitectureRegistration As Boolean
        Friend ReadOnly Property HasApplicationGateway As Boolean
        Friend ReadOnly Property HasPremiumInputSurface As Boolean
        Friend ReadOnly Property HasRangeNormalizationPolicy As Boolean
        Friend ReadOnly Property HasKeyboardStepPolicy As Boolean
        Friend ReadOnly Property HasCultureAwareValueFormatting As Boolean
        Friend ReadOnly Property HasNoParallelRangeOrBindingPath As Boolean
        Friend ReadOnly Property HasNoRunnerOrNativeWrapperPath As Boolean

        ''' <summary>
        ''' IsReady is declared before Status, but it simply reads Status each time. It is true only
        ''' when all eight flags are true.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOSliderReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' The groups are checked in order: registration, then range, then the parallel path, then
        ''' the runner or native wrapper path. If HasKeyboardStepPolicy and
        ''' HasNoRunnerOrNativeWrapperPath are both false, Status returns
        ''' BlockedByMissingRangePolicy.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOSliderReadinessStatus
            Get
                ' A missing application gateway is reported under the same
                ' BlockedByMissingArchitectureRegistration status as a missing registration.
                If Not HasArchitectureRegistration OrElse Not HasApplicationGateway Then
                    Return DRAVOLIOSliderReadinessStatus.BlockedByMissingArchitectureRegistration
                End If
                ' Keyboard stepping and culture-aware formatting fall under
                ' BlockedByMissingRangePolicy along with range normalization.
                If Not HasRangeNormalizationPolicy OrElse Not HasKeyboardStepPolicy OrElse Not HasCultureAwareValueFormatting Then
                    Return DRAVOLIOSliderReadinessStatus.BlockedByMissingRangePolicy
                End If
                ' HasPremiumInputSurface is checked after the range group, and a false value is
                ' reported as BlockedByParallelRangeOrBindingPath, not under its own status.
                If Not HasPremiumInputSurface OrElse Not HasNoParallelRangeOrBindingPath Then
                    Return DRAVOLIOSliderReadinessStatus.BlockedByParallelRangeOrBindingPath
                End If
                If Not HasNoRunnerOrNativeWrapperPath Then
                    Return DRAVOLIOSliderReadinessStatus.BlockedByRunnerOrNativeWrapperPath
                End If

                Return DRAVOLIOSliderReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' Passes True for all eight flags, so Status is Ready. Setting one argument to False
        ''' reports its group's block, or an earlier group's block if one is also false.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOSliderReadinessManifest
            Return New DRAVOLIOSliderReadinessManifest(
                hasArchitectureRegistration:=True,
                hasApplicationGateway:=True,
                hasPremiumInputSurface:=True,
                hasRangeNormalizationPolicy:=True,
                hasKeyboardStepPolicy:=True,
                hasCultureAwareValueFormatting:=True,
                hasNoParallelRangeOrBindingPath:=True,
                hasNoRunnerOrNativeWrapperPath:=True)
        End Function

    End Class

End Namespace
