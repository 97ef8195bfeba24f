' Turns a radius role, a surface family and a layer into a corner radius in pixels. The contract
' overloads check for null, call AssertConsumable, read SurfaceFamily and RadiusRole, and forward
' to the family overloads. Each family overload fixes one RadiusLayer, and all of them meet in
' Resolve. There the role decides whether the result is zero, a capsule radius taken from the
' rectangle, or a per-family value from CornerRadii after the registry check.
Option Strict On
Option Explicit On

Imports ZenleNor.Values.CommonEnums
Imports SkiaSharp

Namespace ZenleNor.Architecture

    ''' <summary>
    ''' Central radius decision layer for DRAVOLIO components.
    ''' Components should choose a radius role here instead of exposing ad hoc radius properties.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORadiusResolver
        Private Sub New()
        End Sub

        Friend Shared Function ResolveSurfacePx(contract As DRAVOLIOResolvedComponentContract, rPx As SKRect, dpi As Single) As Single
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            ' AssertConsumable runs before the contract's SurfaceFamily and RadiusRole are read,
            ' so the values resolved belong to a contract that has already gone through it.
            contract.AssertConsumable()

            Return ResolveSurfacePx(contract.SurfaceFamily, contract.RadiusRole, rPx, dpi)
        End Function

        Friend Shared Function ResolveInteractionPx(contract As DRAVOLIOResolvedComponentContract,
                                                    rPx As SKRect,
                                                    dpi As Single) As Single
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()

            Return ResolveInteractionPx(contract.SurfaceFamily, contract.RadiusRole, rPx, dpi)
        End Function

        Friend Shared Function ResolveShadowPx(contract As DRAVOLIOResolvedComponentContract, rPx As SKRect, dpi As Single) As Single
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()

            Return ResolveShadowPx(contract.SurfaceFamily, contract.RadiusRole, rPx, dpi)
        End Function

        ''' <summary>
        ''' The Surface, Interaction and Shadow overloads differ only in the RadiusLayer they pass,
        ''' and the layer matters only on the SurfaceFamily role path.
        ''' </summary>
        Friend Shared Function ResolveSurfacePx(fam As SurfaceFamily, role As DRAVOLIORadiusRole, rPx As SKRect, dpi As Single) As Single
            Return Resolve(fam, role, Values.RadiusLayer.Surface, rPx, dpi)
        End Function

        Friend Shared Function ResolveInteractionPx(fam As SurfaceFamily, role As DRAVOLIORadiusRole, rPx As SKRect, dpi As Single) As Single
            Return Resolve(fam, role, Values.RadiusLayer.Interaction, rPx, dpi)
        End Function

        Friend Shared Function ResolveShadowPx(fam As SurfaceFamily, role As DRAVOLIORadiusRole, rPx As SKRect, dpi As Single) As Single
            Return Resolve(fam, role, Values.RadiusLayer.Shadow, rPx, dpi)
        End Function

        ''' <summary>
        ''' A pure pass-through to CornerRadii that does not look at any contract or role.
        ''' </summary>
        Friend Shared Function ResolveInsetRadiusPx(baseRadiusPx As Single, insetPx As Single) As Single
            Return General.CornerRadii.ResolveInsetRadiusPx(baseRadiusPx, insetPx)
        End Function

        Private Shared Function Resolve(fam As SurfaceFamily,
                                        role As DRAVOLIORadiusRole,
                                        layer As Values.RadiusLayer,
                                        rPx As SKRect,
                                        dpi As Single) As Single
            Select Case role
                Case DRAVOLIORadiusRole.None
                    ' None returns zero for any family, rectangle and dpi, including families
                    ' missing from the registry.
                    Return 0.0F

                Case DRAVOLIORadiusRole.Capsule
                    ' Capsule uses only the rectangle. Family, layer and dpi are ignored and the
                    ' registry is not consulted, so an unregistered family does not throw here.
                    Return General.CornerRadii.ResolveCapsuleRadiusPx(rPx)

                Case DRAVOLIORadiusRole.SurfaceFamily
                    ' Unregistered families never reach CornerRadii. Adding a family without
                    ' registering it in DRAVOLIORadiusContractRegistry makes this throw
                    ' InvalidOperationException.
                    If Not DRAVOLIORadiusContractRegistry.IsSupported(fam) Then
                        Throw New InvalidOperationException("SurfaceFamily has no registered radius contract: " & fam.ToString())
                    End If

                    Return General.CornerRadii.ResolveFamilyPx(fam, layer, rPx, dpi)

                Case Else
                    ' A role value with no case here, such as an integer cast to
                    ' DRAVOLIORadiusRole, throws NotSupportedException rather than returning a
                    ' default radius.
                    Throw New NotSupportedException("Unsupported radius role: " & role.ToString())
            End Select
        End Function
    End Class

End Namespace
