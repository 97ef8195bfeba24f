' Holds seven readiness flags for the password text box and maps them to a single status. The
' first false flag, in declaration order, selects the block. Status is rebuilt on each read from
' the read-only flags, and IsReady tests it against Ready. CreateCurrent builds the instance with
' all flags true, so it reports Ready.
Namespace ZenleNor.Components.Governance

    ''' <summary>
    ''' Controls architecture-level readiness for DRAVOLIO password text boxes without
    ''' activating theme/control implementation files.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPasswordTextBoxReadinessManifest

        ''' <summary>
        ''' Only copies the arguments. BlocksClipboardExport and the three HasNo flags are true in
        ''' the desired state, so True everywhere is the only input that leads to Ready.
        ''' </summary>
        Friend Sub New(hasPasswordPolicy As Boolean, hasOfficialTextInputBaseRoute As Boolean, hasOfficialDravolioIconRoute As Boolean, blocksClipboardExport As Boolean, hasNoNativeTextBoxRoute As Boolean, hasNoParallelPasswordRoute As Boolean, hasNoPublicApiLeak As Boolean)
            Me.HasPasswordPolicy = hasPasswordPolicy
            Me.HasOfficialTextInputBaseRoute = hasOfficialTextInputBaseRoute
            Me.HasOfficialDravolioIconRoute = hasOfficialDravolioIconRoute
            Me.BlocksClipboardExport = blocksClipboardExport
            Me.HasNoNativeTextBoxRoute = hasNoNativeTextBoxRoute
            Me.HasNoParallelPasswordRoute = hasNoParallelPasswordRoute
            Me.HasNoPublicApiLeak = hasNoPublicApiLeak
        End Sub

        Friend ReadOnly Property HasPasswordPolicy As Boolean
        Friend ReadOnly Property HasOfficialTextInputBaseRoute As Boolean
        Friend ReadOnly Property HasOfficialDravolioIconRoute As Boolean
        Friend ReadOnly Property BlocksClipboardExport As Boolean
        Friend ReadOnly Property HasNoNativeTextBoxRoute As Boolean
        Friend ReadOnly Property HasNoParallelPasswordRoute As Boolean
        Friend ReadOnly Property HasNoPublicApiLeak As Boolean

        ''' <summary>
        ''' Checks run in this order: policy, text input base route, icon route, clipboard blocking,
        ''' native route, parallel password route, public API leak. If HasOfficialDravolioIconRoute
        ''' and BlocksClipboardExport are both false, Status returns
        ''' BlockedByMissingDravolioIconRoute.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOPasswordTextBoxReadinessStatus
            Get
                If Not HasPasswordPolicy Then Return DRAVOLIOPasswordTextBoxReadinessStatus.BlockedByMissingPasswordPolicy
                If Not HasOfficialTextInputBaseRoute Then Return DRAVOLIOPasswordTextBoxReadinessStatus.BlockedByMissingInputBaseRoute
                If Not HasOfficialDravolioIconRoute Then Return DRAVOLIOPasswordTextBoxReadinessStatus.BlockedByMissingDravolioIconRoute
                ' A false BlocksClipboardExport is reported as BlockedByUnsafeClipboardExport. The
                ' flag must be True to pass.
                If Not BlocksClipboardExport Then Return DRAVOLIOPasswordTextBoxReadinessStatus.BlockedByUnsafeClipboardExport
                If Not HasNoNativeTextBoxRoute Then Return DRAVOLIOPasswordTextBoxReadinessStatus.BlockedByNativeTextBoxRoute
                ' False here means a parallel password route exists, which gives
                ' BlockedByParallelPasswordRoute.
                If Not HasNoParallelPasswordRoute Then Return DRAVOLIOPasswordTextBoxReadinessStatus.BlockedByParallelPasswordRoute
                If Not HasNoPublicApiLeak Then Return DRAVOLIOPasswordTextBoxReadinessStatus.BlockedByPublicApiLeak

                Return DRAVOLIOPasswordTextBoxReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' True only when all seven flags are true, because Status returns a block at the first
        ''' false one.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOPasswordTextBoxReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' All seven arguments are True, so IsReady on the result is True. Flipping any argument to
        ''' False shows up as that flag's block in Status.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOPasswordTextBoxReadinessManifest
            Return New DRAVOLIOPasswordTextBoxReadinessManifest(
                hasPasswordPolicy:=True,
                hasOfficialTextInputBaseRoute:=True,
                hasOfficialDravolioIconRoute:=True,
                blocksClipboardExport:=True,
                hasNoNativeTextBoxRoute:=True,
                hasNoParallelPasswordRoute:=True,
                hasNoPublicApiLeak:=True)
        End Function

    End Class

End Namespace
