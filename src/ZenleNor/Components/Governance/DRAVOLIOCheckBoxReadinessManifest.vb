' Holds five Boolean readiness checks for the check box component and turns them into a single
' Status. Status reports the first false flag in a fixed order, and IsReady compares that result
' with Ready. CreateCurrent sets every flag to true, so that instance is Ready.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components.Governance
''' <summary>
''' Aggregate manifest for public CheckBox readiness.
''' </summary>
Friend NotInheritable Class DRAVOLIOCheckBoxReadinessManifest

    ''' <summary>
    ''' The values are captured once and the properties are read-only, so the derived status is
    ''' stable.
    ''' </summary>
    Friend Sub New(hasInteractionPolicy As Boolean,
            hasKeyboardToggle As Boolean,
            hasPremiumGlyphGeometry As Boolean,
            hasOfficialThemeSurfaceRoute As Boolean,
            hasNoPublicApiLeak As Boolean)
        Me.HasInteractionPolicy = hasInteractionPolicy
        Me.HasKeyboardToggle = hasKeyboardToggle
        Me.HasPremiumGlyphGeometry = hasPremiumGlyphGeometry
        Me.HasOfficialThemeSurfaceRoute = hasOfficialThemeSurfaceRoute
        Me.HasNoPublicApiLeak = hasNoPublicApiLeak
    End Sub

    Friend ReadOnly Property HasInteractionPolicy As Boolean
    Friend ReadOnly Property HasKeyboardToggle As Boolean
    Friend ReadOnly Property HasPremiumGlyphGeometry As Boolean
    Friend ReadOnly Property HasOfficialThemeSurfaceRoute As Boolean
    Friend ReadOnly Property HasNoPublicApiLeak As Boolean

    ''' <summary>
    ''' Earlier checks hide later ones. With both the interaction policy and the keyboard toggle
    ''' false, only BlockedByMissingInteractionPolicy is reported.
    ''' </summary>
    Friend ReadOnly Property Status As DRAVOLIOCheckBoxReadinessStatus
        Get
            If Not HasInteractionPolicy Then Return DRAVOLIOCheckBoxReadinessStatus.BlockedByMissingInteractionPolicy
            If Not HasKeyboardToggle Then Return DRAVOLIOCheckBoxReadinessStatus.BlockedByMissingKeyboardToggle
            If Not HasPremiumGlyphGeometry Then Return DRAVOLIOCheckBoxReadinessStatus.BlockedByMissingPremiumGlyphGeometry
            If Not HasOfficialThemeSurfaceRoute Then Return DRAVOLIOCheckBoxReadinessStatus.BlockedByMissingOfficialThemeSurfaceRoute
            ' The public API leak check comes last, so it is reported only when the four checks
            ' before it pass.
            If Not HasNoPublicApiLeak Then Return DRAVOLIOCheckBoxReadinessStatus.BlockedByPublicApiLeak
            Return DRAVOLIOCheckBoxReadinessStatus.Ready
        End Get
    End Property

    ''' <summary>
    ''' This is true only when all five flags are true.
    ''' </summary>
    Friend ReadOnly Property IsReady As Boolean
        Get
            Return Status = DRAVOLIOCheckBoxReadinessStatus.Ready
        End Get
    End Property

    ''' <summary>
    ''' With every argument True, the status of this instance is Ready.
    ''' </summary>
    Friend Shared Function CreateCurrent() As DRAVOLIOCheckBoxReadinessManifest
        Return New DRAVOLIOCheckBoxReadinessManifest(
            hasInteractionPolicy:=True,
            hasKeyboardToggle:=True,
            hasPremiumGlyphGeometry:=True,
            hasOfficialThemeSurfaceRoute:=True,
            hasNoPublicApiLeak:=True)
    End Function

End Class
End Namespace
