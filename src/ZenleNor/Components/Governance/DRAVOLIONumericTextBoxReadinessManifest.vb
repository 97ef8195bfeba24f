' Captures seven Boolean readiness checks for the numeric text box and reduces them to one Status.
' Status returns the blocking reason for the first false flag in a fixed order, with each flag
' mapped to its own status value. IsReady is true only when no flag is false. CreateCurrent passes
' True for all seven, so that manifest reports Ready.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components.Governance
''' <summary>
''' Aggregate manifest for public NumericTextBox readiness.
''' </summary>
Friend NotInheritable Class DRAVOLIONumericTextBoxReadinessManifest

    ''' <summary>
    ''' All seven flags are stored once, with no setters, so the result of Status never changes
    ''' after construction.
    ''' </summary>
    Friend Sub New(hasNumericPolicy As Boolean,
            hasOfficialTextInputBaseRoute As Boolean,
            hasCultureAwareParsing As Boolean,
            hasKeyboardStepPolicy As Boolean,
            hasNoNativeTextBoxRoute As Boolean,
            hasNoParallelNumericParser As Boolean,
            hasNoPublicApiLeak As Boolean)
        Me.HasNumericPolicy = hasNumericPolicy
        Me.HasOfficialTextInputBaseRoute = hasOfficialTextInputBaseRoute
        Me.HasCultureAwareParsing = hasCultureAwareParsing
        Me.HasKeyboardStepPolicy = hasKeyboardStepPolicy
        Me.HasNoNativeTextBoxRoute = hasNoNativeTextBoxRoute
        Me.HasNoParallelNumericParser = hasNoParallelNumericParser
        Me.HasNoPublicApiLeak = hasNoPublicApiLeak
    End Sub

    Friend ReadOnly Property HasNumericPolicy As Boolean
    Friend ReadOnly Property HasOfficialTextInputBaseRoute As Boolean
    Friend ReadOnly Property HasCultureAwareParsing As Boolean
    Friend ReadOnly Property HasKeyboardStepPolicy As Boolean
    Friend ReadOnly Property HasNoNativeTextBoxRoute As Boolean
    Friend ReadOnly Property HasNoParallelNumericParser As Boolean
    Friend ReadOnly Property HasNoPublicApiLeak As Boolean

    ''' <summary>
    ''' Checks run in declaration order, and the first false flag wins. For example, if only culture
    ''' parsing and the parallel parser flags are false, the status is
    ''' BlockedByMissingCultureParsing.
    ''' </summary>
    Friend ReadOnly Property Status As DRAVOLIONumericTextBoxReadinessStatus
        Get
            If Not HasNumericPolicy Then Return DRAVOLIONumericTextBoxReadinessStatus.BlockedByMissingNumericPolicy
            ' The text input base route flag maps to BlockedByMissingInputBaseRoute.
            If Not HasOfficialTextInputBaseRoute Then Return DRAVOLIONumericTextBoxReadinessStatus.BlockedByMissingInputBaseRoute
            If Not HasCultureAwareParsing Then Return DRAVOLIONumericTextBoxReadinessStatus.BlockedByMissingCultureParsing
            If Not HasKeyboardStepPolicy Then Return DRAVOLIONumericTextBoxReadinessStatus.BlockedByMissingKeyboardStepPolicy
            ' The negative-named flags block when they are false. HasNoNativeTextBoxRoute = False
            ' yields BlockedByNativeTextBoxRoute.
            If Not HasNoNativeTextBoxRoute Then Return DRAVOLIONumericTextBoxReadinessStatus.BlockedByNativeTextBoxRoute
            If Not HasNoParallelNumericParser Then Return DRAVOLIONumericTextBoxReadinessStatus.BlockedByParallelNumericParser
            If Not HasNoPublicApiLeak Then Return DRAVOLIONumericTextBoxReadinessStatus.BlockedByPublicApiLeak
            Return DRAVOLIONumericTextBoxReadinessStatus.Ready
        End Get
    End Property

    ''' <summary>
    ''' This is true only when all seven flags are true.
    ''' </summary>
    Friend ReadOnly Property IsReady As Boolean
        Get
            Return Status = DRAVOLIONumericTextBoxReadinessStatus.Ready
        End Get
    End Property

    ''' <summary>
    ''' Every flag is True, so Status falls through to Ready.
    ''' </summary>
    Friend Shared Function CreateCurrent() As DRAVOLIONumericTextBoxReadinessManifest
        Return New DRAVOLIONumericTextBoxReadinessManifest(
            hasNumericPolicy:=True,
            hasOfficialTextInputBaseRoute:=True,
            hasCultureAwareParsing:=True,
            hasKeyboardStepPolicy:=True,
            hasNoNativeTextBoxRoute:=True,
            hasNoParallelNumericParser:=True,
            hasNoPublicApiLeak:=True)
    End Function

End Class
End Namespace
