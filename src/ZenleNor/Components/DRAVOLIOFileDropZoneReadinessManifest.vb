Namespace ZenleNor.Components
''' <summary>
''' Immutable snapshot of the drop area's readiness flags and resulting status; a null name is
''' stored as an empty string.
''' </summary>
Friend NotInheritable Class DRAVOLIOFileDropZoneReadinessManifest
    Private ReadOnly _Name As String
    ''' <summary>
    ''' Status is stored exactly as passed. New does not check it against the flags, so only
    ''' CreateDefault derives the status from them.
    ''' </summary>
    Private ReadOnly _Status As DRAVOLIOFileDropZoneReadinessStatus
    Private ReadOnly _HasArchitectureContract As Boolean
    Private ReadOnly _HasApplicationGateway As Boolean
    Private ReadOnly _HasThemeSurfaceRoute As Boolean
    Private ReadOnly _HasSizeLayoutRoute As Boolean
    ''' <summary>
    ''' For the HasNo flags, True means the thing is absent, and True is the passing value. A False
    ''' in this flag or in HasNoBackgroundTransferPath is what blocks readiness in CreateDefault.
    ''' </summary>
    Private ReadOnly _HasNoFilePickerWrapper As Boolean
    Private ReadOnly _HasUploadTransportBoundary As Boolean
    Private ReadOnly _HasHostDragDropBoundary As Boolean
    Private ReadOnly _HasNoBackgroundTransferPath As Boolean

    ''' <summary>
    ''' Eight of the ten arguments are Booleans in a fixed order, so swapping two of them still
    ''' compiles and silently mislabels the flags.
    ''' </summary>
    Friend Sub New(name As String, status As DRAVOLIOFileDropZoneReadinessStatus, hasArchitectureContract As Boolean, hasApplicationGateway As Boolean, hasThemeSurfaceRoute As Boolean, hasSizeLayoutRoute As Boolean, hasNoFilePickerWrapper As Boolean, hasUploadTransportBoundary As Boolean, hasHostDragDropBoundary As Boolean, hasNoBackgroundTransferPath As Boolean)
        _Name = If(name, String.Empty)
        _Status = status
        _HasArchitectureContract = hasArchitectureContract
        _HasApplicationGateway = hasApplicationGateway
        _HasThemeSurfaceRoute = hasThemeSurfaceRoute
        _HasSizeLayoutRoute = hasSizeLayoutRoute
        _HasNoFilePickerWrapper = hasNoFilePickerWrapper
        _HasUploadTransportBoundary = hasUploadTransportBoundary
        _HasHostDragDropBoundary = hasHostDragDropBoundary
        _HasNoBackgroundTransferPath = hasNoBackgroundTransferPath
    End Sub

    Friend ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Friend ReadOnly Property Status As DRAVOLIOFileDropZoneReadinessStatus
        Get
            Return _Status
        End Get
    End Property

    Friend ReadOnly Property HasArchitectureContract As Boolean
        Get
            Return _HasArchitectureContract
        End Get
    End Property

    Friend ReadOnly Property HasApplicationGateway As Boolean
        Get
            Return _HasApplicationGateway
        End Get
    End Property

    Friend ReadOnly Property HasThemeSurfaceRoute As Boolean
        Get
            Return _HasThemeSurfaceRoute
        End Get
    End Property

    Friend ReadOnly Property HasSizeLayoutRoute As Boolean
        Get
            Return _HasSizeLayoutRoute
        End Get
    End Property

    Friend ReadOnly Property HasNoFilePickerWrapper As Boolean
        Get
            Return _HasNoFilePickerWrapper
        End Get
    End Property

    Friend ReadOnly Property HasUploadTransportBoundary As Boolean
        Get
            Return _HasUploadTransportBoundary
        End Get
    End Property

    Friend ReadOnly Property HasHostDragDropBoundary As Boolean
        Get
            Return _HasHostDragDropBoundary
        End Get
    End Property

    Friend ReadOnly Property HasNoBackgroundTransferPath As Boolean
        Get
            Return _HasNoBackgroundTransferPath
        End Get
    End Property

    ''' <summary>
    ''' Both Ready and ReadyWithHostDragDropBoundary count as ready; every blocked status does not.
    ''' </summary>
    Friend ReadOnly Property IsReady As Boolean
        Get
            ' IsReady looks only at Status, not at the flags. A manifest built through New with
            ' Ready and all flags False still reports ready.
            Return Status = DRAVOLIOFileDropZoneReadinessStatus.Ready OrElse Status = DRAVOLIOFileDropZoneReadinessStatus.ReadyWithHostDragDropBoundary
        End Get
    End Property

    Friend Shared Function CreateDefault() As DRAVOLIOFileDropZoneReadinessManifest
        ' Each policy result is read once and used for both the status decision and the stored
        ' flag, so the flags always match the status they produced.
        Dim hasNoPicker As Boolean = DRAVOLIOFileDropZonePolicy.HasNoFilePickerWrapper()
        Dim hasUploadBoundary As Boolean = DRAVOLIOFileDropZonePolicy.HasUploadTransportBoundary()
        Dim hasHostDragDropBoundary As Boolean = DRAVOLIOFileDropZonePolicy.HasHostDragDropBoundary()
        Dim hasNoBackground As Boolean = DRAVOLIOFileDropZonePolicy.HasNoBackgroundTransferPath()
        ' Status starts at Ready and each check can only overwrite it. For example, with picker
        ' False and the other checks True, it becomes BlockedByFilePickerWrapper. It then skips
        ' the parallel-uploader step and the host upgrade, because it is no longer Ready, so
        ' IsReady is False.
        Dim status As DRAVOLIOFileDropZoneReadinessStatus = DRAVOLIOFileDropZoneReadinessStatus.Ready
        If Not hasNoPicker Then
            status = DRAVOLIOFileDropZoneReadinessStatus.BlockedByFilePickerWrapper
        End If
        ' This check runs after the picker check, so when both fail, BlockedByParallelUploader
        ' wins.
        If Not hasUploadBoundary OrElse Not hasNoBackground Then
            ' A missing upload boundary and a present background path both yield the same status,
            ' so only the stored flags tell the two causes apart. For example, upload True with
            ' background False still gives BlockedByParallelUploader.
            status = DRAVOLIOFileDropZoneReadinessStatus.BlockedByParallelUploader
        End If
        ' The host boundary only upgrades a status that is still Ready; it never clears a blocked
        ' status.
        If hasHostDragDropBoundary AndAlso status = DRAVOLIOFileDropZoneReadinessStatus.Ready Then
            ' When the host boundary check is False and every other check passes, the status stays
            ' plain Ready, which IsReady still counts as ready.
            status = DRAVOLIOFileDropZoneReadinessStatus.ReadyWithHostDragDropBoundary
        End If
        ' The architecture, gateway, theme and layout flags are always passed as True. With the
        ' policy checks as shown all returning True, the status comes out as
        ' ReadyWithHostDragDropBoundary.
        Return New DRAVOLIOFileDropZoneReadinessManifest("DRAVOLIOFileDropZone", status, True, True, True, True, hasNoPicker, hasUploadBoundary, hasHostDragDropBoundary, hasNoBackground)
    End Function

End Class
End Namespace
