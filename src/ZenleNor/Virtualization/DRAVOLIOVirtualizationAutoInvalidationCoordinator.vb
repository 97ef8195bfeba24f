' Compares each new environment stamp with the one kept from the previous call and, when they
' differ in a way that matters, tells the items controller to invalidate its measurements. The
' single field _lastStamp is the shared state. Evaluate reads it as the baseline, replaces it with
' the incoming stamp, and only then decides. Reset clears it so that the next Evaluate acts as a
' first call. Every call returns a decision holding the reason and both stamps, so callers can act
' on it even when no controller was passed.
Namespace ZenleNor.Virtualization
    Friend NotInheritable Class DRAVOLIOVirtualizationAutoInvalidationCoordinator
        Private _lastStamp As DRAVOLIOVirtualizationEnvironmentStamp = Nothing

        Friend ReadOnly Property HasBaseline As Boolean
            Get
                Return _lastStamp IsNot Nothing
            End Get
        End Property

        Friend ReadOnly Property LastStamp As DRAVOLIOVirtualizationEnvironmentStamp
            Get
                Return _lastStamp
            End Get
        End Property

        Friend Function Evaluate(currentStamp As DRAVOLIOVirtualizationEnvironmentStamp,
                                 controller As DRAVOLIOVirtualizedItemsController) As DRAVOLIOVirtualizationInvalidationDecision
            Dim resolvedStamp = If(currentStamp, DRAVOLIOVirtualizationEnvironmentStamp.Empty)
            Dim previousStamp = _lastStamp
            ' The baseline is replaced before any check, so a stamp that fails the readiness test
            ' still becomes the baseline for the next call.
            _lastStamp = resolvedStamp

            ' The first call after construction or Reset only records the baseline and never
            ' invalidates, and PreviousStamp in the result is Nothing.
            If previousStamp Is Nothing Then
                Return New DRAVOLIOVirtualizationInvalidationDecision(
                    False,
                    DRAVOLIOVirtualizationInvalidationReason.None,
                    Nothing,
                    resolvedStamp)
            End If

            If Not IsEnvironmentStampReadyForComparison(resolvedStamp) Then
                Return New DRAVOLIOVirtualizationInvalidationDecision(
                    False,
                    DRAVOLIOVirtualizationInvalidationReason.None,
                    previousStamp,
                    resolvedStamp)
            End If

            Dim reason = resolvedStamp.ResolveInvalidationReason(previousStamp)
            If reason = DRAVOLIOVirtualizationInvalidationReason.None Then
                Return New DRAVOLIOVirtualizationInvalidationDecision(
                    False,
                    reason,
                    previousStamp,
                    resolvedStamp)
            End If

            ' Without a controller the result still reports Invalidated as True with the reason,
            ' so the caller must act on it.
            If controller IsNot Nothing Then
                controller.InvalidateMeasurements(reason)
            End If

            Return New DRAVOLIOVirtualizationInvalidationDecision(
                True,
                reason,
                previousStamp,
                resolvedStamp)
        End Function

        Friend Sub Reset()
            _lastStamp = Nothing
        End Sub

        ''' <summary>
        ''' Stamps are compared only when IsValid holds and all eight revision counters are zero or
        ''' above; otherwise Evaluate skips the comparison for that call.
        ''' </summary>
        Private Shared Function IsEnvironmentStampReadyForComparison(stamp As DRAVOLIOVirtualizationEnvironmentStamp) As Boolean
            If stamp Is Nothing OrElse Not stamp.IsValid Then Return False

            Return stamp.ThemeRevision >= 0 AndAlso
                   stamp.DpiRevision >= 0 AndAlso
                   stamp.DensityRevision >= 0 AndAlso
                   stamp.FontRevision >= 0 AndAlso
                   stamp.LocalizationRevision >= 0 AndAlso
                   stamp.RtlRevision >= 0 AndAlso
                   stamp.ItemCollectionRevision >= 0 AndAlso
                   stamp.ControlSizeRevision >= 0
        End Function
    End Class
End Namespace
