' Builds fixed single-layer shadow specs for two illustrated surfaces, each call returning a new
' DRAVOLIOShadowSpec from literals. Neither spec is offset vertically, and the dialog shell has
' the larger SigmaDip (10 vs 7), Alpha (36 vs 26) and PadMinPx (12 vs 10).
Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Reference-art hand-tuned shadow specs for illustrated shells (slate backdrop, dialog tray).
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAmbientSurfaceShadowProfiles
        ''' <summary>
        ''' The private constructor blocks instantiation, since both functions are Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function ResolveWovenSlate() As DRAVOLIOShadowSpec
            Return New DRAVOLIOShadowSpec() With {
                .SigmaDip = 7.0F,
                .Alpha = 26,
                .OffsetYDip = 0.0F,
                .PadMinPx = 10,
                .PadSigmaMul = 3.0F}
        End Function

        Friend Shared Function ResolveCoolDialogShell() As DRAVOLIOShadowSpec
            Return New DRAVOLIOShadowSpec() With {
                .SigmaDip = 10.0F,
                .Alpha = 36,
                .OffsetYDip = 0.0F,
                .PadMinPx = 12,
                .PadSigmaMul = 3.0F}
        End Function

    End Class

End Namespace
