' Turns a radius role and a surface family into a corner radius in pixels for one of three layers:
' surface, interaction or shadow. The contract overloads check for null and call AssertConsumable,
' then forward the contract's SurfaceFamily and RadiusRole. The family-and-role overloads each fix
' a layer and call Resolve, which chooses by role. Inset radii go straight to CornerRadii.
Imports SkiaSharp
Imports JalriRex.General
Imports JalriRex.Values
Imports JalriRex.Values.CommonEnums

Namespace JalriRex.Architecture

    ''' <summary>
    ''' Radius answers live here, not in every component.
    ''' Top-level Painter/Facade code gets a final contract and asks for px values.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORadiusResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Null throws ArgumentNullException before AssertConsumable, so the contract's own checks
        ''' always run before any radius is computed.
        ''' </summary>
        Friend Shared Function ResolveSurfacePx(contract As DRAVOLIOResolvedComponentContract,
                                                rPx As SKRect,
                                                dpi As Single) As Single
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If

            contract.AssertConsumable()
            Return ResolveSurfacePx(contract.SurfaceFamily, contract.RadiusRole, rPx, dpi)
        End Function

        Friend Shared Function ResolveInteractionPx(contract As DRAVOLIOResolvedComponentContract,
                                                    rPx As SKRect,
                                                    dpi As Single) As Single
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If

            contract.AssertConsumable()
            Return ResolveInteractionPx(contract.SurfaceFamily, contract.RadiusRole, rPx, dpi)
        End Function

        Friend Shared Function ResolveShadowPx(contract As DRAVOLIOResolvedComponentContract,
                                               rPx As SKRect,
                                               dpi As Single) As Single
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If

            contract.AssertConsumable()
            Return ResolveShadowPx(contract.SurfaceFamily, contract.RadiusRole, rPx, dpi)
        End Function

        ''' <summary>
        ''' The family-and-role overloads skip AssertConsumable, so callers that pass raw values get
        ''' no contract check.
        ''' </summary>
        Friend Shared Function ResolveSurfacePx(fam As SurfaceFamily,
                                                role As DRAVOLIORadiusRole,
                                                rPx As SKRect,
                                                dpi As Single) As Single
            Return Resolve(fam, role, RadiusLayer.Surface, rPx, dpi)
        End Function

        Friend Shared Function ResolveInteractionPx(fam As SurfaceFamily,
                                                    role As DRAVOLIORadiusRole,
                                                    rPx As SKRect,
                                                    dpi As Single) As Single
            Return Resolve(fam, role, RadiusLayer.Interaction, rPx, dpi)
        End Function

        Friend Shared Function ResolveShadowPx(fam As SurfaceFamily,
                                               role As DRAVOLIORadiusRole,
                                               rPx As SKRect,
                                               dpi As Single) As Single
            Return Resolve(fam, role, RadiusLayer.Shadow, rPx, dpi)
        End Function

        ''' <summary>
        ''' This bypasses the role and family logic and takes an already computed base radius.
        ''' </summary>
        Friend Shared Function ResolveInsetRadiusPx(baseRadiusPx As Single,
                                                    insetPx As Single) As Single
            Return CornerRadii.ResolveInsetRadiusPx(baseRadiusPx, insetPx)
        End Function

        Private Shared Function Resolve(fam As SurfaceFamily,
                                        role As DRAVOLIORadiusRole,
                                        layer As RadiusLayer,
                                        rPx As SKRect,
                                        dpi As Single) As Single
            ' The role is decided before the family. With None or Capsule, fam and layer are
            ' ignored, and an unregistered family does not throw. For example, None returns 0 for
            ' all three layers.
            Select Case role
                Case DRAVOLIORadiusRole.None
                    Return 0

                Case DRAVOLIORadiusRole.Capsule
                    ' Capsule uses only the rectangle. Surface, interaction and shadow therefore
                    ' get the same value for the same rect, whatever the dpi.
                    Return CornerRadii.ResolveCapsuleRadiusPx(rPx)

                Case DRAVOLIORadiusRole.SurfaceFamily
                    ' The registry check comes before CornerRadii. An unregistered family throws
                    ' InvalidOperationException with the family's name instead of reaching
                    ' CornerRadii.
                    If Not DRAVOLIORadiusContractRegistry.IsSupported(fam) Then
                        Throw New InvalidOperationException(
                            "SurfaceFamily has no registered radius contract: " & fam.ToString())
                    End If

                    ' Only this branch passes the layer and the dpi. A family's three layers can
                    ' differ here, unlike with the other roles.
                    Return CornerRadii.ResolveFamilyPx(fam, layer, rPx, dpi)

                ' A role added to DRAVOLIORadiusRole needs a case here, or every resolve call for
                ' it throws NotSupportedException.
                Case Else
                    Throw New NotSupportedException(
                        "Unsupported radius role: " & role.ToString())
            End Select
        End Function

    End Class

End Namespace
