Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.Values

Namespace ZenleNor.General
    ''' <summary>
    ''' Legacy kind-based radius compatibility facade.
    ''' Kind-based members are obsolete; use DRAVOLIORadiusResolver instead.
    ''' </summary>
    Friend NotInheritable Class CornerRadii
        ''' <summary>
        ''' Turns a pixel rectangle and a dpi into a corner radius in pixels. It looks up a radius
        ''' profile by control kind or surface family, then picks the Surface, Interaction or Shadow
        ''' scale from that profile. A non-capsule radius is a dip value times the dpi, clamped to
        ''' the smaller of half the shorter side and a cap based on the rectangle's height. The
        ''' inset methods compute a base radius the same way, subtract the inset and snap the result
        ''' to half pixels. Every member is Shared and the constructor is private, so the class
        ''' holds no state and is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Height-based caps, all below half the height. On short wide rects they win over the
        ''' half-shorter-side limit.
        ''' </summary>
        Private Const AdaptiveSurfaceHeightFactor As Single = 0.45F
        ''' <summary>
        ''' For a 40px-high rect the interaction cap is 18.8 and the shadow cap below is 18.4,
        ''' against 18 for the surface cap.
        ''' </summary>
        Private Const AdaptiveInteractionHeightFactor As Single = 0.47F
        Private Const AdaptiveShadowHeightFactor As Single = 0.46F

        ''' <summary>
        ''' The True argument makes any reference to this member a compile error rather than a
        ''' warning; it forwards to the layered overload with the Surface layer.
        ''' </summary>
        <Obsolete("Use DRAVOLIORadiusResolver through the architecture contract system. Direct CornerRadii kind-based usage is forbidden.", True)>
        Friend Shared Function ResolvePx(kind As CommonEnums.ControlKind,
                                         rPx As SKRect,
                                         dpi As Single) As Single
            Return ResolvePx(kind, RadiusLayer.Surface, rPx, dpi)
        End Function

        <Obsolete("Use DRAVOLIORadiusResolver through the architecture contract system. Direct CornerRadii kind-based usage is forbidden.", True)>
        Friend Shared Function ResolvePx(kind As CommonEnums.ControlKind,
                                         layer As RadiusLayer,
                                         rPx As SKRect,
                                         dpi As Single) As Single
            ' The dpi is passed through PixelSnap.SafeDpi before it reaches the dip-to-pixel
            ' multiplication in ResolveScaledRadiusPx.
            dpi = PixelSnap.SafeDpi(dpi)

            ' The size gate runs before the profile lookup, so even a capsule profile gives 0 for
            ' a 1x20 rect instead of half its width.
            If Not HasUsableSize(rPx) Then
                Return 0.0F
            End If

            ' The kind path and the family path differ only in this lookup; both finish in
            ' ResolveFromProfile.
            Dim profile As RadiusProfile = SurfaceFamilyRadiusProfiles.RadiusProfileForKind(kind)

            Return ResolveFromProfile(profile, layer, rPx, dpi)
        End Function

        <Obsolete("Use DRAVOLIORadiusResolver.ResolveSurfacePx instead.", True)>
        Friend Shared Function ResolveSurfacePx(kind As CommonEnums.ControlKind,
                                                rPx As SKRect,
                                                dpi As Single) As Single
            Return ResolvePx(kind, RadiusLayer.Surface, rPx, dpi)
        End Function

        <Obsolete("Use DRAVOLIORadiusResolver.ResolveInteractionPx instead.", True)>
        Friend Shared Function ResolveInteractionPx(kind As CommonEnums.ControlKind,
                                                    rPx As SKRect,
                                                    dpi As Single) As Single
            Return ResolvePx(kind, RadiusLayer.Interaction, rPx, dpi)
        End Function

        <Obsolete("Use DRAVOLIORadiusResolver.ResolveShadowPx instead.", True)>
        Friend Shared Function ResolveShadowPx(kind As CommonEnums.ControlKind,
                                               rPx As SKRect,
                                               dpi As Single) As Single
            Return ResolvePx(kind, RadiusLayer.Shadow, rPx, dpi)
        End Function

        ''' <summary>
        ''' This is the non-obsolete Surface-layer shorthand, the family counterpart of the
        ''' kind-based ResolvePx.
        ''' </summary>
        Friend Shared Function ResolveFamilyPx(fam As CommonEnums.SurfaceFamily,
                                               rPx As SKRect,
                                               dpi As Single) As Single
            Return ResolveFamilyPx(fam, RadiusLayer.Surface, rPx, dpi)
        End Function

        Friend Shared Function ResolveFamilyPx(fam As CommonEnums.SurfaceFamily,
                                               layer As RadiusLayer,
                                               rPx As SKRect,
                                               dpi As Single) As Single
            dpi = PixelSnap.SafeDpi(dpi)

            If Not HasUsableSize(rPx) Then
                Return 0.0F
            End If

            Dim profile As RadiusProfile = SurfaceFamilyRadiusProfiles.RadiusProfileForFamily(fam)

            Return ResolveFromProfile(profile, layer, rPx, dpi)
        End Function

        ''' <summary>
        ''' Concentric inner radius for an inset shape. Example: base 12, inset 2.3 gives 9.7, which
        ''' snaps to 9.5. A result of 0 is returned unsnapped.
        ''' </summary>
        Friend Shared Function ResolveInsetRadiusPx(baseRadiusPx As Single,
                                                    insetPx As Single) As Single
            ' SafeRadius runs before the positive check, so only a result above zero is snapped to
            ' half pixels.
            Dim radiusPx As Single = PixelSnap.RadiusMinus(baseRadiusPx, insetPx)

            radiusPx = PixelSnap.SafeRadius(radiusPx)

            If radiusPx > 0.0F Then
                radiusPx = PixelSnap.SnapHalf(radiusPx)
            End If

            Return radiusPx
        End Function

        ''' <summary>
        ''' The kind is mapped to its surface family, and the family profile is used.
        ''' </summary>
        Friend Shared Function ResolveInsetPx(kind As CommonEnums.ControlKind,
                                              layer As RadiusLayer,
                                              baseRectPx As SKRect,
                                              insetPx As Single,
                                              dpi As Single) As Single
            ' ResolveFamilyPx applies its own size gate. A base rect of 1px or less therefore
            ' yields a base radius of 0, and the result is then RadiusMinus(0, insetPx) passed
            ' through SafeRadius.
            Dim baseRadiusPx As Single = ResolveFamilyPx(CommonEnums.MapKindToFamily(kind), layer, baseRectPx, dpi)

            Return ResolveInsetRadiusPx(baseRadiusPx, insetPx)
        End Function

        Friend Shared Function ResolveFamilyInsetPx(fam As CommonEnums.SurfaceFamily,
                                                    layer As RadiusLayer,
                                                    baseRectPx As SKRect,
                                                    insetPx As Single,
                                                    dpi As Single) As Single
            Dim baseRadiusPx As Single = ResolveFamilyPx(fam, layer, baseRectPx, dpi)

            Return ResolveInsetRadiusPx(baseRadiusPx, insetPx)
        End Function

        ''' <summary>
        ''' Capsule profiles ignore layer and dpi and always take half the shorter side.
        ''' </summary>
        Private Shared Function ResolveFromProfile(profile As RadiusProfile,
                                                   layer As RadiusLayer,
                                                   rPx As SKRect,
                                                   dpi As Single) As Single
            ' The capsule check comes before any layer choice, so all three layers give the same
            ' capsule radius.
            If profile.IsCapsule Then
                Return ResolveCapsuleRadiusPx(rPx)
            End If

            Dim scale As RadiusScale = ResolveScale(profile, layer)

            Return ResolveScaledRadiusPx(scale, layer, rPx, dpi)
        End Function

        Private Shared Function ResolveScale(profile As RadiusProfile,
                                             layer As RadiusLayer) As RadiusScale
            ' Any layer other than Interaction or Shadow uses the Surface scale.
            Select Case layer
                Case RadiusLayer.Interaction
                    Return profile.Interaction
                Case RadiusLayer.Shadow
                    Return profile.Shadow
            End Select

            Return profile.Surface
        End Function

        Private Shared Function ResolveScaledRadiusPx(scale As RadiusScale,
                                                      layer As RadiusLayer,
                                                      rPx As SKRect,
                                                      dpi As Single) As Single
            ' Example: 16 dip at dpi 1.5 is 24px. On a 100x40 surface, half the shorter side is 20
            ' and the adaptive cap is 40*0.45=18, so 18 is returned. On a 20x100 rect the cap is
            ' 45, so half the width, 10, wins.
            Dim radiusDip As Single = SurfaceFamilyRadiusProfiles.RadiusDip(scale)
            ' The dpi here has already passed through SafeDpi in the public entry points, which
            ' are the only callers.
            Dim radiusPx As Single = radiusDip * dpi
            Dim maxRadiusPx As Single = ResolveMaxRadiusPx(layer, rPx)

            ' The cap comes from ResolveMaxRadiusPx and is never negative, so this clamp can only
            ' lower the radius.
            If radiusPx > maxRadiusPx Then
                radiusPx = maxRadiusPx
            End If

            ' NaN compares false against the cap and slips past the clamp above, so it is caught
            ' here.
            If radiusPx < 0.0F OrElse Single.IsNaN(radiusPx) OrElse Single.IsInfinity(radiusPx) Then
                radiusPx = 0.0F
            End If

            Return PixelSnap.SafeRadius(radiusPx)
        End Function

        Friend Shared Function ResolveCapsuleRadiusPx(rPx As SKRect) As Single
            ' SKRect.Width is Right minus Left, so an inverted rect gives a negative value, which
            ' Math.Max turns into 0. A 30x80 rect gives 15.
            Dim radiusPx As Single = Math.Min(rPx.Width, rPx.Height) * 0.5F

            Return PixelSnap.SafeRadius(Math.Max(0.0F, radiusPx))
        End Function

        Private Shared Function ResolveMaxRadiusPx(layer As RadiusLayer,
                                                   rPx As SKRect) As Single
            ' This is the hard limit that keeps two adjacent corners from overlapping; an inverted
            ' rect makes it 0.
            Dim maxRadiusPx As Single = Math.Max(0.0F, Math.Min(rPx.Width, rPx.Height) * 0.5F)
            Dim adaptiveMaxPx As Single = ResolveAdaptiveMaxPx(layer, rPx)

            ' A zero adaptive cap means "no adaptive cap", not "radius zero".
            If adaptiveMaxPx > 0.0F AndAlso adaptiveMaxPx < maxRadiusPx Then
                Return adaptiveMaxPx
            End If

            Return maxRadiusPx
        End Function

        Private Shared Function ResolveAdaptiveMaxPx(layer As RadiusLayer,
                                                     rPx As SKRect) As Single
            Dim factor As Single

            ' Case Else matches the Surface fallback in ResolveScale, so an unknown layer gets the
            ' surface scale and the surface cap together.
            Select Case layer
                Case RadiusLayer.Interaction
                    factor = AdaptiveInteractionHeightFactor

                Case RadiusLayer.Shadow
                    factor = AdaptiveShadowHeightFactor

                Case Else
                    factor = AdaptiveSurfaceHeightFactor
            End Select

            ' Only the height counts here; the width limit comes from the half-shorter-side value
            ' in ResolveMaxRadiusPx.
            Dim adaptiveMaxPx As Single = rPx.Height * factor

            ' A NaN or infinite height returns 0, which ResolveMaxRadiusPx reads as no adaptive
            ' cap. A negative height also ends up as 0 through Math.Max below.
            If Single.IsNaN(adaptiveMaxPx) OrElse Single.IsInfinity(adaptiveMaxPx) Then
                Return 0.0F
            End If

            Return Math.Max(0.0F, adaptiveMaxPx)
        End Function

        ''' <summary>
        ''' Rects 1px or less in either direction get radius 0 instead of a profile lookup.
        ''' </summary>
        Private Shared Function HasUsableSize(rPx As SKRect) As Boolean
            ' Both comparisons are strict and fail for NaN, so a NaN or inverted dimension also
            ' counts as unusable and yields radius 0.
            Return rPx.Width > 1.0F AndAlso rPx.Height > 1.0F
        End Function

    End Class
End Namespace
