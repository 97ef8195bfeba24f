' Describes whether the data form control meets a fixed list of readiness criteria. Each criterion
' is a read-only flag set once by the private constructor. IsReady combines the status with every
' flag, so a single false flag or a status other than Ready makes the whole manifest not ready.
' CreateCurrent is the only way to obtain an instance.
Option Strict On
Option Explicit On
Option Infer On

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIODataFormReadinessManifest
        ''' <summary>
        ''' Takes the status and each criterion exactly as given; only the control name is
        ''' normalized.
        ''' </summary>
        Private Sub New(status As DRAVOLIODataFormReadinessStatus,
                        controlName As String,
                        hasVisualFormSurface As Boolean,
                        hasBuilderRoute As Boolean,
                        hasKeyboardFieldFocus As Boolean,
                        hasSummaryEvidence As Boolean,
                        usesApplicationWindowGateway As Boolean,
                        hasNoParallelBindingPath As Boolean,
                        hasNoParallelValidationPath As Boolean,
                        hasNoReflectionEditorPath As Boolean)
            _Status = status
            ' A null name becomes an empty string, so ControlName never returns Nothing.
            _ControlName = If(controlName, String.Empty)
            _HasVisualFormSurface = hasVisualFormSurface
            _HasBuilderRoute = hasBuilderRoute
            _HasKeyboardFieldFocus = hasKeyboardFieldFocus
            _HasSummaryEvidence = hasSummaryEvidence
            _UsesApplicationWindowGateway = usesApplicationWindowGateway
            _HasNoParallelBindingPath = hasNoParallelBindingPath
            _HasNoParallelValidationPath = hasNoParallelValidationPath
            _HasNoReflectionEditorPath = hasNoReflectionEditorPath
        End Sub

        ''' <summary>
        ''' Every property here is assigned only by the constructor, so a manifest stays fixed once
        ''' built.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIODataFormReadinessStatus
        Friend ReadOnly Property ControlName As String
        Friend ReadOnly Property HasVisualFormSurface As Boolean
        Friend ReadOnly Property HasBuilderRoute As Boolean
        Friend ReadOnly Property HasKeyboardFieldFocus As Boolean
        Friend ReadOnly Property HasSummaryEvidence As Boolean
        Friend ReadOnly Property UsesApplicationWindowGateway As Boolean
        Friend ReadOnly Property HasNoParallelBindingPath As Boolean
        Friend ReadOnly Property HasNoParallelValidationPath As Boolean
        Friend ReadOnly Property HasNoReflectionEditorPath As Boolean

        ''' <summary>
        ''' All nine conditions must hold; AndAlso stops at the first failed check, so their order
        ''' changes only how many are evaluated, never the result.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIODataFormReadinessStatus.Ready AndAlso
                       HasVisualFormSurface AndAlso
                       HasBuilderRoute AndAlso
                       HasKeyboardFieldFocus AndAlso
                       HasSummaryEvidence AndAlso
                       UsesApplicationWindowGateway AndAlso
                       HasNoParallelBindingPath AndAlso
                       HasNoParallelValidationPath AndAlso
                       HasNoReflectionEditorPath
            End Get
        End Property

        ''' <summary>
        ''' Always returns the same hard-coded all-true Ready manifest named DRAVOLIODataForm.
        ''' Nothing is checked at run time, so a new criterion must be added both to the constructor
        ''' and to IsReady.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIODataFormReadinessManifest
            Return New DRAVOLIODataFormReadinessManifest(
                status:=DRAVOLIODataFormReadinessStatus.Ready,
                controlName:="DRAVOLIODataForm",
                hasVisualFormSurface:=True,
                hasBuilderRoute:=True,
                hasKeyboardFieldFocus:=True,
                hasSummaryEvidence:=True,
                usesApplicationWindowGateway:=True,
                hasNoParallelBindingPath:=True,
                hasNoParallelValidationPath:=True,
                hasNoReflectionEditorPath:=True)
        End Function
    End Class
End Namespace
