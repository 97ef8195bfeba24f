Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Values

    ''' <summary>
    ''' Centralized hardcoded RGBA color palette for the entire UI.
    ''' </summary>
    Friend NotInheritable Class Color

        ''' <summary>
        ''' The private constructor and NotInheritable keep the palette from being created or
        ''' extended; every member is Shared and read through its nested class path. Within this
        ''' class the name Color refers to the class itself, so the qualified paths below resolve
        ''' here and not to System.Drawing.Color.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend NotInheritable Class Core

            Private Sub New()
            End Sub

            ''' <summary>
            ''' The three-argument constructor sets alpha to 255, so Ink is opaque. ShadowBase has
            ''' the same RGB but is a separate value, so changing one does not change the other.
            ''' </summary>
            Friend Shared ReadOnly Ink As New SKColor(16, 20, 28) ' type-independent deep base ink used for text, borders, icons and separators
            ''' <summary>
            ''' SKColor.Parse runs while the declaring class initializes. A malformed string makes
            ''' the first access to that class throw a TypeInitializationException, and the class
            ''' stays unusable for the rest of the process. Six hex digits give an opaque color with
            ''' alpha 255.
            ''' </summary>
            Friend Shared ReadOnly Paper As SKColor = SKColor.Parse("#FAFBFD") ' type-independent off-white page background
            Friend Shared ReadOnly Transparent As SKColor = SKColors.Transparent ' type-independent fully transparent color for gradient stop tables and fade-out stops
            Friend Shared ReadOnly ShadowBase As New SKColor(16, 20, 28) ' type-independent near-black shadow source color; each shadow pass applies its own alpha
            ''' <summary>
            ''' The explicit alpha of 255 equals the three-argument default. This anchor is pure
            ''' black, unlike ShadowBase, which uses the ink RGB.
            ''' </summary>
            Friend Shared ReadOnly TopBarShadowAnchor As New SKColor(0, 0, 0, 255) ' pure black anchor for the top bar shadow

        End Class

        Friend NotInheritable Class Accent

            Private Sub New()
            End Sub

            Friend Shared ReadOnly Accent1 As SKColor = SKColor.Parse("#4C9FF0") ' signal blue accent gradient top stop
            Friend Shared ReadOnly Accent2 As SKColor = SKColor.Parse("#2B74FF") ' vivid blue center stop; also used as the selection fill and selection ring
            Friend Shared ReadOnly Accent3 As SKColor = SKColor.Parse("#5B5AF6") ' violet bottom stop of the accent gradient

        End Class

        Friend NotInheritable Class Text

            Private Sub New()
            End Sub

            Friend Shared ReadOnly Primary As New SKColor(36, 42, 54) ' near-black navy high-contrast text color used for labels, buttons, and body copy
            Friend Shared ReadOnly Secondary As New SKColor(78, 86, 102) ' grey-blue medium-contrast text color used for metadata and secondary labels
            ''' <summary>
            ''' Text.Muted and Icons.Muted share alpha 170 but have different RGB. They are separate
            ''' literals, so they do not move together.
            ''' </summary>
            Friend Shared ReadOnly Muted As New SKColor(112, 120, 136, 170) ' desaturated placeholder and disabled text color at ~67 % opacity

        End Class

        Friend NotInheritable Class Icons

            Private Sub New()
            End Sub

            Friend Shared ReadOnly Muted As New SKColor(92, 102, 118, 170) ' disabled or inactive icon color (~67 % opacity grey-navy)

        End Class

        Friend NotInheritable Class Borders

            Private Sub New()
            End Sub

            ''' <summary>
            ''' Hairline and TileHairline have the same ink RGB and differ only in alpha, 22 against
            ''' 26.
            ''' </summary>
            Friend Shared ReadOnly Hairline As New SKColor(16, 20, 28, 22) ' structural separator line (~9 % opacity ink)
            Friend Shared ReadOnly BorderOuter As New SKColor(220, 225, 235, 150) ' primary outer card border (~59 % opacity warm grey)
            Friend Shared ReadOnly BorderInner_Default As New SKColor(170, 190, 245, 50) ' inner card border (~20 % opacity blue-tinted) for the default card type
            Friend Shared ReadOnly BorderInner_Secondary As New SKColor(255, 255, 255, 80) ' inner card border (~31 % opacity white) for the secondary card type
            Friend Shared ReadOnly TileHairline As New SKColor(16, 20, 28, 26) ' hairline tile boundary (~10 % opacity ink)

        End Class

        Friend NotInheritable Class Interaction

            Private Sub New()
            End Sub

            Friend Shared ReadOnly HoverNeutralWash As SKColor = SKColor.Parse("#E7EDF6") ' neutral hover wash for text-carrying buttons, icon buttons, and toolbars
            Friend Shared ReadOnly HoverSoftFill As SKColor = SKColor.Parse("#D6E4FF") ' light-blue hover fill
            Friend Shared ReadOnly HoverSoftRing As SKColor = SKColor.Parse("#9DBAF8") ' blue hover ring border around interactive surfaces in soft state
            Friend Shared ReadOnly HoverAccentStart As SKColor = SKColor.Parse("#F1E0FF") ' lavender gradient start stop for accent hover
            Friend Shared ReadOnly HoverAccentMid As SKColor = SKColor.Parse("#C9CEFF") ' lavender-blue gradient middle stop for accent hover
            Friend Shared ReadOnly HoverAccentEnd As SKColor = SKColor.Parse("#A9E1FF") ' mint-sky gradient end stop for accent hover
            Friend Shared ReadOnly HoverAccentRing As SKColor = SKColor.Parse("#9A97FF") ' violet-blue accent hover ring
            ''' <summary>
            ''' WithAlpha replaces only the alpha of the parsed color. Here #D7E6FF becomes (215,
            ''' 230, 255, 170), about 67 % opacity.
            ''' </summary>
            Friend Shared ReadOnly TileHoverFill As SKColor = SKColor.Parse("#D7E6FF").WithAlpha(170) ' pale-blue standalone tile hover fill
            ''' <summary>
            ''' 90 of 255 is about 35 % opacity, roughly half the strength of the tile hover fill.
            ''' </summary>
            Friend Shared ReadOnly TileHoverRing As SKColor = SKColor.Parse("#A9C1FF").WithAlpha(90) ' standalone tile hover ring
            Friend Shared ReadOnly FocusRing As New SKColor(80, 140, 255, 105) ' soft ~41 % opacity blue keyboard focus ring; type-independent
            ''' <summary>
            ''' #5A6A80 at alpha 70 gives (90, 106, 128, 70), about 27 % opacity.
            ''' </summary>
            Friend Shared ReadOnly PressOverlayWash As SKColor = SKColor.Parse("#5A6A80").WithAlpha(70) ' darkening press wash for pressed surfaces
            Friend Shared ReadOnly DisabledOverlayWash As SKColor = SKColor.Parse("#EEF1F6") ' pale disabled-overlay wash color

            ''' <summary>
            ''' SKColor is a structure, so both selection colors hold a copy of Accent2 taken when
            ''' Interaction is first initialized. Editing the Accent2 literal is what changes the
            ''' selection look.
            ''' </summary>
            Friend Shared ReadOnly SelectedFill As SKColor = Color.Accent.Accent2 ' solid selection fill; references Accent2 on purpose
            Friend Shared ReadOnly SelectedRing As SKColor = Color.Accent.Accent2 ' solid selection-ring color; references Accent2 on purpose

            Friend Shared ReadOnly DangerTint As SKColor = SKColor.Parse("#FF4D5A") ' red destructive tint color
            Friend Shared ReadOnly DangerRing As SKColor = SKColor.Parse("#FF7B84") ' red destructive ring color; type-independent
            ''' <summary>
            ''' Shared ReadOnly initializers run from top to bottom, so DangerTint and DangerRing
            ''' must stay above the lines that read them. If they were moved below, they would still
            ''' hold the zero color at this point, and WithAlpha would give a transparent black
            ''' instead of red. Example: DangerTint.WithAlpha(70) keeps the RGB of #FF4D5A and gives
            ''' (255, 77, 90, 70), about 27 % opacity.
            ''' </summary>
            Friend Shared ReadOnly DangerHoverFill As SKColor = DangerTint.WithAlpha(70) ' destructive hover overlay color
            Friend Shared ReadOnly DangerHoverRing As SKColor = DangerRing.WithAlpha(55) ' destructive hover ring color
            Friend Shared ReadOnly DangerPressedHoverFill As SKColor = DangerTint.WithAlpha(110) ' destructive press-on-hover overlay color
            Friend Shared ReadOnly DangerPressedHoverRing As SKColor = DangerRing.WithAlpha(75) ' destructive press-on-hover ring color
            Friend Shared ReadOnly DangerIconEmphasis As SKColor = DangerTint.WithAlpha(210) ' destructive icon emphasis tint

        End Class

        Friend NotInheritable Class Background

            Private Sub New()
            End Sub

            ''' <summary>
            ''' Background, Surfaces, Cards and Buttons give their Default and Secondary classes the
            ''' same member names, so code can switch variants by changing only the class path. A
            ''' member added to one variant needs a matching member in the other.
            ''' </summary>
            Friend NotInheritable Class Type

                Private Sub New()
                End Sub

                Friend NotInheritable Class [Default]

                    Private Sub New()
                    End Sub

                    Friend Shared ReadOnly BaseBg As SKColor = SKColor.Parse("#F1F4F9") ' canvas fill base, nearly achromatic
                    Friend Shared ReadOnly ColdTint As SKColor = SKColor.Parse("#E7F0FF") ' cool-blue tint stop
                    Friend Shared ReadOnly ColdBase As SKColor = SKColor.Parse("#D4DCE8") ' deep cold-grey gradient stop
                    Friend Shared ReadOnly ColdAccent As SKColor = SKColor.Parse("#BFD0EA") ' soft blue accent-rail gradient stop
                    Friend Shared ReadOnly ColdLight1 As SKColor = SKColor.Parse("#F7F9FD") ' lightest stop of the main band ramp
                    Friend Shared ReadOnly ColdLight2 As SKColor = SKColor.Parse("#EEF3FA") ' cooler light ramp stop
                    ''' <summary>
                    ''' ColdMid has the same literal as ColdBase, and ColdDark2 the same as
                    ''' VignetteBase. Each is parsed separately, so editing one leaves its twin
                    ''' unchanged.
                    ''' </summary>
                    Friend Shared ReadOnly ColdMid As SKColor = SKColor.Parse("#D4DCE8") ' standard mid stop for the background range
                    Friend Shared ReadOnly ColdDark1 As SKColor = SKColor.Parse("#B9C2D1") ' standard dark stop closest to the mid value
                    Friend Shared ReadOnly ColdDark2 As SKColor = SKColor.Parse("#A2ACBE") ' very dark ceiling for background contrast
                    Friend Shared ReadOnly WashBase As SKColor = SKColor.Parse("#F3F6FB") ' soft wash-based edge light
                    Friend Shared ReadOnly VignetteBase As SKColor = SKColor.Parse("#A2ACBE") ' vignette limit for dialogs and overlays
                    Friend Shared ReadOnly Transparent As SKColor = Color.Core.Transparent ' fully transparent gradient stop

                End Class

                Friend NotInheritable Class Secondary

                    Private Sub New()
                    End Sub

                    ''' <summary>
                    ''' This is the same literal as TopBar BarBase, but the two are not linked;
                    ''' editing one leaves the other as it is.
                    ''' </summary>
                    Friend Shared ReadOnly BaseBg As SKColor = SKColor.Parse("#EAF0F8") ' subtle blue-grey alternative canvas base
                    ''' <summary>
                    ''' The secondary background type reads every stop except BaseBg from the
                    ''' default type, so editing a default stop changes both background types. The
                    ''' hex values in these comments are copies of the default literals and must be
                    ''' kept in step by hand.
                    ''' </summary>
                    Friend Shared ReadOnly ColdTint As SKColor = Color.Background.Type.[Default].ColdTint ' cool-blue tint stop (E7F0FF)
                    Friend Shared ReadOnly ColdBase As SKColor = Color.Background.Type.[Default].ColdBase ' deep cold-grey gradient stop (D4DCE8)
                    Friend Shared ReadOnly ColdAccent As SKColor = Color.Background.Type.[Default].ColdAccent ' soft blue accent-rail gradient stop (BFD0EA)
                    Friend Shared ReadOnly ColdLight1 As SKColor = Color.Background.Type.[Default].ColdLight1 ' lightest stop of the main band ramp (F7F9FD)
                    Friend Shared ReadOnly ColdLight2 As SKColor = Color.Background.Type.[Default].ColdLight2 ' cooler light ramp stop (EEF3FA)
                    Friend Shared ReadOnly ColdMid As SKColor = Color.Background.Type.[Default].ColdMid ' mid stop of the background range
                    Friend Shared ReadOnly ColdDark1 As SKColor = Color.Background.Type.[Default].ColdDark1 ' dark stop closest to the mid value
                    Friend Shared ReadOnly ColdDark2 As SKColor = Color.Background.Type.[Default].ColdDark2 ' darkest ceiling for background contrast
                    Friend Shared ReadOnly WashBase As SKColor = Color.Background.Type.[Default].WashBase ' soft wash-based edge light (F3F6FB)
                    Friend Shared ReadOnly VignetteBase As SKColor = Color.Background.Type.[Default].VignetteBase ' vignette limit for dialogs and overlays
                    Friend Shared ReadOnly Transparent As SKColor = Color.Core.Transparent ' fully transparent gradient stop

                End Class

            End Class

        End Class

        Friend NotInheritable Class Surfaces

            Private Sub New()
            End Sub

            Friend NotInheritable Class Type

                Private Sub New()
                End Sub

                Friend NotInheritable Class [Default]

                    Private Sub New()
                    End Sub

                    Friend Shared ReadOnly Surface As SKColor = SKColor.Parse("#F8FAFE") ' elevated panel fill base
                    Friend Shared ReadOnly SurfaceTop As SKColor = SKColor.Parse("#FFFFFF") ' elevated panel top face, slightly brighter than the surface base
                    Friend Shared ReadOnly SurfaceMid As SKColor = SKColor.Parse("#F2F6FD") ' elevated panel midface
                    Friend Shared ReadOnly SurfaceBot As SKColor = SKColor.Parse("#E7EDF7") ' elevated panel bottom face

                End Class

                Friend NotInheritable Class Secondary

                    Private Sub New()
                    End Sub

                    Friend Shared ReadOnly Surface As SKColor = SKColor.Parse("#F5F7FC") ' elevated panel fill base
                    Friend Shared ReadOnly SurfaceTop As SKColor = SKColor.Parse("#FEFEFF") ' elevated panel top face, nearly white
                    Friend Shared ReadOnly SurfaceMid As SKColor = SKColor.Parse("#EDF2FA") ' elevated panel midface under the top highlight
                    Friend Shared ReadOnly SurfaceBot As SKColor = SKColor.Parse("#E2E8F4") ' elevated panel bottom tint

                End Class

            End Class

        End Class

        Friend NotInheritable Class Cards

            Private Sub New()
            End Sub

            Friend NotInheritable Class Type

                Private Sub New()
                End Sub

                Friend NotInheritable Class [Default]

                    Private Sub New()
                    End Sub

                    Friend Shared ReadOnly SurfaceTop As SKColor = Color.Surfaces.Type.[Default].SurfaceTop ' card top gradient stop
                    Friend Shared ReadOnly SurfaceMid As SKColor = Color.Surfaces.Type.[Default].SurfaceMid ' card middle gradient stop
                    Friend Shared ReadOnly SurfaceBot As SKColor = Color.Surfaces.Type.[Default].SurfaceBot ' card bottom gradient stop
                    ''' <summary>
                    ''' The card sheen reads the background ColdTint, so retinting the default
                    ''' background also retints default cards.
                    ''' </summary>
                    Friend Shared ReadOnly CardSheen As SKColor = Color.Background.Type.[Default].ColdTint ' card diagonal highlight color
                    ''' <summary>
                    ''' This RGB repeats Core.Ink as literals instead of reading it. A change to
                    ''' Core.Ink or Core.ShadowBase does not reach this shade, the Borders
                    ''' hairlines, or the top bar hairline and inner shade. An alpha of 165 of 255
                    ''' is about 65 % opacity.
                    ''' </summary>
                    Friend Shared ReadOnly CardInnerShade As SKColor = New SKColor(16, 20, 28, 165) ' card inset shadow color
                    Friend Shared ReadOnly CardNoiseTint As SKColor = New SKColor(250, 251, 253, 155) ' card noise tint, a near-white micro-grain color

                    ''' <summary>
                    ''' Both card types read the same Borders.BorderOuter, so changing it restyles
                    ''' every card. Only BorderInner differs between the types.
                    ''' </summary>
                    Friend Shared ReadOnly BorderOuter As SKColor = Color.Borders.BorderOuter ' primary outer card border, shared across card types
                    Friend Shared ReadOnly BorderInner As SKColor = Color.Borders.BorderInner_Default ' inner card border for the default card type
                    Friend Shared ReadOnly ShadowBase As SKColor = Color.Core.ShadowBase ' near-black shadow source color, alpha-modulated per pass

                End Class

                Friend NotInheritable Class Secondary

                    Private Sub New()
                    End Sub

                    Friend Shared ReadOnly SurfaceTop As SKColor = Color.Surfaces.Type.Secondary.SurfaceTop ' card top gradient stop from the secondary surface tone
                    Friend Shared ReadOnly SurfaceMid As SKColor = Color.Surfaces.Type.Secondary.SurfaceMid ' card middle gradient stop from the secondary surface tone
                    Friend Shared ReadOnly SurfaceBot As SKColor = Color.Surfaces.Type.Secondary.SurfaceBot ' card bottom gradient stop from the secondary surface tone
                    Friend Shared ReadOnly CardSheen As SKColor = SKColor.Parse("#E9F0FF") ' light highlight tint for the card diagonal sheen
                    ''' <summary>
                    ''' 175 of 255 is about 69 % opacity, against about 65 % for the default card at
                    ''' 165.
                    ''' </summary>
                    Friend Shared ReadOnly CardInnerShade As SKColor = New SKColor(16, 20, 28, 175) ' card inset shade color, slightly deeper than the default card
                    Friend Shared ReadOnly CardNoiseTint As SKColor = New SKColor(250, 251, 253, 155) ' card noise tint

                    Friend Shared ReadOnly BorderOuter As SKColor = Color.Borders.BorderOuter ' primary outer card border, shared across card types
                    Friend Shared ReadOnly BorderInner As SKColor = Color.Borders.BorderInner_Secondary ' inner card border for the secondary card type
                    Friend Shared ReadOnly ShadowBase As SKColor = Color.Core.ShadowBase ' near-black shadow source color, shared across card types

                End Class

            End Class

        End Class

        Friend NotInheritable Class Buttons

            Private Sub New()
            End Sub

            Friend NotInheritable Class Type

                Private Sub New()
                End Sub

                Friend NotInheritable Class [Default]

                    Private Sub New()
                    End Sub

                    Friend Shared ReadOnly HoverNeutralFill As SKColor = Color.Interaction.HoverNeutralWash ' pass-through to the shared neutral hover wash
                    Friend Shared ReadOnly HoverSoftFill As SKColor = Color.Interaction.HoverSoftFill ' pass-through to the shared soft hover fill
                    Friend Shared ReadOnly HoverSoftRing As SKColor = Color.Interaction.HoverSoftRing ' pass-through to the shared soft hover ring

                    Friend Shared ReadOnly HoverAccentStart As SKColor = Color.Interaction.HoverAccentStart ' pass-through to the shared hover accent gradient start
                    Friend Shared ReadOnly HoverAccentMid As SKColor = Color.Interaction.HoverAccentMid ' pass-through to the shared hover accent gradient mid
                    Friend Shared ReadOnly HoverAccentEnd As SKColor = Color.Interaction.HoverAccentEnd ' pass-through to the shared hover accent gradient end
                    Friend Shared ReadOnly HoverAccentRing As SKColor = Color.Interaction.HoverAccentRing ' pass-through to the shared accent hover ring

                    Friend Shared ReadOnly SelectedFill As SKColor = Color.Interaction.SelectedFill ' pass-through to the shared selected fill
                    Friend Shared ReadOnly SelectedRing As SKColor = Color.Interaction.SelectedRing ' pass-through to the shared selected ring

                    Friend Shared ReadOnly DisabledWash As SKColor = Color.Interaction.DisabledOverlayWash ' pass-through to the shared disabled wash
                    Friend Shared ReadOnly DangerFill As SKColor = Color.Interaction.DangerTint ' resting destructive tint
                    Friend Shared ReadOnly DangerRing As SKColor = Color.Interaction.DangerRing ' pass-through to the shared destructive ring color
                    ''' <summary>
                    ''' These button danger alphas (22, 46, 32, 70) are separate from the
                    ''' Interaction danger alphas (70, 55, 110, 75). Both sets take their RGB from
                    ''' DangerTint and DangerRing, so a hue change there moves both sets, but an
                    ''' opacity change has to be made in each place. Example: 22 of 255 is about 9 %
                    ''' opacity.
                    ''' </summary>
                    Friend Shared ReadOnly DangerHoverTint As SKColor = Color.Interaction.DangerTint.WithAlpha(22) ' low-alpha destructive hover tint
                    Friend Shared ReadOnly DangerHoverRing As SKColor = Color.Interaction.DangerRing.WithAlpha(46) ' low-alpha destructive hover ring
                    Friend Shared ReadOnly DangerPressedTint As SKColor = Color.Interaction.DangerTint.WithAlpha(32) ' medium-alpha destructive pressed tint
                    Friend Shared ReadOnly DangerPressedRing As SKColor = Color.Interaction.DangerRing.WithAlpha(70) ' higher-alpha destructive pressed ring
                    Friend Shared ReadOnly TextNormal As SKColor = Color.Text.Primary ' primary label text color
                    Friend Shared ReadOnly TextDisabled As SKColor = Color.Text.Muted ' muted label text color used when the button is disabled

                End Class

                Friend NotInheritable Class Secondary

                    Private Sub New()
                    End Sub

                    ''' <summary>
                    ''' Every member of the secondary button type reads the default button type,
                    ''' which in turn reads Interaction or Text. This class holds no literal of its
                    ''' own, so a change made in Default or Interaction reaches both button types at
                    ''' once.
                    ''' </summary>
                    Friend Shared ReadOnly HoverNeutralFill As SKColor = Color.Buttons.Type.[Default].HoverNeutralFill ' pass-through to the default button neutral hover wash
                    Friend Shared ReadOnly HoverSoftFill As SKColor = Color.Buttons.Type.[Default].HoverSoftFill ' pass-through to the default button soft hover fill
                    Friend Shared ReadOnly HoverSoftRing As SKColor = Color.Buttons.Type.[Default].HoverSoftRing ' pass-through to the default button soft hover ring

                    Friend Shared ReadOnly HoverAccentStart As SKColor = Color.Buttons.Type.[Default].HoverAccentStart ' pass-through to the default button hover accent gradient start
                    Friend Shared ReadOnly HoverAccentMid As SKColor = Color.Buttons.Type.[Default].HoverAccentMid ' pass-through to the default button hover accent gradient mid
                    Friend Shared ReadOnly HoverAccentEnd As SKColor = Color.Buttons.Type.[Default].HoverAccentEnd ' pass-through to the default button hover accent gradient end
                    Friend Shared ReadOnly HoverAccentRing As SKColor = Color.Buttons.Type.[Default].HoverAccentRing ' pass-through to the default button accent hover ring

                    Friend Shared ReadOnly SelectedFill As SKColor = Color.Buttons.Type.[Default].SelectedFill ' pass-through to the default button selected fill
                    Friend Shared ReadOnly SelectedRing As SKColor = Color.Buttons.Type.[Default].SelectedRing ' pass-through to the default button selected ring

                    Friend Shared ReadOnly DisabledWash As SKColor = Color.Buttons.Type.[Default].DisabledWash ' pass-through to the default button disabled wash
                    Friend Shared ReadOnly DangerFill As SKColor = Color.Buttons.Type.[Default].DangerFill ' pass-through to the default button resting destructive tint
                    Friend Shared ReadOnly DangerRing As SKColor = Color.Buttons.Type.[Default].DangerRing ' pass-through to the default button destructive ring color
                    ''' <summary>
                    ''' Unlike its neighbours, this reads the button danger values, which use the
                    ''' lower button alphas, not the Interaction danger alphas.
                    ''' </summary>
                    Friend Shared ReadOnly DangerHoverTint As SKColor = Color.Buttons.Type.[Default].DangerHoverTint ' pass-through to the destructive hover tint
                    Friend Shared ReadOnly DangerHoverRing As SKColor = Color.Buttons.Type.[Default].DangerHoverRing ' pass-through to the destructive hover ring
                    Friend Shared ReadOnly DangerPressedTint As SKColor = Color.Buttons.Type.[Default].DangerPressedTint ' pass-through to the destructive pressed tint
                    Friend Shared ReadOnly DangerPressedRing As SKColor = Color.Buttons.Type.[Default].DangerPressedRing ' pass-through to the destructive pressed ring
                    Friend Shared ReadOnly TextNormal As SKColor = Color.Buttons.Type.[Default].TextNormal ' pass-through to the default button normal label color
                    Friend Shared ReadOnly TextDisabled As SKColor = Color.Buttons.Type.[Default].TextDisabled ' pass-through to the default button disabled label color

                End Class

            End Class

        End Class

        Friend NotInheritable Class TopBar

            Private Sub New()
            End Sub

            Friend NotInheritable Class Type

                Private Sub New()
                End Sub

                Friend NotInheritable Class [Default]

                    Private Sub New()
                    End Sub

                    Friend Shared ReadOnly BarBase As SKColor = SKColor.Parse("#EAF0F8") ' tonal base of the title-bar panel
                    Friend Shared ReadOnly BarTopLift As SKColor = SKColor.Parse("#F7FAFF") ' subtle lift color for the top gradient stop
                    Friend Shared ReadOnly BarBottomShade As SKColor = SKColor.Parse("#DCE4F2") ' bottom depth color of the bar
                    Friend Shared ReadOnly BarSheen As SKColor = SKColor.Parse("#FFFFFF") ' translucent diagonal sheen color in the title band
                    Friend Shared ReadOnly BottomSeparator As SKColor = SKColor.Parse("#C8D2E4") ' one-pixel separator line color where the title band meets the controls band

                    Friend Shared ReadOnly OuterHairlineBase As SKColor = New SKColor(16, 20, 28, 150) ' base outer hairline edge (~59 % opacity ink)
                    Friend Shared ReadOnly InnerHighlightBase As SKColor = SKColor.Parse("#FFFFFF") ' base inner top highlight color near the top inner edge
                    Friend Shared ReadOnly InnerShadeBase As SKColor = New SKColor(16, 20, 28, 125) ' base inner shade color near the bottom inner edge
                    Friend Shared ReadOnly ShadowBase As SKColor = Color.Core.ShadowBase ' near-black shadow source color behind the bar
                    Friend Shared ReadOnly TitleText As SKColor = New SKColor(28, 34, 48) ' deep navy-black title text color
                    Friend Shared ReadOnly MinBaseWash As SKColor = SKColor.Parse("#C9D6EE") ' resting sky-gray wash for the minimize button
                    Friend Shared ReadOnly MinHoverWash As SKColor = SKColor.Parse("#B9C9E7") ' hover gray-blue wash for the minimize button
                    Friend Shared ReadOnly MinIcon As SKColor = SKColor.Parse("#1F2A3C") ' dark navy glyph color for the minimize icon
                    Friend Shared ReadOnly CloseBaseWash As SKColor = SKColor.Parse("#F0C7CC") ' resting soft rose wash for the close button
                    Friend Shared ReadOnly CloseHoverWash As SKColor = SKColor.Parse("#E7B1B8") ' hover rose wash for the close button
                    Friend Shared ReadOnly CloseIcon As SKColor = SKColor.Parse("#1F2A3C") ' dark navy glyph color for the close icon

                End Class

            End Class

        End Class

    End Class

End Namespace
