' Declares read-only theme contracts for the top bar and many controls, plus two small enums.
' IThemeFoundationFactory.BuildFoundation produces an IThemeFoundation holding brand, neutral,
' semantic, text, interaction, surface and background values. IThemeFamilyFactory.BuildFamilies
' then takes that foundation and returns IThemeFamilies, so a foundation must exist before any
' families are built. IThemeFamilies gathers one theme per control kind. Those themes expose
' either SKColor values directly or grouped sub-theme objects.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports JalriRex.TopBar.Theming

Namespace JalriRex.TopBar.Theming
    ''' <summary>
    ''' Every member is a single SKColor with no setter, so an implementation fixes the palette and
    ''' callers can only read it; the comments below group the colors by the part of the bar they
    ''' belong to.
    ''' </summary>
    Public Interface ITopBarTheme

        ' Bar surface
        ReadOnly Property BarBase As SKColor
        ''' <summary>
        ''' Three separate colors sit on top of BarBase, so an implementation must supply each one
        ''' even when it wants no visible effect.
        ''' </summary>
        ReadOnly Property BarTopLift As SKColor
        ReadOnly Property BarBottomShade As SKColor
        ReadOnly Property BarSheen As SKColor

        ' Borders / edge treatment
        ReadOnly Property OuterHairlineBase As SKColor
        ReadOnly Property InnerHighlightBase As SKColor
        ReadOnly Property InnerShadeBase As SKColor

        ' Separator
        ReadOnly Property BottomSeparator As SKColor

        ' Shadow base color
        ReadOnly Property ShadowBase As SKColor

        ' Overlay foreground (window buttons / text / etc.)
        ReadOnly Property TitleText As SKColor

        ''' <summary>
        ''' A separate member from both ShadowBase and InnerShadeBase, and it sits outside the
        ''' groups above, so implementers must supply it on its own.
        ''' </summary>
        ReadOnly Property InnerShadowBase As SKColor

    End Interface

End Namespace

Namespace JalriRex.Theming
    ''' <summary>
    ''' Returns concrete sub-theme types rather than interfaces, so an implementation hands back
    ''' those exact classes.
    ''' </summary>
    Public Interface ISegmentedControlTheme
        ReadOnly Property Track As SegmentedControlTrackTheme
        ReadOnly Property Indicator As SegmentedControlIndicatorTheme
        ReadOnly Property Text As SegmentedControlTextTheme
    End Interface

End Namespace
Namespace JalriRex.Theming
    ''' <summary>
    ''' Four grouped sub-themes; like the other family interfaces, it exposes values only and has no
    ''' setters.
    ''' </summary>
    Public Interface ISelectorItemTheme
        ReadOnly Property Title As SelectorItemTitleTheme
        ReadOnly Property Core As SelectorItemCoreTheme
        ReadOnly Property Chip As SelectorItemChipTheme
        ReadOnly Property Badge As SelectorItemBadgeTheme
    End Interface

End Namespace
Namespace JalriRex.Theming
    ''' <summary>
    ''' Seven colors in two groups: four graded text levels, then three colors for inverse and
    ''' on-brand text.
    ''' </summary>
    Public Interface ITextColorTheme
        ReadOnly Property PrimaryText As SKColor
        ReadOnly Property SecondaryText As SKColor
        ReadOnly Property MutedText As SKColor
        ReadOnly Property DisabledText As SKColor

        ReadOnly Property InverseText As SKColor
        ReadOnly Property OnBrandPrimaryText As SKColor
        ReadOnly Property OnBrandPrimaryStrongText As SKColor

    End Interface

End Namespace
Namespace JalriRex.Theming
    ''' <summary>
    ''' The per-control aggregate that BuildFamilies returns; a consumer reads one family from it to
    ''' style one control kind.
    ''' </summary>
    Public Interface IThemeFamilies
        ReadOnly Property SelectorItem As ISelectorItemTheme
        ReadOnly Property SegmentedControl As ISegmentedControlTheme
        ReadOnly Property List As IListTheme

        ReadOnly Property Input As IInputTheme
        ReadOnly Property Tile As ITileTheme

        ReadOnly Property Buttons As IButtonTheme
        ReadOnly Property Cards As ICardsTheme

        ' Navigation
        ReadOnly Property Menu As IMenuTheme

        ''' <summary>
        ''' These two types live outside JalriRex.Theming, ITopBarTheme in JalriRex.TopBar.Theming
        ''' above, so they are written with full namespace qualification.
        ''' </summary>
        ReadOnly Property Scroll As JalriRex.Scroll.Theming.IScrollTheme
        ReadOnly Property TopBar As JalriRex.TopBar.Theming.ITopBarTheme

        ReadOnly Property Progress As IProgressTheme
        ReadOnly Property Toast As IToastTheme
        ReadOnly Property Tooltip As ITooltipTheme

        ReadOnly Property CheckBox As ICheckBoxTheme
        ReadOnly Property RadioButton As IRadioButtonTheme
        ReadOnly Property ToggleSwitch As IToggleSwitchTheme
        ReadOnly Property ColorPicker As IColorPickerTheme

        ReadOnly Property PreviewCard As IPreviewCardTheme

        ReadOnly Property Tabs As ITabTheme

        ReadOnly Property PanelShell As IPanelShellTheme

        ReadOnly Property FrameSurface As IFrameSurfaceTheme

        ReadOnly Property GroupBox As IGroupBoxTheme

    End Interface

End Namespace
Namespace JalriRex.Theming
    ''' <summary>
    ''' Version is an Integer next to the string Id and DisplayName, so ordering two versions is a
    ''' plain numeric comparison.
    ''' </summary>
    Public Interface IThemeIdentity
        ReadOnly Property Id As String
        ReadOnly Property DisplayName As String
        ReadOnly Property Version As Integer
    End Interface


    ''' <summary>
    ''' Friend, so only this assembly builds families; the foundation argument must already come
    ''' from IThemeFoundationFactory.
    ''' </summary>
    Friend Interface IThemeFamilyFactory
        Function BuildFamilies(foundation As IThemeFoundation) As IThemeFamilies
    End Interface

    ''' <summary>
    ''' Takes no arguments, so whatever a foundation needs has to come from the implementing type
    ''' itself.
    ''' </summary>
    Friend Interface IThemeFoundationFactory
        Function BuildFoundation() As IThemeFoundation
    End Interface

End Namespace
Namespace JalriRex.Theming
    Public Interface IThemeFoundation
        ReadOnly Property Brand As IBrandTheme
        ReadOnly Property Neutrals As INeutralTheme
        ReadOnly Property Semantics As ISemanticTheme
        ReadOnly Property TextColors As ITextColorTheme

        ReadOnly Property Interaction As IInteractionTheme

        ''' <summary>
        ''' These share IInteractionTheme with Interaction, so any of the three can be passed
        ''' wherever an interaction theme is expected.
        ''' </summary>
        ReadOnly Property TalNeutralInteraction As IInteractionTheme
        ReadOnly Property TalPrimaryInteraction As IInteractionTheme

        ReadOnly Property Surface As IAcrylicSurfaceTheme
        ' DRAVOLIO-specific surface policies
        ReadOnly Property TalNeutralSurface As ButtonSurfaceTheme
        ''' <summary>
        ''' The Tal and Dravolio policies all use ButtonSurfaceTheme, matching the two members of
        ''' RenleVelButtonRecipeKind.
        ''' </summary>
        ReadOnly Property TalPrimarySurface As ButtonSurfaceTheme
        ReadOnly Property DravolioNeutralSurface As ButtonSurfaceTheme
        ReadOnly Property DravolioPrimarySurface As ButtonSurfaceTheme
        ReadOnly Property DravolioSubtleSurface As ButtonSurfaceTheme

        ReadOnly Property Background As IBackgroundTheme
    End Interface

End Namespace
Namespace JalriRex.Theming

    ''' <summary>
    ''' The only member is set explicitly to 1, so the default value 0 of an unset field matches no
    ''' named member.
    ''' </summary>
    Friend Enum ToastPanelRecipe

        AcrylicBase = 1

    End Enum
End Namespace
Namespace JalriRex.Theming
    ''' <summary>
    ''' Nine flat SKColor values, with no sub-theme objects.
    ''' </summary>
    Public Interface ISemanticTheme
        ReadOnly Property Success As SKColor
        ReadOnly Property Warning As SKColor
        ReadOnly Property Danger As SKColor
        ReadOnly Property Info As SKColor
        ReadOnly Property Muted As SKColor
        ReadOnly Property Disabled As SKColor
        ReadOnly Property FocusStrong As SKColor
        ReadOnly Property SelectionSoft As SKColor
        ReadOnly Property NavigationAccent As SKColor

    End Interface

End Namespace
Namespace JalriRex.Theming
    ''' <summary>
    ''' Friend, with just a normal and a disabled label color.
    ''' </summary>
    Friend Interface ISelectionLabelTheme
        ReadOnly Property NormalText As SKColor
        ReadOnly Property DisabledText As SKColor
    End Interface

End Namespace
Namespace JalriRex.Theming
    ''' <summary>
    ''' Text and Tones are concrete sub-theme classes.
    ''' </summary>
    Public Interface IToastTheme
        ReadOnly Property Text As ToastTextTheme
        ReadOnly Property Tones As ToastTonesTheme
    End Interface

End Namespace
Namespace JalriRex.Theming
    ''' <summary>
    ''' Track, thumb and text sub-themes, each read-only.
    ''' </summary>
    Public Interface IToggleSwitchTheme
        ReadOnly Property Track As ToggleSwitchTrackTheme
        ReadOnly Property Thumb As ToggleSwitchThumbTheme
        ReadOnly Property Text As ToggleSwitchTextTheme
    End Interface

End Namespace
Namespace JalriRex.Theming
    ''' <summary>
    ''' Surface, text and icon sub-themes.
    ''' </summary>
    Public Interface ITileTheme
        ReadOnly Property Surface As TileSurfaceTheme
        ReadOnly Property Text As TileTextTheme
        ReadOnly Property Icon As TileIconTheme
    End Interface

End Namespace
Namespace JalriRex.Theming
    ''' <summary>
    ''' Only two sub-themes, surface and text.
    ''' </summary>
    Public Interface ITooltipTheme

        ReadOnly Property Surface As TooltipSurfaceTheme
        ReadOnly Property Text As TooltipTextTheme

    End Interface

End Namespace
Namespace JalriRex.Theming
    ''' <summary>
    ''' Dravolio is 0, so an unset field of this type reads as Dravolio.
    ''' </summary>
    Friend Enum RenleVelButtonRecipeKind
        Dravolio
        ''' <summary>
        ''' Takes the implicit value 1, so only an explicit assignment selects Tal.
        ''' </summary>
        Tal
    End Enum

End Namespace
