' Holds five readiness flags for the standard text box and reduces them to one status. The first
' false flag, in declaration order, names the block. Status is recomputed on each read, and
' IsReady compares it with Ready. CreateCurrent returns an instance with every flag true, so it is
' Ready.
Namespace ZenleNor.Components.Governance

    ''' <summary>
    ''' Controls architecture-level readiness for the DRAVOLIO standard text box
    ''' without activating theme/control implementation files.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextBoxReadinessManifest

        ''' <summary>
        ''' Only copies the five flags. HasNoNativeTextBoxRoute and HasNoPublicApiLeak are True when
        ''' the unwanted route or leak is absent.
        ''' </summary>
        Friend Sub New(hasTextPolicy As Boolean, hasOfficialTextInputBaseRoute As Boolean, hasValidationVisualRoute As Boolean, hasNoNativeTextBoxRoute As Boolean, hasNoPublicApiLeak As Boolean)
            Me.HasTextPolicy = hasTextPolicy
            Me.HasOfficialTextInputBaseRoute = hasOfficialTextInputBaseRoute
            Me.HasValidationVisualRoute = hasValidationVisualRoute
            Me.HasNoNativeTextBoxRoute = hasNoNativeTextBoxRoute
            Me.HasNoPublicApiLeak = hasNoPublicApiLeak
        End Sub

        Friend ReadOnly Property HasTextPolicy As Boolean
        Friend ReadOnly Property HasOfficialTextInputBaseRoute As Boolean
        Friend ReadOnly Property HasValidationVisualRoute As Boolean
        Friend ReadOnly Property HasNoNativeTextBoxRoute As Boolean
        Friend ReadOnly Property HasNoPublicApiLeak As Boolean

        ''' <summary>
        ''' Checks run in this order: policy, base route, validation route, native route, public API
        ''' leak. If HasValidationVisualRoute and HasNoPublicApiLeak are both false, Status returns
        ''' BlockedByMissingValidationRoute.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOTextBoxReadinessStatus
            Get
                If Not HasTextPolicy Then Return DRAVOLIOTextBoxReadinessStatus.BlockedByMissingTextPolicy
                If Not HasOfficialTextInputBaseRoute Then Return DRAVOLIOTextBoxReadinessStatus.BlockedByMissingInputBaseRoute
                ' A false HasValidationVisualRoute is reported as BlockedByMissingValidationRoute.
                If Not HasValidationVisualRoute Then Return DRAVOLIOTextBoxReadinessStatus.BlockedByMissingValidationRoute
                If Not HasNoNativeTextBoxRoute Then Return DRAVOLIOTextBoxReadinessStatus.BlockedByNativeTextBoxRoute
                If Not HasNoPublicApiLeak Then Return DRAVOLIOTextBoxReadinessStatus.BlockedByPublicApiLeak

                Return DRAVOLIOTextBoxReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' True exactly when all five flags are true, because Status returns at the first false
        ''' one.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOTextBoxReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' Every argument is True, giving Ready. Turning any argument False makes Status report
        ''' that flag's block.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOTextBoxReadinessManifest
            Return New DRAVOLIOTextBoxReadinessManifest(
                hasTextPolicy:=True,
                hasOfficialTextInputBaseRoute:=True,
                hasValidationVisualRoute:=True,
                hasNoNativeTextBoxRoute:=True,
                hasNoPublicApiLeak:=True)
        End Function

    End Class

End Namespace
