' Builds the complete set of per-control themes for the RenleVel look from one shared foundation.
' Every control theme is produced by its own RenleVel recipe factory from the same foundation
' instance, so they all derive from one set of brand, neutral, surface and interaction values. The
' results are bundled into a single FamiliesTheme. The only requirement on the caller is a
' non-null foundation.
Namespace JalriRex.Theming
Friend NotInheritable Class RenleVelThemeFamiliesFactory
    Implements IThemeFamilyFactory

    Public Function BuildFamilies(foundation As IThemeFoundation) As IThemeFamilies Implements IThemeFamilyFactory.BuildFamilies
        ' The null check runs before any recipe factory is called, so a missing foundation fails
        ' here with the parameter name rather than inside one of the many factories.
        If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

        ' Most families follow the same pattern: a recipe factory reads the foundation, and the
        ' recipe is wrapped in its theme class, which CType then widens to the family interface.
        ' This one is left as the concrete SelectorItemTheme.
        Dim selectorItem = New SelectorItemTheme(RenleVelSelectorItemThemeRecipeFactory.Create(foundation))
        Dim segmentedControl = CType(New SegmentedControlTheme(RenleVelSegmentedControlThemeRecipeFactory.Create(foundation)), ISegmentedControlTheme)
        Dim list = CType(New ListTheme(RenleVelListThemeRecipeFactory.Create(foundation)), IListTheme)
        Dim input = CType(New InputTheme(RenleVelInputThemeRecipeFactory.Create(foundation)), IInputTheme)
        Dim tile = CType(New TileTheme(RenleVelTileThemeRecipeFactory.Create(foundation)), ITileTheme)
        ' Button and frame do not follow the recipe pattern. Their factories return the finished
        ' interface directly, so any extra assembly for them happens inside those factories.
        Dim button As IButtonTheme = RenleVelButtonThemeFactory.Create(foundation)
        Dim cards = CType(New CardsTheme(RenleVelCardsThemeRecipeFactory.Create(foundation)), ICardsTheme)
        Dim menu = CType(New MenuTheme(RenleVelMenuThemeRecipeFactory.Create(foundation)), IMenuTheme)
        ' Scroll and TopBar are fully qualified because their theme types live in separate
        ' namespaces, not in JalriRex.Theming.
        Dim scroll = CType(New JalriRex.Scroll.Theming.ScrollTheme(RenleVelScrollThemeRecipeFactory.Create(foundation)), JalriRex.Scroll.Theming.IScrollTheme)
        Dim topBar = CType(New JalriRex.TopBar.Theming.TopBarTheme(RenleVelTopBarThemeRecipeFactory.Create(foundation)), JalriRex.TopBar.Theming.ITopBarTheme)
        Dim progress = CType(New ProgressTheme(RenleVelProgressThemeRecipeFactory.Create(foundation)), IProgressTheme)
        Dim toast = CType(New ToastTheme(RenleVelToastThemeRecipeFactory.Create(foundation)), IToastTheme)
        Dim tooltip = CType(New TooltipTheme(RenleVelTooltipThemeRecipeFactory.Create(foundation)), ITooltipTheme)
        Dim checkBox = CType(New CheckBoxTheme(RenleVelCheckBoxThemeRecipeFactory.Create(foundation)), ICheckBoxTheme)
        Dim radio = CType(New RadioButtonTheme(RenleVelRadioButtonThemeRecipeFactory.Create(foundation)), IRadioButtonTheme)
        Dim toggle = CType(New ToggleSwitchTheme(RenleVelToggleSwitchThemeRecipeFactory.Create(foundation)), IToggleSwitchTheme)
        Dim tab = CType(New TabTheme(RenleVelTabThemeRecipeFactory.Create(foundation)), ITabTheme)
        Dim panel = CType(New PanelShellTheme(RenleVelPanelShellThemeRecipeFactory.Create(foundation)), IPanelShellTheme)
        Dim frame As IFrameSurfaceTheme = RenleVelFrameSurfaceThemeFactory.Create(foundation)
        Dim colorPicker = CType(New ColorPickerTheme(RenleVelColorPickerThemeRecipeFactory.Create(foundation)), IColorPickerTheme)
        Dim previewCard = CType(New PreviewCardTheme(RenleVelPreviewCardThemeRecipeFactory.Create(foundation)), IPreviewCardTheme)
        Dim groupBox = CType(New GroupBoxTheme(RenleVelGroupBoxThemeRecipeFactory.Create(foundation)), IGroupBoxTheme)

        ' The arguments are positional and do not follow the order of the locals above.
        ' colorPicker and previewCard come before tab, panel and frame. Any reordering here must
        ' match the FamiliesTheme constructor's parameter order, or themes of the same interface
        ' type could be silently swapped.
        Return New FamiliesTheme(
            selectorItem,
            segmentedControl,
            list,
            input,
            tile,
            button,
            cards,
            menu,
            scroll,
            topBar,
            progress,
            toast,
            tooltip,
            checkBox,
            radio,
            toggle,
            colorPicker,
            previewCard,
            tab,
            panel,
            frame,
            groupBox)
    End Function
End Class
End Namespace
