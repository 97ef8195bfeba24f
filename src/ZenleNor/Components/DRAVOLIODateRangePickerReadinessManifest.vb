' Holds a fixed set of readiness flags for the date range picker and folds them into a single
' IsReady answer. Instances come only from CreateCurrent because the constructor is private, and
' every property is read-only once the constructor has run.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components

Friend NotInheritable Class DRAVOLIODateRangePickerReadinessManifest

    ''' <summary>
    ''' Stores each flag as given, keeping a null control name as an empty string.
    ''' </summary>
    Private Sub New(status As DRAVOLIODateRangePickerReadinessStatus, controlName As String,
                    hasOfficialDatePickerEndpoints As Boolean,
                    hasRangeNormalizationAndEndpointConstraints As Boolean,
                    hasCultureRangeDisplay As Boolean,
                    hasKeyboardRangePolicy As Boolean,
                    hasClearResetGateway As Boolean,
                    hasAccessibilityRangeText As Boolean,
                    hasNoParallelCalendarOrNativeWrapper As Boolean)
        Me.Status = status
        Me.ControlName = If(controlName, String.Empty)
        Me.HasOfficialDatePickerEndpoints = hasOfficialDatePickerEndpoints
        Me.HasRangeNormalizationAndEndpointConstraints = hasRangeNormalizationAndEndpointConstraints
        Me.HasCultureRangeDisplay = hasCultureRangeDisplay
        Me.HasKeyboardRangePolicy = hasKeyboardRangePolicy
        Me.HasClearResetGateway = hasClearResetGateway
        Me.HasAccessibilityRangeText = hasAccessibilityRangeText
        Me.HasNoParallelCalendarOrNativeWrapper = hasNoParallelCalendarOrNativeWrapper
    End Sub

    Friend ReadOnly Property Status As DRAVOLIODateRangePickerReadinessStatus
    Friend ReadOnly Property ControlName As String
    Friend ReadOnly Property HasOfficialDatePickerEndpoints As Boolean
    Friend ReadOnly Property HasRangeNormalizationAndEndpointConstraints As Boolean
    Friend ReadOnly Property HasCultureRangeDisplay As Boolean
    Friend ReadOnly Property HasKeyboardRangePolicy As Boolean
    Friend ReadOnly Property HasClearResetGateway As Boolean
    Friend ReadOnly Property HasAccessibilityRangeText As Boolean
    Friend ReadOnly Property HasNoParallelCalendarOrNativeWrapper As Boolean
    ''' <summary>
    ''' True only when the status is Ready and all seven flags are True; one False flag or any other
    ''' status makes the manifest not ready.
    ''' </summary>
    Friend ReadOnly Property IsReady As Boolean
        Get
            Return Status = DRAVOLIODateRangePickerReadinessStatus.Ready AndAlso
                   HasOfficialDatePickerEndpoints AndAlso
                   HasRangeNormalizationAndEndpointConstraints AndAlso
                   HasCultureRangeDisplay AndAlso
                   HasKeyboardRangePolicy AndAlso
                   HasClearResetGateway AndAlso
                   HasAccessibilityRangeText AndAlso
                   HasNoParallelCalendarOrNativeWrapper
        End Get
    End Property

    ''' <summary>
    ''' Builds the manifest with status Ready and every flag set to True, so IsReady on the result
    ''' is True; changing any argument here changes that outcome.
    ''' </summary>
    Friend Shared Function CreateCurrent() As DRAVOLIODateRangePickerReadinessManifest
        Return New DRAVOLIODateRangePickerReadinessManifest(
            DRAVOLIODateRangePickerReadinessStatus.Ready,
            controlName:="DRAVOLIODateRangePicker",
            hasOfficialDatePickerEndpoints:=True,
            hasRangeNormalizationAndEndpointConstraints:=True,
            hasCultureRangeDisplay:=True,
            hasKeyboardRangePolicy:=True,
            hasClearResetGateway:=True,
            hasAccessibilityRangeText:=True,
            hasNoParallelCalendarOrNativeWrapper:=True)
    End Function

End Class

End Namespace
