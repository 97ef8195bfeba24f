' Records whether the menu bar control meets nine fixed readiness criteria, alongside a status and
' a control name. The private constructor stores them in read-only properties, IsReady requires a
' Ready status plus every criterion, and CreateCurrent is the only way to obtain an instance.
Option Strict On
Option Explicit On
Option Infer On

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOMenuBarReadinessManifest
        ''' <summary>
        ''' Flags are stored unchanged; a new criterion must be added here, as a property and to
        ''' IsReady, or it will have no effect on readiness.
        ''' </summary>
        Private Sub New(status As DRAVOLIOMenuBarReadinessStatus,
                        controlName As String,
                        usesDropDownMenuBuilder As Boolean,
                        usesApplicationWindowGateway As Boolean,
                        usesFloatRuntimeDropDownRoute As Boolean,
                        hasCommandRegistryBinding As Boolean,
                        hasPremiumChrome As Boolean,
                        supportsKeyboardNavigation As Boolean,
                        supportsRtlOrdering As Boolean,
                        hasNoNativeMenuPath As Boolean,
                        hasNoParallelMenuService As Boolean)
            _Status = status
            ' A null name becomes an empty string, so ControlName never returns Nothing.
            _ControlName = If(controlName, String.Empty)
            _UsesDropDownMenuBuilder = usesDropDownMenuBuilder
            _UsesApplicationWindowGateway = usesApplicationWindowGateway
            _UsesFloatRuntimeDropDownRoute = usesFloatRuntimeDropDownRoute
            _HasCommandRegistryBinding = hasCommandRegistryBinding
            _HasPremiumChrome = hasPremiumChrome
            _SupportsKeyboardNavigation = supportsKeyboardNavigation
            _SupportsRtlOrdering = supportsRtlOrdering
            _HasNoNativeMenuPath = hasNoNativeMenuPath
            _HasNoParallelMenuService = hasNoParallelMenuService
        End Sub

        ''' <summary>
        ''' These properties can be set only in the constructor, so a manifest never changes after
        ''' creation.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOMenuBarReadinessStatus
        Friend ReadOnly Property ControlName As String
        Friend ReadOnly Property UsesDropDownMenuBuilder As Boolean
        Friend ReadOnly Property UsesApplicationWindowGateway As Boolean
        Friend ReadOnly Property UsesFloatRuntimeDropDownRoute As Boolean
        Friend ReadOnly Property HasCommandRegistryBinding As Boolean
        Friend ReadOnly Property HasPremiumChrome As Boolean
        Friend ReadOnly Property SupportsKeyboardNavigation As Boolean
        Friend ReadOnly Property SupportsRtlOrdering As Boolean
        Friend ReadOnly Property HasNoNativeMenuPath As Boolean
        Friend ReadOnly Property HasNoParallelMenuService As Boolean

        ''' <summary>
        ''' All ten conditions must hold: a status other than Ready makes the result false even when
        ''' every flag is true, and the first failed check ends evaluation.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOMenuBarReadinessStatus.Ready AndAlso
                       UsesDropDownMenuBuilder AndAlso
                       UsesApplicationWindowGateway AndAlso
                       UsesFloatRuntimeDropDownRoute AndAlso
                       HasCommandRegistryBinding AndAlso
                       HasPremiumChrome AndAlso
                       SupportsKeyboardNavigation AndAlso
                       SupportsRtlOrdering AndAlso
                       HasNoNativeMenuPath AndAlso
                       HasNoParallelMenuService
            End Get
        End Property

        ''' <summary>
        ''' Always returns the same hard-coded all-true Ready manifest named DRAVOLIOMenuBar. No
        ''' flag is derived from the running application, so this result changes only when this code
        ''' changes.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOMenuBarReadinessManifest
            Return New DRAVOLIOMenuBarReadinessManifest(
                status:=DRAVOLIOMenuBarReadinessStatus.Ready,
                controlName:="DRAVOLIOMenuBar",
                usesDropDownMenuBuilder:=True,
                usesApplicationWindowGateway:=True,
                usesFloatRuntimeDropDownRoute:=True,
                hasCommandRegistryBinding:=True,
                hasPremiumChrome:=True,
                supportsKeyboardNavigation:=True,
                supportsRtlOrdering:=True,
                hasNoNativeMenuPath:=True,
                hasNoParallelMenuService:=True)
        End Function
    End Class
End Namespace
