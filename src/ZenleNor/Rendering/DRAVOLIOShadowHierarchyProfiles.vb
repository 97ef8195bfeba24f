' Maps a surface family to an elevation tier, and a tier to shadow parameters, with a separate
' two-variant card shadow beside them. Callers take two steps: ResolveLayeredTier or
' ResolveOuterTier turns a CommonEnums.SurfaceFamily into an ElevationTier, and
' ResolveLayeredProfile or ResolveOuterProfile turns that tier into a profile structure. A layered
' profile carries two shadow layers, A and B, while an outer profile carries one. Every member is
' Shared and the class holds no state. Each call builds a new structure from literal numbers, and
' it is returned by value, so callers may change their copy freely.
Imports ZenleNor.Values

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Resolves layered-shadow, card, and outer-halo profiles by <see cref="ElevationTier"/>.
    ''' Unknown or unmapped tiers yield quiet empty profiles.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOShadowHierarchyProfiles
        ''' <summary>
        ''' The private constructor blocks instantiation, since every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Numeric values 0 to 5 order the tiers from flattest to highest, and the profile
        ''' resolvers give None no branch of its own.
        ''' </summary>
        Friend Enum ElevationTier
            None = 0
            Hairline = 1
            Compact = 2
            Raised = 3
            Floating = 4
            Overlay = 5
        End Enum

        ''' <summary>
        ''' Holds two stacked shadow layers. In every tier A has the larger sigma, alpha and Y
        ''' offset, and B is the tighter, fainter, closer layer. One PadMinPx and PadSigmaMul pair
        ''' serves both layers.
        ''' </summary>
        Friend Structure LayeredProfile
            Friend SigmaA_Dip As Single
            Friend AlphaA As Integer
            Friend OffY_A_Dip As Single
            Friend SigmaB_Dip As Single
            Friend AlphaB As Integer
            Friend OffY_B_Dip As Single
            Friend PadMinPx As Integer
            Friend PadSigmaMul As Single
        End Structure

        ''' <summary>
        ''' Holds a single-layer halo whose sigma, alpha and offset sit below the layered A layer at
        ''' every tier; for example, Floating has SigmaDip 6.9 against SigmaA_Dip 10.4, and Alpha 17
        ''' against AlphaA 30.
        ''' </summary>
        Friend Structure OuterProfile
            Friend SigmaDip As Single
            Friend Alpha As Integer
            Friend OffsetYDip As Single
            Friend PadMinPx As Integer
            Friend PadSigmaMul As Single
        End Structure

        ''' <summary>
        ''' Has the same field layout as LayeredProfile but is a distinct type, so values cannot be
        ''' assigned between the two. Only ResolveCardProfile fills it, not a tier lookup.
        ''' </summary>
        Friend Structure CardProfile
            Friend SigmaA_Dip As Single
            Friend AlphaA As Integer
            Friend OffY_A_Dip As Single
            Friend SigmaB_Dip As Single
            Friend AlphaB As Integer
            Friend OffY_B_Dip As Single
            Friend PadMinPx As Integer
            Friend PadSigmaMul As Single
        End Structure

        ''' <summary>
        ''' VB takes the first Case that matches, so each family should appear in only one list, or
        ''' it silently gets the earlier tier. Example: Input returns Compact, and ListBox returns
        ''' Floating, which ResolveLayeredProfile turns into SigmaA_Dip 10.4, AlphaA 30 and PadMinPx
        ''' 18.
        ''' </summary>
        Friend Shared Function ResolveLayeredTier(fam As CommonEnums.SurfaceFamily) As ElevationTier
            Select Case fam
                Case CommonEnums.SurfaceFamily.Input,
                     CommonEnums.SurfaceFamily.ComboBox,
                     CommonEnums.SurfaceFamily.Chip,
                     CommonEnums.SurfaceFamily.ButtonDravolio,
                     CommonEnums.SurfaceFamily.ButtonTal,
                     CommonEnums.SurfaceFamily.SegmentedControl,
                     CommonEnums.SurfaceFamily.TabStrip,
                     CommonEnums.SurfaceFamily.TabItem,
                     CommonEnums.SurfaceFamily.Chart
                    Return ElevationTier.Compact

                Case CommonEnums.SurfaceFamily.TopBar,
                     CommonEnums.SurfaceFamily.SelectorItem,
                     CommonEnums.SurfaceFamily.Tile,
                     CommonEnums.SurfaceFamily.TileBox,
                     CommonEnums.SurfaceFamily.GroupBoxTitlePlate
                    Return ElevationTier.Raised

                Case CommonEnums.SurfaceFamily.Card,
                     CommonEnums.SurfaceFamily.ListSurface,
                     CommonEnums.SurfaceFamily.ListBox,
                     CommonEnums.SurfaceFamily.GroupBox,
                     CommonEnums.SurfaceFamily.ColorPicker,
                     CommonEnums.SurfaceFamily.DataGrid,
                     CommonEnums.SurfaceFamily.PropertyGrid,
                     CommonEnums.SurfaceFamily.Media,
                     CommonEnums.SurfaceFamily.ColorPickerPreview
                    Return ElevationTier.Floating

                Case CommonEnums.SurfaceFamily.Fenster,
                     CommonEnums.SurfaceFamily.DropDown,
                     CommonEnums.SurfaceFamily.Menu,
                     CommonEnums.SurfaceFamily.ContextMenu,
                     CommonEnums.SurfaceFamily.DropDownMenu,
                     CommonEnums.SurfaceFamily.PanelShell,
                     CommonEnums.SurfaceFamily.Tooltip,
                     CommonEnums.SurfaceFamily.Toast
                    Return ElevationTier.Overlay

                ' These families get the lowest drawn tier, whose layered profile is the faintest:
                ' SigmaA_Dip 3.0 and AlphaA 9.
                Case CommonEnums.SurfaceFamily.Row,
                     CommonEnums.SurfaceFamily.ScrollBar,
                     CommonEnums.SurfaceFamily.CheckBox,
                     CommonEnums.SurfaceFamily.ProgressBar,
                     CommonEnums.SurfaceFamily.RadioButton,
                     CommonEnums.SurfaceFamily.ToggleSwitch,
                     CommonEnums.SurfaceFamily.ColorPickerSVBox,
                     CommonEnums.SurfaceFamily.ColorPickerHueBar,
                     CommonEnums.SurfaceFamily.ColorPickerSlot,
                     CommonEnums.SurfaceFamily.ColorPickerSwatch,
                     CommonEnums.SurfaceFamily.ColorPickerMarker
                    Return ElevationTier.Hairline

                ' Any SurfaceFamily value not named above maps to None and so to the empty
                ' profiles.
                Case Else
                    Return ElevationTier.None
            End Select
        End Function

        ''' <summary>
        ''' Gives case for case the same mapping as ResolveLayeredTier, but kept as its own list. A
        ''' family moved in one method keeps its old tier in the other, so a surface's halo and
        ''' layered shadow share a tier only while both lists match.
        ''' </summary>
        Friend Shared Function ResolveOuterTier(fam As CommonEnums.SurfaceFamily) As ElevationTier
            Select Case fam
                Case CommonEnums.SurfaceFamily.Input,
                     CommonEnums.SurfaceFamily.ComboBox,
                     CommonEnums.SurfaceFamily.Chip,
                     CommonEnums.SurfaceFamily.ButtonDravolio,
                     CommonEnums.SurfaceFamily.ButtonTal,
                     CommonEnums.SurfaceFamily.SegmentedControl,
                     CommonEnums.SurfaceFamily.TabStrip,
                     CommonEnums.SurfaceFamily.TabItem,
                     CommonEnums.SurfaceFamily.Chart
                    Return ElevationTier.Compact

                Case CommonEnums.SurfaceFamily.TopBar,
                     CommonEnums.SurfaceFamily.SelectorItem,
                     CommonEnums.SurfaceFamily.Tile,
                     CommonEnums.SurfaceFamily.TileBox,
                     CommonEnums.SurfaceFamily.GroupBoxTitlePlate
                    Return ElevationTier.Raised

                Case CommonEnums.SurfaceFamily.Card,
                     CommonEnums.SurfaceFamily.ListSurface,
                     CommonEnums.SurfaceFamily.ListBox,
                     CommonEnums.SurfaceFamily.GroupBox,
                     CommonEnums.SurfaceFamily.ColorPicker,
                     CommonEnums.SurfaceFamily.DataGrid,
                     CommonEnums.SurfaceFamily.PropertyGrid,
                     CommonEnums.SurfaceFamily.Media,
                     CommonEnums.SurfaceFamily.ColorPickerPreview
                    Return ElevationTier.Floating

                Case CommonEnums.SurfaceFamily.Fenster,
                     CommonEnums.SurfaceFamily.DropDown,
                     CommonEnums.SurfaceFamily.Menu,
                     CommonEnums.SurfaceFamily.ContextMenu,
                     CommonEnums.SurfaceFamily.DropDownMenu,
                     CommonEnums.SurfaceFamily.PanelShell,
                     CommonEnums.SurfaceFamily.Tooltip,
                     CommonEnums.SurfaceFamily.Toast
                    Return ElevationTier.Overlay

                Case CommonEnums.SurfaceFamily.Row,
                     CommonEnums.SurfaceFamily.ScrollBar,
                     CommonEnums.SurfaceFamily.CheckBox,
                     CommonEnums.SurfaceFamily.ProgressBar,
                     CommonEnums.SurfaceFamily.RadioButton,
                     CommonEnums.SurfaceFamily.ToggleSwitch,
                     CommonEnums.SurfaceFamily.ColorPickerSVBox,
                     CommonEnums.SurfaceFamily.ColorPickerHueBar,
                     CommonEnums.SurfaceFamily.ColorPickerSlot,
                     CommonEnums.SurfaceFamily.ColorPickerSwatch,
                     CommonEnums.SurfaceFamily.ColorPickerMarker
                    Return ElevationTier.Hairline

                ' Unlisted families get None, which ResolveOuterProfile turns into a zero-sigma,
                ' zero-alpha halo.
                Case Else
                    Return ElevationTier.None
            End Select
        End Function

        ''' <summary>
        ''' Looks the tier up in a fixed table and builds a new structure per call. Sigma, offsets,
        ''' AlphaB, PadMinPx and PadSigmaMul rise step by step from Hairline (SigmaA_Dip 3.0,
        ''' PadMinPx 8) to Overlay (SigmaA_Dip 12.2, PadMinPx 22).
        ''' </summary>
        Friend Shared Function ResolveLayeredProfile(tier As ElevationTier) As LayeredProfile
            Select Case tier
                Case ElevationTier.Hairline
                    Return New LayeredProfile With {
                        .SigmaA_Dip = 3.0F,
                        .AlphaA = 9,
                        .OffY_A_Dip = 0.2F,
                        .SigmaB_Dip = 1.0F,
                        .AlphaB = 7,
                        .OffY_B_Dip = 0.05F,
                        .PadMinPx = 8,
                        .PadSigmaMul = 2.95F}

                Case ElevationTier.Compact
                    Return New LayeredProfile With {
                        .SigmaA_Dip = 6.4F,
                        .AlphaA = 15,
                        .OffY_A_Dip = 0.72F,
                        .SigmaB_Dip = 1.9F,
                        .AlphaB = 12,
                        .OffY_B_Dip = 0.14F,
                        .PadMinPx = 12,
                        .PadSigmaMul = 3.4F}

                Case ElevationTier.Raised
                    Return New LayeredProfile With {
                        .SigmaA_Dip = 8.4F,
                        .AlphaA = 17,
                        .OffY_A_Dip = 1.02F,
                        .SigmaB_Dip = 2.4F,
                        .AlphaB = 15,
                        .OffY_B_Dip = 0.22F,
                        .PadMinPx = 14,
                        .PadSigmaMul = 3.6F}

                ' This tier has the densest A layer in the table: AlphaA 30 is higher than in any
                ' other tier, including Overlay's 24, while SigmaA_Dip 10.4 stays below Overlay's
                ' 12.2.
                Case ElevationTier.Floating
                    Return New LayeredProfile With {
                        .SigmaA_Dip = 10.4F,
                        .AlphaA = 30,
                        .OffY_A_Dip = 1.48F,
                        .SigmaB_Dip = 3.1F,
                        .AlphaB = 18,
                        .OffY_B_Dip = 0.32F,
                        .PadMinPx = 18,
                        .PadSigmaMul = 3.95F}

                Case ElevationTier.Overlay
                    Return New LayeredProfile With {
                        .SigmaA_Dip = 12.2F,
                        .AlphaA = 24,
                        .OffY_A_Dip = 1.92F,
                        .SigmaB_Dip = 3.7F,
                        .AlphaB = 21,
                        .OffY_B_Dip = 0.42F,
                        .PadMinPx = 22,
                        .PadSigmaMul = 4.2F}

                ' None, and any integer cast to ElevationTier outside 1 to 5, lands here rather
                ' than throwing.
                Case Else
                    Return EmptyLayeredProfile()

            End Select
        End Function

        ''' <summary>
        ''' Uses the same table shape as ResolveLayeredProfile, but with one layer. Every field
        ''' rises strictly from Hairline to Overlay, for example Alpha 7, 11, 13, 17, 22 and
        ''' PadMinPx 8, 10, 14, 18, 22.
        ''' </summary>
        Friend Shared Function ResolveOuterProfile(tier As ElevationTier) As OuterProfile
            Select Case tier
                Case ElevationTier.Hairline
                    Return New OuterProfile With {
                        .SigmaDip = 2.1F,
                        .Alpha = 7,
                        .OffsetYDip = 0.08F,
                        .PadMinPx = 8,
                        .PadSigmaMul = 2.85F}

                Case ElevationTier.Compact
                    Return New OuterProfile With {
                        .SigmaDip = 3.8F,
                        .Alpha = 11,
                        .OffsetYDip = 0.26F,
                        .PadMinPx = 10,
                        .PadSigmaMul = 3.15F}

                Case ElevationTier.Raised
                    Return New OuterProfile With {
                        .SigmaDip = 5.1F,
                        .Alpha = 13,
                        .OffsetYDip = 0.46F,
                        .PadMinPx = 14,
                        .PadSigmaMul = 3.35F}

                Case ElevationTier.Floating
                    Return New OuterProfile With {
                        .SigmaDip = 6.9F,
                        .Alpha = 17,
                        .OffsetYDip = 0.84F,
                        .PadMinPx = 18,
                        .PadSigmaMul = 3.6F}

                Case ElevationTier.Overlay
                    Return New OuterProfile With {
                        .SigmaDip = 8.8F,
                        .Alpha = 22,
                        .OffsetYDip = 1.28F,
                        .PadMinPx = 22,
                        .PadSigmaMul = 3.9F}

                ' None and out-of-range tiers get a halo with zero sigma, alpha and offset.
                Case Else
                    Return EmptyOuterProfile()

            End Select
        End Function

        ''' <summary>
        ''' Not tier based: the optional flag picks one of two fixed card shadows. Calling with no
        ''' argument gives the primary set, and every primary field exceeds its secondary
        ''' counterpart, for example SigmaA_Dip 12.8 against 11.0 and PadMinPx 18 against 16. The
        ''' primary SigmaA_Dip also exceeds Overlay's 12.2 in the layered table.
        ''' </summary>
        Friend Shared Function ResolveCardProfile(Optional secondary As Boolean = False) As CardProfile
            If secondary Then
                Return New CardProfile With {
                    .SigmaA_Dip = 11.0F,
                    .AlphaA = 18,
                    .OffY_A_Dip = 1.18F,
                    .SigmaB_Dip = 3.0F,
                    .AlphaB = 15,
                    .OffY_B_Dip = 0.24F,
                    .PadMinPx = 16,
                    .PadSigmaMul = 4.0F}
            Else
                Return New CardProfile With {
                    .SigmaA_Dip = 12.8F,
                    .AlphaA = 21,
                    .OffY_A_Dip = 1.42F,
                    .SigmaB_Dip = 3.45F,
                    .AlphaB = 17,
                    .OffY_B_Dip = 0.3F,
                    .PadMinPx = 18,
                    .PadSigmaMul = 4.15F}
            End If
        End Function

        ''' <summary>
        ''' Returns a neutral fallback with both layers at zero sigma, alpha and offset. The padding
        ''' fields stay non-zero at PadMinPx 10 and PadSigmaMul 3.0, the same pair the ambient slate
        ''' spec uses.
        ''' </summary>
        Private Shared Function EmptyLayeredProfile() As LayeredProfile
            Return New LayeredProfile With {.SigmaA_Dip = 0.0F, .AlphaA = 0, .OffY_A_Dip = 0.0F, .SigmaB_Dip = 0.0F, .AlphaB = 0, .OffY_B_Dip = 0.0F, .PadMinPx = 10, .PadSigmaMul = 3.0F}
        End Function

        ''' <summary>
        ''' Mirrors EmptyLayeredProfile with the same padding pair, so an unmapped tier pads the
        ''' same way for both shadow kinds.
        ''' </summary>
        Private Shared Function EmptyOuterProfile() As OuterProfile
            Return New OuterProfile With {.SigmaDip = 0.0F, .Alpha = 0, .OffsetYDip = 0.0F, .PadMinPx = 10, .PadSigmaMul = 3.0F}
        End Function

    End Class

End Namespace
