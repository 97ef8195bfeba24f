' Turns a surface family and shadow role, or a resolved contract carrying them, into concrete
' parameters for single, two-layer and card shadows. Each request first asks the shadow contract
' registry whether the pair is allowed and returns a zeroed spec if not. Otherwise the role is
' mapped to an elevation tier, that tier's profile is fetched, and every value is sanitised as it
' is copied into the spec. Card specs are built from the layered result and exist only for the
' Card family.
Imports ZenleNor.Rendering

Namespace ZenleNor.Architecture
    Friend NotInheritable Class DRAVOLIOShadowResolver
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The contract overloads throw on Nothing and assert consumability before reading the
        ''' family and role, so an unusable contract never yields a spec.
        ''' </summary>
        Friend Shared Function ResolveOuter(contract As DRAVOLIOResolvedComponentContract) As DRAVOLIOShadowSpec
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If
            contract.AssertConsumable()
            Return ResolveOuter(contract.SurfaceFamily, contract.ShadowRole)
        End Function

        Friend Shared Function ResolveLayered(contract As DRAVOLIOResolvedComponentContract) As DRAVOLIOLayeredShadowSpec
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If
            contract.AssertConsumable()
            Return ResolveLayered(contract.SurfaceFamily, contract.ShadowRole)
        End Function

        Friend Shared Function ResolveCard(contract As DRAVOLIOResolvedComponentContract,
                                           Optional secondary As Boolean = False) As DRAVOLIOCardShadowSpec
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If
            contract.AssertConsumable()
            Return ResolveCard(contract.SurfaceFamily, contract.ShadowRole, secondary)
        End Function

        Friend Shared Function ResolveOuter(fam As Values.CommonEnums.SurfaceFamily,
                                            role As DRAVOLIOShadowRole) As DRAVOLIOShadowSpec
            ' An unsupported pair, including any role value outside the known list, returns the
            ' empty spec here, so ResolveTierFromRole is never reached with an unknown role on
            ' this path.
            If Not DRAVOLIOShadowContractRegistry.IsSupported(role, fam) Then
                Return EmptyOuter()
            End If
            ' Several roles share a tier: Popup, Shell, Dialog, Toast and Tooltip all read the
            ' same Overlay profile, so they differ only in which families accept them.
            Dim p = DRAVOLIOShadowHierarchyProfiles.ResolveOuterProfile(ResolveTierFromRole(role))
            ' Sigma and offset are floored at zero and alpha is clamped to a byte. Padding falls
            ' back to 10 px and a 3.0 multiplier when not positive, the same values the empty spec
            ' uses.
            Return New DRAVOLIOShadowSpec With {
                .SigmaDip = SafeNonNegative(p.SigmaDip),
                .Alpha = ClampByte(p.Alpha),
                .OffsetYDip = SafeNonNegative(p.OffsetYDip),
                .PadMinPx = SafePositiveInt(p.PadMinPx, 10),
                .PadSigmaMul = SafePositive(p.PadSigmaMul, 3.0F)
            }
        End Function

        Friend Shared Function ResolveLayered(fam As Values.CommonEnums.SurfaceFamily,
                                              role As DRAVOLIOShadowRole) As DRAVOLIOLayeredShadowSpec
            If Not DRAVOLIOShadowContractRegistry.IsSupported(role, fam) Then
                Return EmptyLayered()
            End If
            Dim p = DRAVOLIOShadowHierarchyProfiles.ResolveLayeredProfile(ResolveTierFromRole(role))
            ' Both layers are sanitised independently with the same rules as the single shadow,
            ' and they share one padding pair.
            Return New DRAVOLIOLayeredShadowSpec With {
                .SigmaA_Dip = SafeNonNegative(p.SigmaA_Dip),
                .AlphaA = ClampByte(p.AlphaA),
                .OffY_A_Dip = SafeNonNegative(p.OffY_A_Dip),
                .SigmaB_Dip = SafeNonNegative(p.SigmaB_Dip),
                .AlphaB = ClampByte(p.AlphaB),
                .OffY_B_Dip = SafeNonNegative(p.OffY_B_Dip),
                .PadMinPx = SafePositiveInt(p.PadMinPx, 10),
                .PadSigmaMul = SafePositive(p.PadSigmaMul, 3.0F)
            }
        End Function

        Friend Shared Function ResolveCard(fam As Values.CommonEnums.SurfaceFamily,
                                               role As DRAVOLIOShadowRole,
                                               Optional secondary As Boolean = False) As DRAVOLIOCardShadowSpec
            ' Role None and any family other than Card give the empty card spec. A Card with a
            ' role the registry rejects, such as Popup, also ends up empty because ResolveLayered
            ' checks support again.
            If role = DRAVOLIOShadowRole.None Then Return EmptyCard()
            If fam <> Values.CommonEnums.SurfaceFamily.Card Then Return EmptyCard()
            Dim layered = ResolveLayered(fam, role)
            ' Fields are copied one to one from the layered result, so a card shadow always equals
            ' the layered shadow for the same family and role.
            Return New DRAVOLIOCardShadowSpec With {
                .SigmaA_Dip = layered.SigmaA_Dip,
                .AlphaA = layered.AlphaA,
                .OffY_A_Dip = layered.OffY_A_Dip,
                .SigmaB_Dip = layered.SigmaB_Dip,
                .AlphaB = layered.AlphaB,
                .OffY_B_Dip = layered.OffY_B_Dip,
                .PadMinPx = layered.PadMinPx,
                .PadSigmaMul = layered.PadSigmaMul
            }
        End Function

        Private Shared Function ResolveTierFromRole(role As DRAVOLIOShadowRole) As DRAVOLIOShadowHierarchyProfiles.ElevationTier
            Select Case role
                ' Role None maps to the None tier; it can reach this point because the registry
                ' accepts None on every family.
                Case DRAVOLIOShadowRole.None : Return DRAVOLIOShadowHierarchyProfiles.ElevationTier.None
                Case DRAVOLIOShadowRole.Soft : Return DRAVOLIOShadowHierarchyProfiles.ElevationTier.Hairline
                Case DRAVOLIOShadowRole.Control : Return DRAVOLIOShadowHierarchyProfiles.ElevationTier.Compact
                Case DRAVOLIOShadowRole.Floating : Return DRAVOLIOShadowHierarchyProfiles.ElevationTier.Floating
                Case DRAVOLIOShadowRole.Popup,
             DRAVOLIOShadowRole.Shell,
             DRAVOLIOShadowRole.Dialog,
             DRAVOLIOShadowRole.Toast,
             DRAVOLIOShadowRole.Tooltip : Return DRAVOLIOShadowHierarchyProfiles.ElevationTier.Overlay
                Case Else : Throw New NotSupportedException("Unsupported shadow role: " & role.ToString())
            End Select
        End Function

        ''' <summary>
        ''' Empty specs draw nothing, with zero alpha and sigma, but keep the same default padding
        ''' as the sanitising fallbacks.
        ''' </summary>
        Private Shared Function EmptyOuter() As DRAVOLIOShadowSpec
            Return New DRAVOLIOShadowSpec With {.SigmaDip = 0.0F, .Alpha = 0, .OffsetYDip = 0.0F, .PadMinPx = 10, .PadSigmaMul = 3.0F}
        End Function

        Private Shared Function EmptyLayered() As DRAVOLIOLayeredShadowSpec
            Return New DRAVOLIOLayeredShadowSpec With {.SigmaA_Dip = 0.0F, .AlphaA = 0, .OffY_A_Dip = 0.0F, .SigmaB_Dip = 0.0F, .AlphaB = 0, .OffY_B_Dip = 0.0F, .PadMinPx = 10, .PadSigmaMul = 3.0F}
        End Function

        Private Shared Function EmptyCard() As DRAVOLIOCardShadowSpec
            Return New DRAVOLIOCardShadowSpec With {.SigmaA_Dip = 0.0F, .AlphaA = 0, .OffY_A_Dip = 0.0F, .SigmaB_Dip = 0.0F, .AlphaB = 0, .OffY_B_Dip = 0.0F, .PadMinPx = 10, .PadSigmaMul = 3.0F}
        End Function

        ''' <summary>
        ''' For example, 300 becomes 255, -5 becomes 0, and 128 stays 128.
        ''' </summary>
        Private Shared Function ClampByte(v As Integer) As Byte
            If v < 0 Then Return 0
            If v > 255 Then Return 255
            Return CByte(v)
        End Function

        ''' <summary>
        ''' NaN, infinities and negatives all become 0, so a bad profile value yields no blur or
        ''' offset rather than an invalid one.
        ''' </summary>
        Private Shared Function SafeNonNegative(v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v < 0.0F Then Return 0.0F
            Return v
        End Function

        ''' <summary>
        ''' Unlike SafeNonNegative, zero counts as invalid here; SafePositive(0, 3.0) returns 3.0,
        ''' and so does a NaN input.
        ''' </summary>
        Private Shared Function SafePositive(v As Single, fallback As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v <= 0.0F Then Return fallback
            Return v
        End Function

        Private Shared Function SafePositiveInt(v As Integer, fallback As Integer) As Integer
            If v <= 0 Then Return fallback
            Return v
        End Function
    End Class
End Namespace
