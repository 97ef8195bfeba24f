' Turns a surface family or control kind into the shadow spec structures that SurfaceShadowPainter
' consumes: two-pass layered shadows, single outer shadows and card shadows. The ProgressBar and
' PanelShell families, and two button kinds, get fixed literal values. Other families are looked
' up in ShadowHierarchyProfiles by tier, and card values come from its card profile. Every
' resolved value goes through one of the Create builders. Their hygiene helpers clamp alphas to a
' byte, zero out negative or non-finite sigmas and offsets, and substitute padding defaults, so
' even bad profile data yields a usable spec.
Imports SkiaSharp

Namespace JalriRex.Rendering

''' <summary>
''' Resolves layered, outer and card shadow specs by surface family/hierarchy tier.
''' </summary>
<Obsolete("Use DRAVOLIOShadowResolver through the architecture contract system. Direct ShadowPresets usage is forbidden.", True)>
Friend NotInheritable Class ShadowPresets

    ''' <summary>
    ''' Private constructor, because the type exposes only shared members and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Card is handled first by copying the primary (non-secondary) card profile into a layered
    ''' spec, so a card's layered shadow carries the same numbers as ResolveCard(False).
    ''' </summary>
    Friend Shared Function ResolveLayered(fam As Values.CommonEnums.SurfaceFamily) As SurfaceShadowPainter.LayeredShadowSpec
        Select Case fam
            Case Values.CommonEnums.SurfaceFamily.Card
                Dim cardSpec As SurfaceShadowPainter.CardShadowSpec = ResolveCard(False)
                Return CreateLayeredSpec(cardSpec.SigmaA_Dip, cardSpec.AlphaA, cardSpec.OffY_A_Dip, cardSpec.SigmaB_Dip, cardSpec.AlphaB, cardSpec.OffY_B_Dip, cardSpec.PadMinPx, cardSpec.PadSigmaMul)

            Case Values.CommonEnums.SurfaceFamily.ProgressBar
                Return CreateLayeredSpec(4.2F, 11, 0.28F, 1.35F, 9, 0.08F, 8, 3.05F)

            Case Values.CommonEnums.SurfaceFamily.PanelShell
                Return CreateLayeredSpec(9.0F, 18, 1.15F, 3.0F, 12, 0.22F, 14, 3.6F)

            Case Else
                ' Any family other than the three listed cases is mapped to a layered tier, and
                ' that tier's profile supplies all eight builder arguments in the same order.
                Dim p As ShadowHierarchyProfiles.LayeredProfile = ShadowHierarchyProfiles.ResolveLayeredProfile(ShadowHierarchyProfiles.ResolveLayeredTier(fam))
                Return CreateLayeredSpec(p.SigmaA_Dip, p.AlphaA, p.OffY_A_Dip, p.SigmaB_Dip, p.AlphaB, p.OffY_B_Dip, p.PadMinPx, p.PadSigmaMul)
        End Select
    End Function

    ''' <summary>
    ''' Kind-specific overrides come first. Any other kind is mapped to its surface family and
    ''' handed to the family overload, so a kind that maps to Card still gets the card profile
    ''' values.
    ''' </summary>
    Friend Shared Function ResolveLayered(kind As Values.CommonEnums.ControlKind) As SurfaceShadowPainter.LayeredShadowSpec
        Select Case kind
            Case Values.CommonEnums.ControlKind.ButtonDravolio
                Return CreateLayeredSpec(7.2F, 15, 0.82F, 2.1F, 12, 0.16F, 12, 3.45F)

            Case Values.CommonEnums.ControlKind.ButtonTal
                Return CreateLayeredSpec(3.8F, 8, 0.22F, 1.2F, 6, 0.06F, 8, 3.0F)

            Case Else
                Return ResolveLayered(Values.CommonEnums.MapKindToFamily(kind))
        End Select
    End Function

    ''' <summary>
    ''' Same shape as the layered family resolver but with no Card case, so Card is resolved through
    ''' the outer tier profile like every other non-literal family.
    ''' </summary>
    Friend Shared Function ResolveOuter(fam As Values.CommonEnums.SurfaceFamily) As SurfaceShadowPainter.ShadowSpec
        Select Case fam
            Case Values.CommonEnums.SurfaceFamily.ProgressBar
                Return CreateOuterSpec(3.0F, 10, 0.18F, 8, 3.0F)
            Case Values.CommonEnums.SurfaceFamily.PanelShell
                Return CreateOuterSpec(8.0F, 18, 1.05F, 14, 3.5F)
            Case Else
                Dim p As ShadowHierarchyProfiles.OuterProfile = ShadowHierarchyProfiles.ResolveOuterProfile(ShadowHierarchyProfiles.ResolveOuterTier(fam))
                Return CreateOuterSpec(p.SigmaDip, p.Alpha, p.OffsetYDip, p.PadMinPx, p.PadSigmaMul)
        End Select
    End Function

    ''' <summary>
    ''' Outer shadows have no per-kind overrides, so the kind is only translated to a family.
    ''' </summary>
    Friend Shared Function ResolveOuter(kind As Values.CommonEnums.ControlKind) As SurfaceShadowPainter.ShadowSpec
        Return ResolveOuter(Values.CommonEnums.MapKindToFamily(kind))
    End Function

    Friend Shared Function ResolveCard(Optional secondary As Boolean = False) As SurfaceShadowPainter.CardShadowSpec
        Dim p As ShadowHierarchyProfiles.CardProfile = ShadowHierarchyProfiles.ResolveCardProfile(secondary)
        Return CreateCardSpec(p.SigmaA_Dip, p.AlphaA, p.OffY_A_Dip, p.SigmaB_Dip, p.AlphaB, p.OffY_B_Dip, p.PadMinPx, p.PadSigmaMul)
    End Function

    ''' <summary>
    ''' A kind whose family is not Card gets EmptyCard, not an error. EmptyCard has zero sigmas,
    ''' alphas and offsets but default padding of 10 and 3.0, so callers can pass it on without
    ''' branching.
    ''' </summary>
    Friend Shared Function ResolveCard(kind As Values.CommonEnums.ControlKind, Optional secondary As Boolean = False) As SurfaceShadowPainter.CardShadowSpec
        If Values.CommonEnums.MapKindToFamily(kind) <> Values.CommonEnums.SurfaceFamily.Card Then Return EmptyCard()
        Return ResolveCard(secondary)
    End Function

    ' =========================================================
    ' Builders
    ' =========================================================

    Private Shared Function CreateLayeredSpec(
        sigmaA_Dip As Single,
        alphaA As Integer,
        offY_A_Dip As Single,
        sigmaB_Dip As Single,
        alphaB As Integer,
        offY_B_Dip As Single,
        padMinPx As Integer,
        padSigmaMul As Single) As SurfaceShadowPainter.LayeredShadowSpec

        ' Sigmas and offsets pass through SafeNonNegative and alphas through ClampByte. Padding
        ' passes through SafePositiveInt or SafePositive with defaults 10 and 3.0. For example,
        ' alphaA 300 becomes 255 and padMinPx 0 becomes 10.
        Return New SurfaceShadowPainter.LayeredShadowSpec() With {
            .SigmaA_Dip = SafeNonNegative(sigmaA_Dip),
            .AlphaA = ClampByte(alphaA),
            .OffY_A_Dip = SafeNonNegative(offY_A_Dip),
            .SigmaB_Dip = SafeNonNegative(sigmaB_Dip),
            .AlphaB = ClampByte(alphaB),
            .OffY_B_Dip = SafeNonNegative(offY_B_Dip),
            .PadMinPx = SafePositiveInt(padMinPx, 10),
            .PadSigmaMul = SafePositive(padSigmaMul, 3.0F)
        }
    End Function

    Private Shared Function CreateOuterSpec(
        sigmaDip As Single,
        alpha As Integer,
        offsetYDip As Single,
        padMinPx As Integer,
        padSigmaMul As Single) As SurfaceShadowPainter.ShadowSpec

        ' Same hygiene as the layered builder, applied to a single blur pass.
        Return New SurfaceShadowPainter.ShadowSpec() With {
            .SigmaDip = SafeNonNegative(sigmaDip),
            .Alpha = ClampByte(alpha),
            .OffsetYDip = SafeNonNegative(offsetYDip),
            .PadMinPx = SafePositiveInt(padMinPx, 10),
            .PadSigmaMul = SafePositive(padSigmaMul, 3.0F)
        }
    End Function

    Private Shared Function CreateCardSpec(
        sigmaA_Dip As Single,
        alphaA As Integer,
        offY_A_Dip As Single,
        sigmaB_Dip As Single,
        alphaB As Integer,
        offY_B_Dip As Single,
        padMinPx As Integer,
        padSigmaMul As Single) As SurfaceShadowPainter.CardShadowSpec

        Return New SurfaceShadowPainter.CardShadowSpec() With {
            .SigmaA_Dip = SafeNonNegative(sigmaA_Dip),
            .AlphaA = ClampByte(alphaA),
            .OffY_A_Dip = SafeNonNegative(offY_A_Dip),
            .SigmaB_Dip = SafeNonNegative(sigmaB_Dip),
            .AlphaB = ClampByte(alphaB),
            .OffY_B_Dip = SafeNonNegative(offY_B_Dip),
            .PadMinPx = SafePositiveInt(padMinPx, 10),
            .PadSigmaMul = SafePositive(padSigmaMul, 3.0F)
        }
    End Function

    Private Shared Function EmptyCard() As SurfaceShadowPainter.CardShadowSpec
        Return CreateCardSpec(0.0F, 0, 0.0F, 0.0F, 0, 0.0F, 10, 3.0F)
    End Function

    ' =========================================================
    ' Hygiene
    ' =========================================================

    Private Shared Function ClampByte(v As Integer) As Byte
        ' Saturates instead of failing. An input of -5 gives 0 and 300 gives 255, whereas CByte
        ' alone would throw an overflow on 300.
        If v < 0 Then Return 0
        If v > 255 Then Return 255
        Return CByte(v)
    End Function

    Private Shared Function SafeNonNegative(v As Single) As Single
        ' NaN is tested explicitly because NaN < 0 is False and would otherwise pass through
        ' unchanged. Infinities and negatives such as -1.5 also become 0.
        If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v < 0.0F Then Return 0.0F
        Return v
    End Function

    Private Shared Function SafePositive(v As Single, fallback As Single) As Single
        ' Zero counts as invalid here, unlike in SafeNonNegative. SafePositive(0, 3.0) returns
        ' 3.0, as does a NaN input.
        If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v <= 0.0F Then Return fallback
        Return v
    End Function

    Private Shared Function SafePositiveInt(v As Integer, fallback As Integer) As Integer
        ' Zero and negative padding both fall back, so SafePositiveInt(-4, 10) returns 10.
        If v <= 0 Then Return fallback
        Return v
    End Function
End Class

End Namespace
