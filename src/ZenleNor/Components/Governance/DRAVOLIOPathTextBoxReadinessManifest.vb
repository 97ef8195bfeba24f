' Holds seven readiness flags for the path text box and reduces them to one status. The flags are
' checked in declaration order, and the first false one decides the block. Status is recomputed on
' each read, and IsReady compares it with Ready. CreateCurrent supplies True for every flag,
' giving a Ready instance.
Namespace ZenleNor.Components.Governance

    ''' <summary>
    ''' Controls architecture-level readiness for DRAVOLIO path text boxes without
    ''' activating dialog/theme implementation files.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPathTextBoxReadinessManifest

        ''' <summary>
        ''' Only stores the flags, without validation. The HasNo flags are true when the unwanted
        ''' service or route is absent, so every flag must be True for Ready.
        ''' </summary>
        Friend Sub New(hasPathPolicy As Boolean, hasOfficialTextInputBaseRoute As Boolean, hasOfficialDravolioIconRoute As Boolean, hasOfficialFilePickerHandoffBoundary As Boolean, hasNoNativeTextBoxRoute As Boolean, hasNoParallelPathService As Boolean, hasNoPublicApiLeak As Boolean)
            Me.HasPathPolicy = hasPathPolicy
            Me.HasOfficialTextInputBaseRoute = hasOfficialTextInputBaseRoute
            Me.HasOfficialDravolioIconRoute = hasOfficialDravolioIconRoute
            Me.HasOfficialFilePickerHandoffBoundary = hasOfficialFilePickerHandoffBoundary
            Me.HasNoNativeTextBoxRoute = hasNoNativeTextBoxRoute
            Me.HasNoParallelPathService = hasNoParallelPathService
            Me.HasNoPublicApiLeak = hasNoPublicApiLeak
        End Sub

        Friend ReadOnly Property HasPathPolicy As Boolean
        Friend ReadOnly Property HasOfficialTextInputBaseRoute As Boolean
        Friend ReadOnly Property HasOfficialDravolioIconRoute As Boolean
        Friend ReadOnly Property HasOfficialFilePickerHandoffBoundary As Boolean
        Friend ReadOnly Property HasNoNativeTextBoxRoute As Boolean
        Friend ReadOnly Property HasNoParallelPathService As Boolean
        Friend ReadOnly Property HasNoPublicApiLeak As Boolean

        ''' <summary>
        ''' The first false flag wins. For example, with HasOfficialFilePickerHandoffBoundary and
        ''' HasNoParallelPathService both false, Status returns
        ''' BlockedByMissingBrowseHandoffBoundary. Here the base-route block is named
        ''' BlockedByMissingTextInputBaseRoute, not the BlockedByMissingInputBaseRoute name used by
        ''' the password manifest.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOPathTextBoxReadinessStatus
            Get
                If Not HasPathPolicy Then Return DRAVOLIOPathTextBoxReadinessStatus.BlockedByMissingPathPolicy
                If Not HasOfficialTextInputBaseRoute Then Return DRAVOLIOPathTextBoxReadinessStatus.BlockedByMissingTextInputBaseRoute
                If Not HasOfficialDravolioIconRoute Then Return DRAVOLIOPathTextBoxReadinessStatus.BlockedByMissingDravolioIconRoute
                ' The file-picker handoff flag is reported under a name that refers to a browse
                ' handoff boundary.
                If Not HasOfficialFilePickerHandoffBoundary Then Return DRAVOLIOPathTextBoxReadinessStatus.BlockedByMissingBrowseHandoffBoundary
                If Not HasNoNativeTextBoxRoute Then Return DRAVOLIOPathTextBoxReadinessStatus.BlockedByNativeTextBoxRoute
                ' False means a parallel path service is present, which yields
                ' BlockedByParallelPathService.
                If Not HasNoParallelPathService Then Return DRAVOLIOPathTextBoxReadinessStatus.BlockedByParallelPathService
                If Not HasNoPublicApiLeak Then Return DRAVOLIOPathTextBoxReadinessStatus.BlockedByPublicApiLeak

                Return DRAVOLIOPathTextBoxReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' True exactly when all seven flags are true, because Status only reaches Ready after
        ''' every check passes.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOPathTextBoxReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' Passes True for every flag, so Status is Ready. Making any argument False causes Status
        ''' to report the earliest false flag's block.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOPathTextBoxReadinessManifest
            Return New DRAVOLIOPathTextBoxReadinessManifest(
                hasPathPolicy:=True,
                hasOfficialTextInputBaseRoute:=True,
                hasOfficialDravolioIconRoute:=True,
                hasOfficialFilePickerHandoffBoundary:=True,
                hasNoNativeTextBoxRoute:=True,
                hasNoParallelPathService:=True,
                hasNoPublicApiLeak:=True)
        End Function

    End Class

End Namespace
