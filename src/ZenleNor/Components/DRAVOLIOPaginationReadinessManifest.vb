' Holds the pagination component's readiness conditions as an unchangeable snapshot. The
' constructor is private, so CreateCurrent is the only way to build one. It fills the fields from
' fixed values and the two constant properties of the navigation policy. IsReady combines all six
' values, so with the values CreateCurrent passes it evaluates to True.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Components

Friend NotInheritable Class DRAVOLIOPaginationReadinessManifest
    Private _Status As DRAVOLIOPaginationReadinessStatus

    Private _HasNavigationPolicy As Boolean
    Private _HasBoundaryPolicy As Boolean
    Private _HasRtlPolicy As Boolean
    Private _DataPagerAdapterAbsent As Boolean
    Private _VirtualizationOwnerAbsent As Boolean

    ''' <summary>
    ''' Values are stored once here, and no member changes them afterward.
    ''' </summary>
    Private Sub New(
        ByVal status As DRAVOLIOPaginationReadinessStatus,
        ByVal hasNavigationPolicy As Boolean,
        ByVal hasBoundaryPolicy As Boolean,
        ByVal hasRtlPolicy As Boolean,
        ByVal dataPagerAdapterAbsent As Boolean,
        ByVal virtualizationOwnerAbsent As Boolean)
        _Status = status
        _HasNavigationPolicy = hasNavigationPolicy
        _HasBoundaryPolicy = hasBoundaryPolicy
        _HasRtlPolicy = hasRtlPolicy
        _DataPagerAdapterAbsent = dataPagerAdapterAbsent
        _VirtualizationOwnerAbsent = virtualizationOwnerAbsent
    End Sub

    Friend ReadOnly Property Status As DRAVOLIOPaginationReadinessStatus
        Get
            Return _Status
        End Get
    End Property

    Friend ReadOnly Property HasNavigationPolicy As Boolean
        Get
            Return _HasNavigationPolicy
        End Get
    End Property

    Friend ReadOnly Property HasBoundaryPolicy As Boolean
        Get
            Return _HasBoundaryPolicy
        End Get
    End Property

    Friend ReadOnly Property HasRtlPolicy As Boolean
        Get
            Return _HasRtlPolicy
        End Get
    End Property

    Friend ReadOnly Property DataPagerAdapterAbsent As Boolean
        Get
            Return _DataPagerAdapterAbsent
        End Get
    End Property

    Friend ReadOnly Property VirtualizationOwnerAbsent As Boolean
        Get
            Return _VirtualizationOwnerAbsent
        End Get
    End Property

    Friend ReadOnly Property IsReady As Boolean
        Get
            ' All six conditions must hold: a status other than Ready or any single False flag
            ' makes IsReady False, so changing either navigation policy constant to False would
            ' make the current manifest not ready.
            Return Status = DRAVOLIOPaginationReadinessStatus.Ready AndAlso
                HasNavigationPolicy AndAlso
                HasBoundaryPolicy AndAlso
                HasRtlPolicy AndAlso
                DataPagerAdapterAbsent AndAlso
                VirtualizationOwnerAbsent
        End Get
    End Property

    Friend Shared Function CreateCurrent() As DRAVOLIOPaginationReadinessManifest
        Return New DRAVOLIOPaginationReadinessManifest(
            DRAVOLIOPaginationReadinessStatus.Ready,
            True,
            True,
            True,
            DRAVOLIOPaginationNavigationPolicy.HasNoDataPagerAdapter,
            DRAVOLIOPaginationNavigationPolicy.HasNoVirtualizationOwner)
    End Function
End Class
End Namespace
