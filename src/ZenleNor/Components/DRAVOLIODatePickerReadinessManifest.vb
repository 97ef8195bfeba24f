' Keeps one fixed set of readiness flags for the date picker control and folds them into a single
' ready answer. The constructor is private, so CreateCurrent is the only way to get an instance.
' It supplies the Ready status and sets every flag to True, which makes IsReady True for each
' instance it returns. All values are read-only once built, so a manifest cannot change after it
' is created.
Option Strict On
Option Explicit On

Imports ZenleNor.Theming

Namespace ZenleNor.Components
Friend NotInheritable Class DRAVOLIODatePickerReadinessManifest
    Friend ReadOnly Property Status As DRAVOLIODatePickerReadinessStatus
    Friend ReadOnly Property ControlName As String
    Friend ReadOnly Property HasOfficialFloatPopup As Boolean
    Friend ReadOnly Property HasFriendCalendarContent As Boolean
    Friend ReadOnly Property HasCultureDisplayAndParse As Boolean
    Friend ReadOnly Property HasKeyboardDateTraversal As Boolean
    Friend ReadOnly Property HasRangeClampPolicy As Boolean
    Friend ReadOnly Property HasMonthYearSelector As Boolean
    Friend ReadOnly Property HasTwoHundredYearWindowPolicy As Boolean
    Friend ReadOnly Property HasNoParallelCalendarOrNativeWrapper As Boolean

    Private Sub New(status As DRAVOLIODatePickerReadinessStatus,
                    controlName As String,
                    hasOfficialFloatPopup As Boolean,
                    hasFriendCalendarContent As Boolean,
                    hasCultureDisplayAndParse As Boolean,
                    hasKeyboardDateTraversal As Boolean,
                    hasRangeClampPolicy As Boolean,
                    hasMonthYearSelector As Boolean,
                    hasTwoHundredYearWindowPolicy As Boolean,
                    hasNoParallelCalendarOrNativeWrapper As Boolean)
        Me._Status = status
        ' A Nothing name is stored as an empty string, so callers reading ControlName never
        ' receive Nothing.
        Me._ControlName = If(controlName, String.Empty)
        Me._HasOfficialFloatPopup = hasOfficialFloatPopup
        Me._HasFriendCalendarContent = hasFriendCalendarContent
        Me._HasCultureDisplayAndParse = hasCultureDisplayAndParse
        Me._HasKeyboardDateTraversal = hasKeyboardDateTraversal
        Me._HasRangeClampPolicy = hasRangeClampPolicy
        Me._HasMonthYearSelector = hasMonthYearSelector
        Me._HasTwoHundredYearWindowPolicy = hasTwoHundredYearWindowPolicy
        Me._HasNoParallelCalendarOrNativeWrapper = hasNoParallelCalendarOrNativeWrapper
    End Sub

    ''' <summary>
    ''' Needs the Ready status and all eight flags at once. AndAlso stops at the first failing term,
    ''' so a different status or any single False flag gives False.
    ''' </summary>
    Friend ReadOnly Property IsReady As Boolean
        Get
            Return Status = DRAVOLIODatePickerReadinessStatus.Ready AndAlso
                   HasOfficialFloatPopup AndAlso
                   HasFriendCalendarContent AndAlso
                   HasCultureDisplayAndParse AndAlso
                   HasKeyboardDateTraversal AndAlso
                   HasRangeClampPolicy AndAlso
                   HasMonthYearSelector AndAlso
                   HasTwoHundredYearWindowPolicy AndAlso
                   HasNoParallelCalendarOrNativeWrapper
        End Get
    End Property

    ''' <summary>
    ''' Builds a new instance on each call with the same hard-coded values. A flag that is to be
    ''' reported as not ready has to change here.
    ''' </summary>
    Friend Shared Function CreateCurrent() As DRAVOLIODatePickerReadinessManifest
        Return New DRAVOLIODatePickerReadinessManifest(
            DRAVOLIODatePickerReadinessStatus.Ready,
            "DRAVOLIODatePicker",
            True,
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
