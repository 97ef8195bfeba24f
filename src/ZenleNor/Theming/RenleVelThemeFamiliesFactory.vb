' Assembles every control family of the RenleVel look from one foundation. Most families follow
' the same pattern: a RenleVel recipe factory reads the foundation, and a concrete theme class
' wraps the recipe. Button and frameSurface come straight from their own factories instead.
' Surface chrome is the one family built from other families rather than from the foundation, so
' construction order matters there. The finished set goes to FamiliesTheme in its constructor's
' order.
Namespace ZenleNor.Theming
    Friend NotInheritable Class RenleVelThemeFamiliesFactory
        Implements IThemeFamilyFactory

        Public Function BuildFamilies(foundation As IJalriRexFoundation) As IJalriRexFamilies Implements IThemeFamilyFactory.BuildFamilies
            ' The foundation is checked up front because every family below reads it, so a missing
            ' foundation is reported here by name before any family is built.
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            ' Unlike the other locals, selector is typed as the concrete SelectorItemTheme rather
            ' than as an interface.
            Dim selector As New SelectorItemTheme(RenleVelSelectorItemThemeRecipeFactory.Create(foundation))
            Dim segmentedControl As IMASSegmentedControlTheme =
                New SegmentedControlTheme(RenleVelSegmentedControlThemeRecipeFactory.Create(foundation))
            Dim list As IMASListTheme =
                New ListTheme(RenleVelListThemeRecipeFactory.Create(foundation))
            Dim input As IMASInputTheme =
                New DRAVOLIOInputTheme(RenleVelInputThemeRecipeFactory.Create(foundation))
            Dim tile As IMASTileTheme =
                New TileTheme(RenleVelTileThemeRecipeFactory.Create(foundation))
            ' Button skips the recipe-plus-wrapper step, because its factory returns the finished
            ' button theme directly.
            Dim button As IMASButtonTheme =
                RenleVelButtonThemeFactory.Create(foundation)
            Dim cards As IMASCardsTheme =
                New CardsTheme(RenleVelCardsThemeRecipeFactory.Create(foundation))
            Dim media As IMASMediaTheme =
                New MediaTheme(RenleVelMediaThemeRecipeFactory.Create(foundation))
            Dim menu As IMASMenuTheme =
                New MenuTheme(RenleVelMenuThemeRecipeFactory.Create(foundation))
            ' The scroll and top bar types live in their own namespaces, so they are fully
            ' qualified here.
            Dim scroll As ZenleNor.Scroll.Theming.IMASScrollTheme =
                New ZenleNor.Scroll.Theming.ScrollTheme(RenleVelScrollThemeRecipeFactory.Create(foundation))
            Dim topBar As ZenleNor.TopBar.Theming.IMASTopBarTheme =
                New ZenleNor.TopBar.Theming.TopBarTheme(RenleVelTopBarThemeRecipeFactory.Create(foundation))
            Dim progress As IMASProgressTheme =
                New ProgressTheme(RenleVelProgressThemeRecipeFactory.Create(foundation))
            Dim toast As IMASToastTheme =
                New ToastTheme(RenleVelToastThemeRecipeFactory.Create(foundation))
            Dim tooltip As IMASTooltipTheme =
                New TooltipTheme(RenleVelTooltipThemeRecipeFactory.Create(foundation))
            Dim checkBox As IMASCheckBoxTheme =
                New CheckBoxTheme(RenleVelCheckBoxThemeRecipeFactory.Create(foundation))
            Dim radioButton As IMASRadioButtonTheme =
                New RadioButtonTheme(RenleVelRadioButtonThemeRecipeFactory.Create(foundation))
            Dim toggleSwitch As IMASToggleSwitchTheme =
                New ToggleSwitchTheme(RenleVelToggleSwitchThemeRecipeFactory.Create(foundation))
            Dim tab As IMASTabTheme =
                New TabTheme(RenleVelTabThemeRecipeFactory.Create(foundation))
            Dim panelShell As IMASPanelShellTheme =
                New PanelShellTheme(RenleVelPanelShellThemeRecipeFactory.Create(foundation))
            Dim frameSurface As IMASFrameSurfaceTheme =
                RenleVelFrameSurfaceThemeFactory.Create(foundation)
            ' Surface chrome is composed from the panelShell and frameSurface just built, not from
            ' the foundation, so it must stay below both; placed above them, it would receive
            ' unassigned locals.
            Dim surfaceChrome As IMASSurfaceChromeTheme =
                RenleVelSurfaceChromeThemeFactory.Create(panelShell, frameSurface)
            Dim colorPicker As IMASColorPickerTheme =
                New ColorPickerTheme(RenleVelColorPickerThemeRecipeFactory.Create(foundation))
            Dim groupBox As IMASGroupBoxTheme =
                New GroupBoxTheme(RenleVelGroupBoxThemeRecipeFactory.Create(foundation))

            ' This list is positional. colorPicker goes before tab, panelShell, frameSurface and
            ' surfaceChrome here even though it is built after them, so edits must follow
            ' FamiliesTheme's parameter order, not the declaration order above.
            Return New FamiliesTheme(selector,
                                     segmentedControl,
                                     list,
                                     input,
                                     tile,
                                     button,
                                     cards,
                                     media,
                                     menu,
                                     scroll,
                                     topBar,
                                     progress,
                                     toast,
                                     tooltip,
                                     checkBox,
                                     radioButton,
                                     toggleSwitch,
                                     colorPicker,
                                     tab,
                                     panelShell,
                                     frameSurface,
                                     surfaceChrome,
                                     groupBox)
        End Function
    End Class
End Namespace
