' Records which time picker capabilities are declared present, as a status plus one Boolean flag
' per capability, and reduces them to a single IsReady answer. The constructor is private, so
' CreateCurrent is the only way to get a manifest, and it sets the status to Ready and every flag
' to True. Adding a capability takes four changes: a constructor parameter, a property, a term in
' IsReady and an argument in CreateCurrent. Leaving out the IsReady term would let the new flag be
' ignored in the readiness result.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOTimePickerReadinessManifest
        ''' <summary>
        ''' Each parameter is copied unchanged into the read-only property of the same name. The
        ''' control name is the only value given a fallback.
        ''' </summary>
        Private Sub New(status As DRAVOLIOTimePickerReadinessStatus,
                        controlName As String,
                        hasOfficialFloatPopup As Boolean,
                        hasFriendClockContent As Boolean,
                        hasCultureDisplayAndParse As Boolean,
                        hasKeyboardTimeTraversal As Boolean,
                        hasStepAndRangeClampPolicy As Boolean,
                        hasInlineManualEditSurface As Boolean,
                        hasManualEditCommitValidation As Boolean,
                        hasPreciseNowAction As Boolean,
                        hasConstrainedDigitManualEdit As Boolean,
                        hasCultureClockFormatPolicy As Boolean,
                        hasCommitClosePolicy As Boolean,
                        hasCompletedDigitAutoCommitPolicy As Boolean,
                        hasNoParallelClockOrNativeWrapper As Boolean)
            Me.Status = status
            ' A null name is stored as an empty string, so consumers can read ControlName without
            ' a null check.
            Me.ControlName = If(controlName, String.Empty)
            Me.HasOfficialFloatPopup = hasOfficialFloatPopup
            Me.HasFriendClockContent = hasFriendClockContent
            Me.HasCultureDisplayAndParse = hasCultureDisplayAndParse
            Me.HasKeyboardTimeTraversal = hasKeyboardTimeTraversal
            Me.HasStepAndRangeClampPolicy = hasStepAndRangeClampPolicy
            Me.HasInlineManualEditSurface = hasInlineManualEditSurface
            Me.HasManualEditCommitValidation = hasManualEditCommitValidation
            Me.HasPreciseNowAction = hasPreciseNowAction
            Me.HasConstrainedDigitManualEdit = hasConstrainedDigitManualEdit
            Me.HasCultureClockFormatPolicy = hasCultureClockFormatPolicy
            Me.HasCommitClosePolicy = hasCommitClosePolicy
            Me.HasCompletedDigitAutoCommitPolicy = hasCompletedDigitAutoCommitPolicy
            Me.HasNoParallelClockOrNativeWrapper = hasNoParallelClockOrNativeWrapper
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOTimePickerReadinessStatus
        Friend ReadOnly Property ControlName As String
        Friend ReadOnly Property HasOfficialFloatPopup As Boolean
        Friend ReadOnly Property HasFriendClockContent As Boolean
        Friend ReadOnly Property HasCultureDisplayAndParse As Boolean
        Friend ReadOnly Property HasKeyboardTimeTraversal As Boolean
        Friend ReadOnly Property HasStepAndRangeClampPolicy As Boolean
        Friend ReadOnly Property HasInlineManualEditSurface As Boolean
        Friend ReadOnly Property HasManualEditCommitValidation As Boolean
        Friend ReadOnly Property HasPreciseNowAction As Boolean
        Friend ReadOnly Property HasConstrainedDigitManualEdit As Boolean
        Friend ReadOnly Property HasCultureClockFormatPolicy As Boolean
        Friend ReadOnly Property HasCommitClosePolicy As Boolean
        Friend ReadOnly Property HasCompletedDigitAutoCommitPolicy As Boolean
        Friend ReadOnly Property HasNoParallelClockOrNativeWrapper As Boolean

        ''' <summary>
        ''' True only when the status is Ready and all thirteen capability flags are True. Any other
        ''' status, or any single False flag, makes the manifest not ready, and the AndAlso chain
        ''' stops at the first False term.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOTimePickerReadinessStatus.Ready AndAlso
                       HasOfficialFloatPopup AndAlso
                       HasFriendClockContent AndAlso
                       HasCultureDisplayAndParse AndAlso
                       HasKeyboardTimeTraversal AndAlso
                       HasStepAndRangeClampPolicy AndAlso
                       HasInlineManualEditSurface AndAlso
                       HasManualEditCommitValidation AndAlso
                       HasPreciseNowAction AndAlso
                       HasConstrainedDigitManualEdit AndAlso
                       HasCultureClockFormatPolicy AndAlso
                       HasCommitClosePolicy AndAlso
                       HasCompletedDigitAutoCommitPolicy AndAlso
                       HasNoParallelClockOrNativeWrapper
            End Get
        End Property

        ''' <summary>
        ''' Named arguments tie each Boolean to its parameter, so reordering the constructor's
        ''' parameters cannot quietly swap flags. With these values IsReady returns True.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOTimePickerReadinessManifest
            Return New DRAVOLIOTimePickerReadinessManifest(
                status:=DRAVOLIOTimePickerReadinessStatus.Ready,
                controlName:="DRAVOLIOTimePicker",
                hasOfficialFloatPopup:=True,
                hasFriendClockContent:=True,
                hasCultureDisplayAndParse:=True,
                hasKeyboardTimeTraversal:=True,
                hasStepAndRangeClampPolicy:=True,
                hasInlineManualEditSurface:=True,
                hasManualEditCommitValidation:=True,
                hasPreciseNowAction:=True,
                hasConstrainedDigitManualEdit:=True,
                hasCultureClockFormatPolicy:=True,
                hasCommitClosePolicy:=True,
                hasCompletedDigitAutoCommitPolicy:=True,
                hasNoParallelClockOrNativeWrapper:=True)
        End Function
    End Class

End Namespace
