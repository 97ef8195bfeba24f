' Stores five Boolean readiness checks for the radio button and derives one Status. Status checks
' the flags in a fixed order and returns the reason for the first one that is false. IsReady is
' true only when that reason is Ready, and CreateCurrent sets all flags true, so it reports Ready.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components.Governance
''' <summary>
''' Aggregate manifest for public RadioButton readiness.
''' </summary>
Friend NotInheritable Class DRAVOLIORadioButtonReadinessManifest

    ''' <summary>
    ''' The values are fixed at construction because every property is read-only, so Status stays
    ''' the same for the instance's lifetime.
    ''' </summary>
    Friend Sub New(hasGroupPolicy As Boolean,
            hasKeyboardPeerNavigation As Boolean,
            hasPremiumDotGeometry As Boolean,
            hasOfficialThemeSurfaceRoute As Boolean,
            hasNoPublicApiLeak As Boolean)
        Me.HasGroupPolicy = hasGroupPolicy
        Me.HasKeyboardPeerNavigation = hasKeyboardPeerNavigation
        Me.HasPremiumDotGeometry = hasPremiumDotGeometry
        Me.HasOfficialThemeSurfaceRoute = hasOfficialThemeSurfaceRoute
        Me.HasNoPublicApiLeak = hasNoPublicApiLeak
    End Sub

    Friend ReadOnly Property HasGroupPolicy As Boolean
    Friend ReadOnly Property HasKeyboardPeerNavigation As Boolean
    Friend ReadOnly Property HasPremiumDotGeometry As Boolean
    Friend ReadOnly Property HasOfficialThemeSurfaceRoute As Boolean
    Friend ReadOnly Property HasNoPublicApiLeak As Boolean

    ''' <summary>
    ''' Group policy is checked first. If it and peer navigation are both false, the result is
    ''' BlockedByMissingGroupPolicy.
    ''' </summary>
    Friend ReadOnly Property Status As DRAVOLIORadioButtonReadinessStatus
        Get
            If Not HasGroupPolicy Then Return DRAVOLIORadioButtonReadinessStatus.BlockedByMissingGroupPolicy
            If Not HasKeyboardPeerNavigation Then Return DRAVOLIORadioButtonReadinessStatus.BlockedByMissingKeyboardPeerNavigation
            If Not HasPremiumDotGeometry Then Return DRAVOLIORadioButtonReadinessStatus.BlockedByMissingPremiumDotGeometry
            If Not HasOfficialThemeSurfaceRoute Then Return DRAVOLIORadioButtonReadinessStatus.BlockedByMissingOfficialThemeSurfaceRoute
            ' This is reached only when the earlier four checks pass, so a leak is reported only
            ' after everything else is in place.
            If Not HasNoPublicApiLeak Then Return DRAVOLIORadioButtonReadinessStatus.BlockedByPublicApiLeak
            Return DRAVOLIORadioButtonReadinessStatus.Ready
        End Get
    End Property

    ''' <summary>
    ''' This is true only when all five flags are true.
    ''' </summary>
    Friend ReadOnly Property IsReady As Boolean
        Get
            Return Status = DRAVOLIORadioButtonReadinessStatus.Ready
        End Get
    End Property

    ''' <summary>
    ''' All arguments are True, so the manifest reports Ready.
    ''' </summary>
    Friend Shared Function CreateCurrent() As DRAVOLIORadioButtonReadinessManifest
        Return New DRAVOLIORadioButtonReadinessManifest(
            hasGroupPolicy:=True,
            hasKeyboardPeerNavigation:=True,
            hasPremiumDotGeometry:=True,
            hasOfficialThemeSurfaceRoute:=True,
            hasNoPublicApiLeak:=True)
    End Function

End Class
End Namespace
