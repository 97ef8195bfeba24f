' Holds five Boolean readiness checks for the icon-only button and derives one Status from them.
' Status reports the first false flag in a fixed order, and IsReady is true only when every flag
' passes. CreateCurrent sets all five true, so it reports Ready.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components.Governance
''' <summary>
''' Aggregate manifest for icon-only button component readiness.
''' </summary>
Friend NotInheritable Class GlyphButtonReadinessManifest

    ''' <summary>
    ''' The values are stored once with no setters, so the derived status never changes.
    ''' </summary>
    Friend Sub New(hasInteractionPolicy As Boolean,
            hasKeyboardActivation As Boolean,
            hasFocusVisualState As Boolean,
            hasOfficialIconRendererRoute As Boolean,
            hasNoPublicSurfaceLeak As Boolean)
        Me.HasInteractionPolicy = hasInteractionPolicy
        Me.HasKeyboardActivation = hasKeyboardActivation
        Me.HasFocusVisualState = hasFocusVisualState
        Me.HasOfficialIconRendererRoute = hasOfficialIconRendererRoute
        Me.HasNoPublicSurfaceLeak = hasNoPublicSurfaceLeak
    End Sub

    Friend ReadOnly Property HasInteractionPolicy As Boolean
    Friend ReadOnly Property HasKeyboardActivation As Boolean
    Friend ReadOnly Property HasFocusVisualState As Boolean
    Friend ReadOnly Property HasOfficialIconRendererRoute As Boolean
    Friend ReadOnly Property HasNoPublicSurfaceLeak As Boolean

    ''' <summary>
    ''' Order matters. If both keyboard activation and the focus visual state are false, the result
    ''' is BlockedByMissingKeyboardActivation.
    ''' </summary>
    Friend ReadOnly Property Status As GlyphButtonReadinessStatus
        Get
            If Not HasInteractionPolicy Then Return GlyphButtonReadinessStatus.BlockedByMissingInteractionPolicy
            If Not HasKeyboardActivation Then Return GlyphButtonReadinessStatus.BlockedByMissingKeyboardActivation
            If Not HasFocusVisualState Then Return GlyphButtonReadinessStatus.BlockedByMissingFocusVisualState
            ' The icon renderer route flag maps to BlockedByMissingRendererRoute.
            If Not HasOfficialIconRendererRoute Then Return GlyphButtonReadinessStatus.BlockedByMissingRendererRoute
            If Not HasNoPublicSurfaceLeak Then Return GlyphButtonReadinessStatus.BlockedByPublicSurfaceLeak
            Return GlyphButtonReadinessStatus.Ready
        End Get
    End Property

    ''' <summary>
    ''' This is true only when all five flags are true.
    ''' </summary>
    Friend ReadOnly Property IsReady As Boolean
        Get
            Return Status = GlyphButtonReadinessStatus.Ready
        End Get
    End Property

    ''' <summary>
    ''' All flags are True, so Status returns Ready.
    ''' </summary>
    Friend Shared Function CreateCurrent() As GlyphButtonReadinessManifest
        Return New GlyphButtonReadinessManifest(
            hasInteractionPolicy:=True,
            hasKeyboardActivation:=True,
            hasFocusVisualState:=True,
            hasOfficialIconRendererRoute:=True,
            hasNoPublicSurfaceLeak:=True)
    End Function

End Class
End Namespace
