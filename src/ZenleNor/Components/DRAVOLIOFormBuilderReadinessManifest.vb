' Records whether the form builder meets six fixed criteria, each a read-only flag set by the
' private constructor. IsReady is true only when the status is Ready and all six flags are true,
' and CreateCurrent returns a hard-coded all-true Ready instance.
Option Strict On
Option Explicit On
Option Infer On

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOFormBuilderReadinessManifest
        ''' <summary>
        ''' Unlike the data form manifest, there is no control name and nothing is normalized; every
        ''' value is stored exactly as passed.
        ''' </summary>
        Private Sub New(status As DRAVOLIOFormBuilderReadinessStatus,
                        hasDedicatedFieldPolicy As Boolean,
                        hasRequiredFieldSemantics As Boolean,
                        hasValidationSignalSemantics As Boolean,
                        hasBuilderSnapshotOnlyRoute As Boolean,
                        hasNoParallelBuilderDsl As Boolean,
                        hasNoBindingOrReflectionPath As Boolean)
            _Status = status
            _HasDedicatedFieldPolicy = hasDedicatedFieldPolicy
            _HasRequiredFieldSemantics = hasRequiredFieldSemantics
            _HasValidationSignalSemantics = hasValidationSignalSemantics
            _HasBuilderSnapshotOnlyRoute = hasBuilderSnapshotOnlyRoute
            _HasNoParallelBuilderDsl = hasNoParallelBuilderDsl
            _HasNoBindingOrReflectionPath = hasNoBindingOrReflectionPath
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOFormBuilderReadinessStatus
        Friend ReadOnly Property HasDedicatedFieldPolicy As Boolean
        Friend ReadOnly Property HasRequiredFieldSemantics As Boolean
        Friend ReadOnly Property HasValidationSignalSemantics As Boolean
        Friend ReadOnly Property HasBuilderSnapshotOnlyRoute As Boolean
        Friend ReadOnly Property HasNoParallelBuilderDsl As Boolean
        Friend ReadOnly Property HasNoBindingOrReflectionPath As Boolean

        ''' <summary>
        ''' A status other than Ready makes this false even when every flag is true.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOFormBuilderReadinessStatus.Ready AndAlso
                       HasDedicatedFieldPolicy AndAlso
                       HasRequiredFieldSemantics AndAlso
                       HasValidationSignalSemantics AndAlso
                       HasBuilderSnapshotOnlyRoute AndAlso
                       HasNoParallelBuilderDsl AndAlso
                       HasNoBindingOrReflectionPath
            End Get
        End Property

        Friend Shared Function CreateCurrent() As DRAVOLIOFormBuilderReadinessManifest
            ' The arguments are positional, so they must follow the constructor's order: status
            ' first, then the six flags in the order IsReady checks them.
            Return New DRAVOLIOFormBuilderReadinessManifest(DRAVOLIOFormBuilderReadinessStatus.Ready, True, True, True, True, True, True)
        End Function
    End Class
End Namespace
