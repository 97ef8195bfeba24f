' Sorts surface families into five ordered elevation tiers and turns each tier, or a
' primary/secondary card choice, into a fixed set of profile numbers. A caller first gets a tier
' from ResolveLayeredTier or ResolveOuterTier, then passes it to ResolveLayeredProfile or
' ResolveOuterProfile. ResolveCardProfile takes only a flag and needs no tier. The functions are
' Shared, keep no state and build a new structure on each call, so the only order that matters is
' that a profile needs a tier first. Families outside the listed cases resolve to None, whose
' profiles have zero sigma, alpha and offset but still carry padding values.
Option Strict On
Option Explicit On

Imports JalriRex.Values

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Holds only Shared lookups and nested types, so nothing here depends on an instance or on
    ''' earlier calls.
    ''' </summary>
    Friend NotInheritable Class ShadowHierarchyProfiles

        ''' <summary>
        ''' The private constructor stops anyone from creating an instance, because no member needs
        ''' one.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The members rise in steps of one from None to Overlay. For every profile field, each
        ''' higher tier gets a value at least as large as the tier below it, and the padding fields
        ''' follow the same order.
        ''' </summary>
        Friend Enum ElevationTier

            ''' <summary>
            ''' None is the fallback tier for any unlisted family. Both profile resolvers map it to
            ''' their empty profile.
            ''' </summary>
            None = 0

            Hairline = 1

            Compact = 2

            Raised = 3

            Floating = 4

            Overlay = 5

        End Enum

        ''' <summary>
        ''' Carries two sets of numbers, A and B. In every tier, set A has a larger sigma, alpha and
        ''' Y offset than set B, for example 8.4/17/1.02 against 2.4/15/0.22 at Raised.
        ''' </summary>
        Friend Structure LayeredProfile
            Public SigmaA_Dip As Single
            ''' <summary>
            ''' The alpha values in this file run from 7 to 24, so they stay far below any byte
            ''' limit.
            ''' </summary>
            Public AlphaA As Integer
            Public OffY_A_Dip As Single
            Public SigmaB_Dip As Single
            Public AlphaB As Integer
            Public OffY_B_Dip As Single
            ''' <summary>
            ''' In the tiered profiles, PadMinPx runs 8, 12, 14, 18, 22 and PadSigmaMul runs 2.95 to
            ''' 4.2, both rising with the tier.
            ''' </summary>
            Public PadMinPx As Integer
            Public PadSigmaMul As Single
        End Structure

        ''' <summary>
        ''' Holds a single set of numbers. For each tier, its sigma and alpha are below
        ''' LayeredProfile's set A, for example 5.1/13 against 8.4/17 at Raised.
        ''' </summary>
        Friend Structure OuterProfile
            Public SigmaDip As Single
            Public Alpha As Integer
            Public OffsetYDip As Single
            Public PadMinPx As Integer
            Public PadSigmaMul As Single
        End Structure

        ''' <summary>
        ''' Has the same fields as LayeredProfile but is its own type, so values can only move
        ''' between the two by copying each field.
        ''' </summary>
        Friend Structure CardProfile
            Public SigmaA_Dip As Single
            Public AlphaA As Integer
            Public OffY_A_Dip As Single
            Public SigmaB_Dip As Single
            Public AlphaB As Integer
            Public OffY_B_Dip As Single
            Public PadMinPx As Integer
            Public PadSigmaMul As Single
        End Structure

        ''' <summary>
        ''' Each family appears in only one case list. The first match wins, and any family not
        ''' listed falls through to None.
        ''' </summary>
        Friend Shared Function ResolveLayeredTier(
            ByVal fam As CommonEnums.SurfaceFamily) As ElevationTier

            Select Case fam

                ' Row, the scroll and toggle controls and the colour picker's inner parts get the
                ' lowest tier above None.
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

                Case CommonEnums.SurfaceFamily.Input,
                     CommonEnums.SurfaceFamily.ComboBox,
                     CommonEnums.SurfaceFamily.Chip,
                     CommonEnums.SurfaceFamily.ButtonDravolio,
                     CommonEnums.SurfaceFamily.ButtonTal,
                     CommonEnums.SurfaceFamily.SegmentedControl,
                     CommonEnums.SurfaceFamily.TabStrip,
                     CommonEnums.SurfaceFamily.TabItem,
                     CommonEnums.SurfaceFamily.PreviewCardToolbarButton

                    Return ElevationTier.Compact

                ' Example: Tile resolves to Raised, and ResolveLayeredProfile(Raised) then gives
                ' SigmaA_Dip 8.4 and AlphaA 17.
                Case CommonEnums.SurfaceFamily.TopBar,
                     CommonEnums.SurfaceFamily.SelectorItem,
                     CommonEnums.SurfaceFamily.Tile,
                     CommonEnums.SurfaceFamily.TileBox,
                     CommonEnums.SurfaceFamily.PreviewCardViewport,
                     CommonEnums.SurfaceFamily.PreviewCardToolbar,
                     CommonEnums.SurfaceFamily.GroupBoxTitlePlate

                    Return ElevationTier.Raised

                Case CommonEnums.SurfaceFamily.Card,
                     CommonEnums.SurfaceFamily.ListSurface,
                     CommonEnums.SurfaceFamily.ListBox,
                     CommonEnums.SurfaceFamily.GroupBox,
                     CommonEnums.SurfaceFamily.ColorPicker,
                     CommonEnums.SurfaceFamily.PreviewCard,
                     CommonEnums.SurfaceFamily.ColorPickerPreview

                    Return ElevationTier.Floating

                ' Fenster, the menus, Toast, Tooltip and PanelShell share the top tier.
                Case CommonEnums.SurfaceFamily.Fenster,
                     CommonEnums.SurfaceFamily.DropDown,
                     CommonEnums.SurfaceFamily.Menu,
                     CommonEnums.SurfaceFamily.Toast,
                     CommonEnums.SurfaceFamily.Tooltip,
                     CommonEnums.SurfaceFamily.ContextMenu,
                     CommonEnums.SurfaceFamily.DropDownMenu,
                     CommonEnums.SurfaceFamily.PanelShell

                    Return ElevationTier.Overlay

            End Select

            ' Reached for every family without a case. Adding a family to the enum without adding
            ' it here gives it None and, through it, the empty profile.
            Return ElevationTier.None

        End Function

        ''' <summary>
        ''' Maps each family to the same tier as ResolveLayeredTier does, case for case. Change both
        ''' lists together, or layered and outer tiers will disagree for the same family.
        ''' </summary>
        Friend Shared Function ResolveOuterTier(fam As CommonEnums.SurfaceFamily) As ElevationTier

            Select Case fam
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

                Case CommonEnums.SurfaceFamily.Input,
                     CommonEnums.SurfaceFamily.ComboBox,
                     CommonEnums.SurfaceFamily.Chip,
                     CommonEnums.SurfaceFamily.ButtonDravolio,
                     CommonEnums.SurfaceFamily.ButtonTal,
                     CommonEnums.SurfaceFamily.SegmentedControl,
                     CommonEnums.SurfaceFamily.TabStrip,
                     CommonEnums.SurfaceFamily.TabItem,
                     CommonEnums.SurfaceFamily.PreviewCardToolbarButton

                    Return ElevationTier.Compact

                Case CommonEnums.SurfaceFamily.TopBar,
                     CommonEnums.SurfaceFamily.SelectorItem,
                     CommonEnums.SurfaceFamily.Tile,
                     CommonEnums.SurfaceFamily.TileBox,
                     CommonEnums.SurfaceFamily.PreviewCardViewport,
                     CommonEnums.SurfaceFamily.PreviewCardToolbar,
                     CommonEnums.SurfaceFamily.GroupBoxTitlePlate

                    Return ElevationTier.Raised

                Case CommonEnums.SurfaceFamily.Card,
                     CommonEnums.SurfaceFamily.ListSurface,
                     CommonEnums.SurfaceFamily.ListBox,
                     CommonEnums.SurfaceFamily.GroupBox,
                     CommonEnums.SurfaceFamily.ColorPicker,
                     CommonEnums.SurfaceFamily.PreviewCard,
                     CommonEnums.SurfaceFamily.ColorPickerPreview

                    Return ElevationTier.Floating

                Case CommonEnums.SurfaceFamily.Fenster,
                     CommonEnums.SurfaceFamily.DropDown,
                     CommonEnums.SurfaceFamily.Menu,
                     CommonEnums.SurfaceFamily.Toast,
                     CommonEnums.SurfaceFamily.Tooltip,
                     CommonEnums.SurfaceFamily.ContextMenu,
                     CommonEnums.SurfaceFamily.DropDownMenu,
                     CommonEnums.SurfaceFamily.PanelShell

                    Return ElevationTier.Overlay
            End Select

            ' Unlisted families get None here too, which matches ResolveLayeredTier.
            Return ElevationTier.None

        End Function

        ''' <summary>
        ''' Returns one fixed literal per tier. A tier outside Hairline through Overlay, including
        ''' None or an integer converted to ElevationTier, reaches the empty fallback.
        ''' </summary>
        Friend Shared Function ResolveLayeredProfile(
            ByVal tier As ElevationTier) As LayeredProfile

            Select Case tier

                ' Hairline is the one tier whose PadMinPx (8) is below the empty profile's 10.
                Case ElevationTier.Hairline
                    Return New LayeredProfile() With {
                        .SigmaA_Dip = 3.0F,
                        .AlphaA = 9,
                        .OffY_A_Dip = 0.2F,
                        .SigmaB_Dip = 1.0F,
                        .AlphaB = 7,
                        .OffY_B_Dip = 0.05F,
                        .PadMinPx = 8,
                        .PadSigmaMul = 2.95F
                    }

                Case ElevationTier.Compact
                    Return New LayeredProfile() With {
                        .SigmaA_Dip = 6.4F,
                        .AlphaA = 14,
                        .OffY_A_Dip = 0.72F,
                        .SigmaB_Dip = 1.9F,
                        .AlphaB = 12,
                        .OffY_B_Dip = 0.14F,
                        .PadMinPx = 12,
                        .PadSigmaMul = 3.4F
                    }

                Case ElevationTier.Raised
                    Return New LayeredProfile() With {
                        .SigmaA_Dip = 8.4F,
                        .AlphaA = 17,
                        .OffY_A_Dip = 1.02F,
                        .SigmaB_Dip = 2.4F,
                        .AlphaB = 15,
                        .OffY_B_Dip = 0.22F,
                        .PadMinPx = 14,
                        .PadSigmaMul = 3.6F
                    }

                Case ElevationTier.Floating
                    Return New LayeredProfile() With {
                        .SigmaA_Dip = 10.4F,
                        .AlphaA = 20,
                        .OffY_A_Dip = 1.48F,
                        .SigmaB_Dip = 3.1F,
                        .AlphaB = 18,
                        .OffY_B_Dip = 0.32F,
                        .PadMinPx = 18,
                        .PadSigmaMul = 3.95F
                    }

                ' Overlay holds the largest value for every field in this function.
                Case ElevationTier.Overlay
                    Return New LayeredProfile() With {
                        .SigmaA_Dip = 12.2F,
                        .AlphaA = 24,
                        .OffY_A_Dip = 1.92F,
                        .SigmaB_Dip = 3.7F,
                        .AlphaB = 21,
                        .OffY_B_Dip = 0.42F,
                        .PadMinPx = 22,
                        .PadSigmaMul = 4.2F
                    }

            End Select

            ' Example: passing None gives all-zero sigma, alpha and offset, but PadMinPx 10 and
            ' PadSigmaMul 3.
            Return EmptyLayeredProfile()

        End Function

        ''' <summary>
        ''' Follows the same tier order as ResolveLayeredProfile but uses one sigma, alpha and
        ''' offset instead of two sets.
        ''' </summary>
        Friend Shared Function ResolveOuterProfile(
            ByVal tier As ElevationTier) As OuterProfile

            Select Case tier

                ' As in the layered table, the Hairline PadMinPx of 8 is below the empty
                ' fallback's 10.
                Case ElevationTier.Hairline
                    Return New OuterProfile() With {
                        .SigmaDip = 2.1F,
                        .Alpha = 7,
                        .OffsetYDip = 0.08F,
                        .PadMinPx = 8,
                        .PadSigmaMul = 2.85F
                    }

                Case ElevationTier.Compact
                    Return New OuterProfile() With {
                        .SigmaDip = 3.8F,
                        .Alpha = 11,
                        .OffsetYDip = 0.26F,
                        .PadMinPx = 10,
                        .PadSigmaMul = 3.15F
                    }

                Case ElevationTier.Raised
                    Return New OuterProfile() With {
                        .SigmaDip = 5.1F,
                        .Alpha = 13,
                        .OffsetYDip = 0.46F,
                        .PadMinPx = 14,
                        .PadSigmaMul = 3.35F
                    }

                Case ElevationTier.Floating
                    Return New OuterProfile() With {
                        .SigmaDip = 6.9F,
                        .Alpha = 17,
                        .OffsetYDip = 0.84F,
                        .PadMinPx = 18,
                        .PadSigmaMul = 3.6F
                    }

                Case ElevationTier.Overlay
                    Return New OuterProfile() With {
                        .SigmaDip = 8.8F,
                        .Alpha = 22,
                        .OffsetYDip = 1.28F,
                        .PadMinPx = 22,
                        .PadSigmaMul = 3.9F
                    }

            End Select

            ' None or any other unmatched tier value ends here and gets the empty outer profile.
            Return EmptyOuterProfile()

        End Function

        ''' <summary>
        ''' Does not take a tier. The flag alone picks between two literals, and the default False
        ''' gives the larger primary set.
        ''' </summary>
        Friend Shared Function ResolveCardProfile(
            Optional ByVal secondary As Boolean = False) As CardProfile

            ' Every field of the secondary set is smaller than the primary one, for example
            ' SigmaA_Dip 11.0 against 12.8 and PadMinPx 16 against 18.
            If secondary Then

                Return New CardProfile() With {
                    .SigmaA_Dip = 11.0F,
                    .AlphaA = 18,
                    .OffY_A_Dip = 1.18F,
                    .SigmaB_Dip = 3.0F,
                    .AlphaB = 15,
                    .OffY_B_Dip = 0.24F,
                    .PadMinPx = 16,
                    .PadSigmaMul = 4.0F
                }

            End If

            ' This primary set's SigmaA_Dip of 12.8 is above even Overlay's 12.2 in the layered
            ' table, but its alphas (21/17) stay below Overlay's (24/21).
            Return New CardProfile() With {
                .SigmaA_Dip = 12.8F,
                .AlphaA = 21,
                .OffY_A_Dip = 1.42F,
                .SigmaB_Dip = 3.45F,
                .AlphaB = 17,
                .OffY_B_Dip = 0.3F,
                .PadMinPx = 18,
                .PadSigmaMul = 4.15F
            }

        End Function

        ''' <summary>
        ''' Zeroes every sigma, alpha and offset but keeps PadMinPx 10 and PadSigmaMul 3. A caller
        ''' that reads only the padding fields still gets nonzero values.
        ''' </summary>
        Private Shared Function EmptyLayeredProfile() As LayeredProfile

            Return New LayeredProfile() With {
                .SigmaA_Dip = 0,
                .AlphaA = 0,
                .OffY_A_Dip = 0,
                .SigmaB_Dip = 0,
                .AlphaB = 0,
                .OffY_B_Dip = 0,
                .PadMinPx = 10,
                .PadSigmaMul = 3
            }

        End Function

        ''' <summary>
        ''' Same rule as the layered fallback: zeroed sigma, alpha and offset, with padding fields
        ''' of 10 and 3.
        ''' </summary>
        Private Shared Function EmptyOuterProfile() As OuterProfile

            Return New OuterProfile() With {
                .SigmaDip = 0,
                .Alpha = 0,
                .OffsetYDip = 0,
                .PadMinPx = 10,
                .PadSigmaMul = 3
            }

        End Function

    End Class

End Namespace
