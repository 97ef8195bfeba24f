' Defines the app's color palette as shared read-only SKColor fields grouped into nested classes
' that can't be instantiated. The upper groups (Core, Accent, Text, Icons, Borders, Interaction)
' hold base values, mostly literals. The surface groups (Background, Surfaces, Cards, Buttons,
' TopBar) expose one set per variant under a Type.Default / Type.Secondary pattern, and many of
' their fields alias the base groups instead of restating literals. Values are fixed when each
' class's shared initializer runs. Reading another nested class initializes that class first, but
' fields inside one class are set in declaration order, so a field may only read fields declared
' above it.
Option Explicit On
Option Strict On

Imports SkiaSharp

Namespace JalriRex.Values
''' <summary>
''' Inside JalriRex.Values an unqualified Color names this class, so any other Color type must be
''' qualified there. All members are shared read-only palettes and nothing is instantiated.
''' </summary>
Friend NotInheritable Class Color
    ''' <summary>
    ''' The private constructor, repeated in every nested class, stops instantiation, so every value
    ''' is reached through shared fields.
    ''' </summary>
    Private Sub New()
    End Sub

#Region " Colors"

    ''' <summary>
    ''' Ink and ShadowBase are built from the same RGB triple, and the three-byte SKColor
    ''' constructor gives both full alpha (255). They are equal today but stay independent fields,
    ''' and the card and top bar sets read ShadowBase, not Ink.
    ''' </summary>
    Friend NotInheritable Class Core
        Public Shared ReadOnly Ink As SKColor = New SKColor(16, 20, 28)
        ''' <summary>
        ''' SKColor.Parse runs when this class's shared initializer does. A literal it cannot parse
        ''' makes it throw there, which surfaces as a TypeInitializationException on first access to
        ''' any field of the class, not at compile time.
        ''' </summary>
        Public Shared ReadOnly Paper As SKColor = SKColor.Parse("#FAFBFD")
        Public Shared ReadOnly Transparent As SKColor = SKColors.Transparent
        Public Shared ReadOnly ShadowBase As SKColor = New SKColor(16, 20, 28)
        ''' <summary>
        ''' Alpha is spelled out as 255, so this is opaque and, apart from the RGB bytes, the same
        ''' as the three-argument form.
        ''' </summary>
        Public Shared ReadOnly TopBarShadowAnchor As SKColor = New SKColor(0, 0, 0, 255)
        Private Sub New()
        End Sub
    End Class
    Friend NotInheritable Class Accent
        ''' <summary>
        ''' Accent2 is the only accent other groups read: Interaction.SelectedFill and SelectedRing
        ''' alias it, and the Buttons sets pass it on.
        ''' </summary>
        Public Shared ReadOnly Accent1 As SKColor = SKColor.Parse("#4C9FF0")
        Public Shared ReadOnly Accent2 As SKColor = SKColor.Parse("#2B74FF")
        Public Shared ReadOnly Accent3 As SKColor = SKColor.Parse("#5B5AF6")
        Private Sub New()
        End Sub
    End Class
    Friend NotInheritable Class Text
        Public Shared ReadOnly Primary As SKColor = New SKColor(36, 42, 54)
        Public Shared ReadOnly Secondary As SKColor = New SKColor(78, 86, 102)
        ''' <summary>
        ''' Alpha 170 of 255 is about 67% opacity, so muted text blends with whatever lies beneath
        ''' it. Buttons expose it as TextDisabled.
        ''' </summary>
        Public Shared ReadOnly Muted As SKColor = New SKColor(112, 120, 136, 170)
        Private Sub New()
        End Sub
    End Class
    Friend NotInheritable Class Icons
        Public Shared ReadOnly Muted As SKColor = New SKColor(92, 102, 118, 170)
        Private Sub New()
        End Sub
    End Class
    Friend NotInheritable Class Borders
        ''' <summary>
        ''' Hairline and TileHairline reuse the ink triple at very low alpha (22/255 ≈ 8.6%, 26/255
        ''' ≈ 10.2%), so they only faintly darken what they are drawn over.
        ''' </summary>
        Public Shared ReadOnly Hairline As SKColor = New SKColor(16, 20, 28, 22)
        Public Shared ReadOnly BorderOuter As SKColor = New SKColor(220, 225, 235, 150)
        ''' <summary>
        ''' The two inner border variants feed the Cards sets: Default cards read
        ''' BorderInner_Default and Secondary cards read BorderInner_Secondary (alpha 80, about
        ''' 31%).
        ''' </summary>
        Public Shared ReadOnly BorderInner_Default As SKColor = New SKColor(170, 190, 245, 50)
        Public Shared ReadOnly BorderInner_Secondary As SKColor = New SKColor(255, 255, 255, 80)
        Public Shared ReadOnly TileHairline As SKColor = New SKColor(16, 20, 28, 26)
        Private Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' WithAlpha replaces the alpha channel rather than scaling it. For example, TileHoverFill ends
    ''' with alpha 170 whatever alpha the parsed literal had.
    ''' </summary>
    Friend NotInheritable Class Interaction
        Public Shared ReadOnly HoverNeutralWash As SKColor = SKColor.Parse("#E7EDF6")
        Public Shared ReadOnly HoverSoftFill As SKColor = SKColor.Parse("#D6E4FF")
        Public Shared ReadOnly HoverSoftRing As SKColor = SKColor.Parse("#9DBAF8")
        Public Shared ReadOnly HoverAccentStart As SKColor = SKColor.Parse("#F1E0FF")
        Public Shared ReadOnly HoverAccentMid As SKColor = SKColor.Parse("#C9CEFF")
        Public Shared ReadOnly HoverAccentEnd As SKColor = SKColor.Parse("#A9E1FF")
        Public Shared ReadOnly HoverAccentRing As SKColor = SKColor.Parse("#9A97FF")
        Public Shared ReadOnly TileHoverFill As SKColor = SKColor.Parse("#D7E6FF").WithAlpha(170)
        Public Shared ReadOnly TileHoverRing As SKColor = SKColor.Parse("#A9C1FF").WithAlpha(90)
        Public Shared ReadOnly FocusRing As SKColor = New SKColor(80, 140, 255, 105)
        Public Shared ReadOnly PressOverlayWash As SKColor = SKColor.Parse("#5A6A80").WithAlpha(70)
        Public Shared ReadOnly DisabledOverlayWash As SKColor = SKColor.Parse("#EEF1F6")
        ''' <summary>
        ''' Referencing Accent forces its initializer to run first, so this copy is never read
        ''' before Accent2 is set. SKColor is a value type, so each alias holds its own copy, taken
        ''' once at initialization.
        ''' </summary>
        Public Shared ReadOnly SelectedFill As SKColor = Accent.Accent2
        Public Shared ReadOnly SelectedRing As SKColor = Accent.Accent2
        Public Shared ReadOnly DangerTint As SKColor = SKColor.Parse("#FF4D5A")
        Public Shared ReadOnly DangerRing As SKColor = SKColor.Parse("#FF7B84")
        ''' <summary>
        ''' These derivatives read DangerTint and DangerRing from this same class. That works only
        ''' because those two are declared above, so moving these lines higher would make them read
        ''' the fields before assignment. Pressed variants use more alpha than hover: 110 vs 70 for
        ''' the fill, 75 vs 55 for the ring.
        ''' </summary>
        Public Shared ReadOnly DangerHoverFill As SKColor = DangerTint.WithAlpha(70)
        Public Shared ReadOnly DangerHoverRing As SKColor = DangerRing.WithAlpha(55)
        Public Shared ReadOnly DangerPressedHoverFill As SKColor = DangerTint.WithAlpha(110)
        Public Shared ReadOnly DangerPressedHoverRing As SKColor = DangerRing.WithAlpha(75)
        Public Shared ReadOnly DangerIconEmphasis As SKColor = DangerTint.WithAlpha(210)
        Private Sub New()
        End Sub
    End Class

#End Region

#Region " Surfaces"

    ''' <summary>
    ''' Inside these scopes the nested classes named Type shadow System.Type. Default is a VB
    ''' keyword, so it must be bracketed where it is declared or used unqualified. After a dot, as
    ''' in Surfaces.Type.Default, no brackets are needed.
    ''' </summary>
    Friend NotInheritable Class Background
        Private Sub New()
        End Sub

        Friend NotInheritable Class Type
            Private Sub New()
            End Sub

            Friend NotInheritable Class [Default]
                ''' <summary>
                ''' ColdBase and ColdMid parse the same literal, and so do ColdDark2 and
                ''' VignetteBase. They are separate fields, so changing one leaves its twin as it
                ''' is.
                ''' </summary>
                Public Shared ReadOnly BaseBg As SKColor = SKColor.Parse("#F1F4F9")
                Public Shared ReadOnly ColdTint As SKColor = SKColor.Parse("#E7F0FF")
                Public Shared ReadOnly ColdBase As SKColor = SKColor.Parse("#D4DCE8")
                Public Shared ReadOnly ColdAccent As SKColor = SKColor.Parse("#BFD0EA")
                Public Shared ReadOnly ColdLight1 As SKColor = SKColor.Parse("#F7F9FD")
                Public Shared ReadOnly ColdLight2 As SKColor = SKColor.Parse("#EEF3FA")
                Public Shared ReadOnly ColdMid As SKColor = SKColor.Parse("#D4DCE8")
                Public Shared ReadOnly ColdDark1 As SKColor = SKColor.Parse("#B9C2D1")
                Public Shared ReadOnly ColdDark2 As SKColor = SKColor.Parse("#A2ACBE")
                Public Shared ReadOnly WashBase As SKColor = SKColor.Parse("#F3F6FB")
                Public Shared ReadOnly VignetteBase As SKColor = SKColor.Parse("#A2ACBE")
                ''' <summary>
                ''' Re-exposes Core.Transparent so a caller can take every background color from one
                ''' variant class.
                ''' </summary>
                Public Shared ReadOnly Transparent As SKColor = Core.Transparent
                Private Sub New()
                End Sub

            End Class

            ''' <summary>
            ''' Secondary differs from Default only in BaseBg. Every other field copies Default's
            ''' value when this class initializes, so edits to Default's cold, wash and vignette
            ''' colors carry over here but BaseBg does not.
            ''' </summary>
            Friend NotInheritable Class Secondary
                Public Shared ReadOnly BaseBg As SKColor = SKColor.Parse("#EAF0F8")
                Public Shared ReadOnly ColdTint As SKColor = [Default].ColdTint
                Public Shared ReadOnly ColdBase As SKColor = [Default].ColdBase
                Public Shared ReadOnly ColdAccent As SKColor = [Default].ColdAccent
                Public Shared ReadOnly ColdLight1 As SKColor = [Default].ColdLight1
                Public Shared ReadOnly ColdLight2 As SKColor = [Default].ColdLight2
                Public Shared ReadOnly ColdMid As SKColor = [Default].ColdMid
                Public Shared ReadOnly ColdDark1 As SKColor = [Default].ColdDark1
                Public Shared ReadOnly ColdDark2 As SKColor = [Default].ColdDark2
                Public Shared ReadOnly WashBase As SKColor = [Default].WashBase
                Public Shared ReadOnly VignetteBase As SKColor = [Default].VignetteBase
                Public Shared ReadOnly Transparent As SKColor = Core.Transparent
                Private Sub New()
                End Sub
            End Class

        End Class

    End Class

    ''' <summary>
    ''' Surface gradient stops per variant. SurfaceTop, SurfaceMid and SurfaceBot are literals in
    ''' both variants, and the matching Cards set reads them.
    ''' </summary>
    Friend NotInheritable Class Surfaces
        Private Sub New()
        End Sub

        Friend NotInheritable Class Type
            Private Sub New()
            End Sub

            Friend NotInheritable Class [Default]
                Public Shared ReadOnly Surface As SKColor = SKColor.Parse("#F8FAFE")
                Public Shared ReadOnly SurfaceTop As SKColor = SKColor.Parse("#FFFFFF")
                Public Shared ReadOnly SurfaceMid As SKColor = SKColor.Parse("#F2F6FD")
                Public Shared ReadOnly SurfaceBot As SKColor = SKColor.Parse("#E7EDF7")
                Private Sub New()
                End Sub
            End Class

            Friend NotInheritable Class Secondary
                Public Shared ReadOnly Surface As SKColor = SKColor.Parse("#F5F7FC")
                Public Shared ReadOnly SurfaceTop As SKColor = SKColor.Parse("#FEFEFF")
                Public Shared ReadOnly SurfaceMid As SKColor = SKColor.Parse("#EDF2FA")
                Public Shared ReadOnly SurfaceBot As SKColor = SKColor.Parse("#E2E8F4")
                Private Sub New()
                End Sub
            End Class

        End Class

    End Class

    ''' <summary>
    ''' Most card values alias Surfaces, Background, Borders and Core. Each reference forces that
    ''' class to initialize first, so the aliases are never read unset.
    ''' </summary>
    Friend NotInheritable Class Cards
        Private Sub New()
        End Sub

        Friend NotInheritable Class Type
            Private Sub New()
            End Sub

            Friend NotInheritable Class [Default]

                ''' <summary>
                ''' Default cards take their three gradient stops from Surfaces Default and borrow
                ''' CardSheen from the Default background's ColdTint. Secondary cards parse their
                ''' own sheen literal. The variants also differ in CardInnerShade alpha (165 vs 175)
                ''' and in which inner border they read.
                ''' </summary>
                Public Shared ReadOnly SurfaceTop As SKColor = Surfaces.Type.Default.SurfaceTop
                Public Shared ReadOnly SurfaceMid As SKColor = Surfaces.Type.Default.SurfaceMid
                Public Shared ReadOnly SurfaceBot As SKColor = Surfaces.Type.Default.SurfaceBot
                Public Shared ReadOnly CardSheen As SKColor = Background.Type.Default.ColdTint
                Public Shared ReadOnly CardInnerShade As SKColor = New SKColor(16, 20, 28, 165)
                Public Shared ReadOnly CardNoiseTint As SKColor = New SKColor(250, 251, 253, 155)
                Public Shared ReadOnly BorderOuter As SKColor = Borders.BorderOuter
                Public Shared ReadOnly BorderInner As SKColor = Borders.BorderInner_Default
                Public Shared ReadOnly ShadowBase As SKColor = Core.ShadowBase
                Private Sub New()
                End Sub
            End Class

            Friend NotInheritable Class Secondary
                Public Shared ReadOnly SurfaceTop As SKColor = Surfaces.Type.Secondary.SurfaceTop
                Public Shared ReadOnly SurfaceMid As SKColor = Surfaces.Type.Secondary.SurfaceMid
                Public Shared ReadOnly SurfaceBot As SKColor = Surfaces.Type.Secondary.SurfaceBot
                Public Shared ReadOnly CardSheen As SKColor = SKColor.Parse("#E9F0FF")
                Public Shared ReadOnly CardInnerShade As SKColor = New SKColor(16, 20, 28, 175)
                Public Shared ReadOnly CardNoiseTint As SKColor = New SKColor(250, 251, 253, 155)
                Public Shared ReadOnly BorderOuter As SKColor = Borders.BorderOuter
                Public Shared ReadOnly BorderInner As SKColor = Borders.BorderInner_Secondary
                Public Shared ReadOnly ShadowBase As SKColor = Core.ShadowBase
                Private Sub New()
                End Sub
            End Class

        End Class

    End Class

    Friend NotInheritable Class Buttons
        Private Sub New()
        End Sub
        Friend NotInheritable Class Type
            Private Sub New()
            End Sub

            ''' <summary>
            ''' Default button colors mostly alias Interaction, but the danger tints and rings are
            ''' rebuilt here with much lower alpha than Interaction's own danger hover values (22 vs
            ''' 70 for the hover tint, 32 vs 110 for the pressed tint). Buttons therefore show
            ''' danger states more faintly than other readers of Interaction.
            ''' </summary>
            Friend NotInheritable Class [Default]
                Public Shared ReadOnly HoverNeutralFill As SKColor = Interaction.HoverNeutralWash
                Public Shared ReadOnly HoverSoftFill As SKColor = Interaction.HoverSoftFill
                Public Shared ReadOnly HoverSoftRing As SKColor = Interaction.HoverSoftRing
                Public Shared ReadOnly HoverAccentStart As SKColor = Interaction.HoverAccentStart
                Public Shared ReadOnly HoverAccentMid As SKColor = Interaction.HoverAccentMid
                Public Shared ReadOnly HoverAccentEnd As SKColor = Interaction.HoverAccentEnd
                Public Shared ReadOnly HoverAccentRing As SKColor = Interaction.HoverAccentRing
                Public Shared ReadOnly SelectedFill As SKColor = Interaction.SelectedFill
                Public Shared ReadOnly SelectedRing As SKColor = Interaction.SelectedRing
                Public Shared ReadOnly DisabledWash As SKColor = Interaction.DisabledOverlayWash
                Public Shared ReadOnly DangerFill As SKColor = Interaction.DangerTint
                Public Shared ReadOnly DangerRing As SKColor = Interaction.DangerRing
                ''' <summary>
                ''' 22/255 is about 8.6% opacity and 32/255 about 12.5%. For both tint and ring the
                ''' pressed alpha stays above the hover alpha (32 &gt; 22, 70 &gt; 46).
                ''' </summary>
                Public Shared ReadOnly DangerHoverTint As SKColor = Interaction.DangerTint.WithAlpha(22)
                Public Shared ReadOnly DangerHoverRing As SKColor = Interaction.DangerRing.WithAlpha(46)
                Public Shared ReadOnly DangerPressedTint As SKColor = Interaction.DangerTint.WithAlpha(32)
                Public Shared ReadOnly DangerPressedRing As SKColor = Interaction.DangerRing.WithAlpha(70)
                ''' <summary>
                ''' Text resolves to the nested Color.Text class here, because nested names take
                ''' precedence inside Color.
                ''' </summary>
                Public Shared ReadOnly TextNormal As SKColor = Text.Primary
                Public Shared ReadOnly TextDisabled As SKColor = Text.Muted
                Private Sub New()
                End Sub

            End Class

            ''' <summary>
            ''' Secondary buttons copy every Default field one for one. Because they are separate
            ''' fields, a value can be overridden here without touching Default.
            ''' </summary>
            Friend NotInheritable Class Secondary
                Public Shared ReadOnly HoverNeutralFill As SKColor = [Default].HoverNeutralFill
                Public Shared ReadOnly HoverSoftFill As SKColor = [Default].HoverSoftFill
                Public Shared ReadOnly HoverSoftRing As SKColor = [Default].HoverSoftRing
                Public Shared ReadOnly HoverAccentStart As SKColor = [Default].HoverAccentStart
                Public Shared ReadOnly HoverAccentMid As SKColor = [Default].HoverAccentMid
                Public Shared ReadOnly HoverAccentEnd As SKColor = [Default].HoverAccentEnd
                Public Shared ReadOnly HoverAccentRing As SKColor = [Default].HoverAccentRing
                Public Shared ReadOnly SelectedFill As SKColor = [Default].SelectedFill
                Public Shared ReadOnly SelectedRing As SKColor = [Default].SelectedRing
                Public Shared ReadOnly DisabledWash As SKColor = [Default].DisabledWash
                Public Shared ReadOnly DangerFill As SKColor = [Default].DangerFill
                Public Shared ReadOnly DangerRing As SKColor = [Default].DangerRing
                Public Shared ReadOnly DangerHoverTint As SKColor = [Default].DangerHoverTint
                Public Shared ReadOnly DangerHoverRing As SKColor = [Default].DangerHoverRing
                Public Shared ReadOnly DangerPressedTint As SKColor = [Default].DangerPressedTint
                Public Shared ReadOnly DangerPressedRing As SKColor = [Default].DangerPressedRing
                Public Shared ReadOnly TextNormal As SKColor = [Default].TextNormal
                Public Shared ReadOnly TextDisabled As SKColor = [Default].TextDisabled
                Private Sub New()
                End Sub
            End Class

        End Class

    End Class

    Friend NotInheritable Class TopBar
        Private Sub New()
        End Sub

        Friend NotInheritable Class Type
            Private Sub New()
            End Sub

            ''' <summary>
            ''' Only ShadowBase comes from Core; every other top bar color is a literal local to
            ''' this class.
            ''' </summary>
            Friend NotInheritable Class [Default]

                ' Body
                Public Shared ReadOnly BarBase As SKColor = SKColor.Parse("#EAF0F8")
                Public Shared ReadOnly BarTopLift As SKColor = SKColor.Parse("#F7FAFF")
                Public Shared ReadOnly BarBottomShade As SKColor = SKColor.Parse("#DCE4F2")
                Public Shared ReadOnly BarSheen As SKColor = SKColor.Parse("#FFFFFF")

                ' Hairline / bordo inferiore
                Public Shared ReadOnly BottomSeparator As SKColor = SKColor.Parse("#C8D2E4")

                ' Neutri 3D
                Public Shared ReadOnly OuterHairlineBase As SKColor = New SKColor(16, 20, 28, 150)
                ''' <summary>
                ''' OuterHairlineBase and InnerShadeBase reuse the ink triple at partial alpha (150
                ''' ≈ 59%, 125 ≈ 49%), while the inner highlight is opaque.
                ''' </summary>
                Public Shared ReadOnly InnerHighlightBase As SKColor = SKColor.Parse("#FFFFFF")
                Public Shared ReadOnly InnerShadeBase As SKColor = New SKColor(16, 20, 28, 125)
                Public Shared ReadOnly ShadowBase As SKColor = Core.ShadowBase

                ' Titolo
                Public Shared ReadOnly TitleText As SKColor = New SKColor(28, 34, 48)

                ' Top-right
                Public Shared ReadOnly MinBaseWash As SKColor = SKColor.Parse("#C9D6EE")
                ''' <summary>
                ''' The minimize and close buttons each have a base wash and a separate hover wash,
                ''' and their two icon colors parse the same literal.
                ''' </summary>
                Public Shared ReadOnly MinHoverWash As SKColor = SKColor.Parse("#B9C9E7")
                Public Shared ReadOnly MinIcon As SKColor = SKColor.Parse("#1F2A3C")

                Public Shared ReadOnly CloseBaseWash As SKColor = SKColor.Parse("#F0C7CC")
                Public Shared ReadOnly CloseHoverWash As SKColor = SKColor.Parse("#E7B1B8")
                Public Shared ReadOnly CloseIcon As SKColor = SKColor.Parse("#1F2A3C")

                Private Sub New()
                End Sub

            End Class

        End Class

    End Class

#End Region

End Class
End Namespace
