' Holds an immutable snapshot of the DPI scale, typography and active app theme, plus a theme
' stamp, and exposes typed sub-theme views derived from that theme. The constructor rejects a null
' typography or theme and normalizes the DPI scale through PixelSnap, so consumers read the
' normalized value. Each sub-theme property resolves its value on every access by passing the
' stored theme to DRAVOLIOAppThemeContracts. Brand, neutral, semantic, text color, interaction,
' surface and background values come from Foundation, and the control-specific ones come from
' Families; nothing is cached here. In this document, ThemeHost creates these snapshots.
Imports ZenleNor.Values

Namespace ZenleNor.Theming

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Public NotInheritable Class JalriRexContext

        Private Const DPI_MIN As Single = 1.0F

        Private ReadOnly _dpi As Single
        Private ReadOnly _typography As DRAVOLIOTypography
        Private ReadOnly _theme As IMASAppTheme
        Private ReadOnly _themeStamp As Integer

        ''' <summary>
        ''' Instances are built inside the assembly; in this document, ThemeHost.Rebuild creates
        ''' them and passes a typography built for the same normalized DPI. The dpiScale is
        ''' normalized here again, so a caller passing a raw value still gets a normalized Dpi.
        ''' </summary>
        Friend Sub New(dpiScale As Single,
                       typography As DRAVOLIOTypography,
                       theme As IMASAppTheme,
                       themeStamp As Integer)

            If typography Is Nothing Then Throw New ArgumentNullException(NameOf(typography))
            If theme Is Nothing Then Throw New ArgumentNullException(NameOf(theme))

            _dpi = NormalizeDpi(dpiScale)
            _typography = typography
            _theme = theme
            ' The stamp is stored as given. ThemeHost advances it only when the theme reference
            ' changes, so two snapshots that differ only in DPI share a stamp.
            _themeStamp = themeStamp
        End Sub

        Public ReadOnly Property Dpi As Single
            Get
                Return _dpi
            End Get
        End Property

        Public ReadOnly Property Typography As DRAVOLIOTypography
            Get
                Return _typography
            End Get
        End Property

        Public ReadOnly Property Theme As IMASAppTheme
            Get
                Return _theme
            End Get
        End Property

        ''' <summary>
        ''' Compare stamps between snapshots to tell a theme switch from a DPI-only rebuild.
        ''' </summary>
        Friend ReadOnly Property ThemeStamp As Integer
            Get
                Return _themeStamp
            End Get
        End Property

        ''' <summary>
        ''' Each Families-based property repeats the contract lookup on every read, so code that
        ''' reads it many times in one pass can hold the result in a local.
        ''' </summary>
        Friend ReadOnly Property ColorPickerTheme As IMASColorPickerTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).ColorPicker
            End Get
        End Property

        Friend ReadOnly Property PanelShellTheme As IMASPanelShellTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).PanelShell
            End Get
        End Property

        ''' <summary>
        ''' Foundation-based properties read the shared base layers, while control families come
        ''' from Families; both lookups are keyed by the same stored theme instance.
        ''' </summary>
        Friend ReadOnly Property BrandTheme As IMASBrandTheme
            Get
                Return DRAVOLIOAppThemeContracts.Foundation(_theme).Brand
            End Get
        End Property

        Friend ReadOnly Property NeutralTheme As IMASNeutralTheme
            Get
                Return DRAVOLIOAppThemeContracts.Foundation(_theme).Neutrals
            End Get
        End Property

        Friend ReadOnly Property SemanticTheme As IMASSemanticTheme
            Get
                Return DRAVOLIOAppThemeContracts.Foundation(_theme).Semantics
            End Get
        End Property

        Friend ReadOnly Property TextColorTheme As IMASTextColorTheme
            Get
                Return DRAVOLIOAppThemeContracts.Foundation(_theme).TextColors
            End Get
        End Property

        Friend ReadOnly Property InteractionTheme As IMelneZaTheme
            Get
                Return DRAVOLIOAppThemeContracts.Foundation(_theme).Interaction
            End Get
        End Property

        Friend ReadOnly Property SurfaceTheme As IMASFoundationSurfaceTheme
            Get
                Return DRAVOLIOAppThemeContracts.Foundation(_theme).Surface
            End Get
        End Property

        Friend ReadOnly Property BackgroundTheme As IMASBackgroundTheme
            Get
                Return DRAVOLIOAppThemeContracts.Foundation(_theme).Background
            End Get
        End Property

        Friend ReadOnly Property ProgressTheme As IMASProgressTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Progress
            End Get
        End Property

        Friend ReadOnly Property SelectorItemTheme As IMASSelectorItemTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).SelectorItem
            End Get
        End Property

        Friend ReadOnly Property ListTheme As IMASListTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).List
            End Get
        End Property

        Friend ReadOnly Property InputTheme As IMASInputTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Input
            End Get
        End Property

        Friend ReadOnly Property TileTheme As IMASTileTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Tile
            End Get
        End Property

        Friend ReadOnly Property ButtonTheme As IMASButtonTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Buttons
            End Get
        End Property

        Friend ReadOnly Property CardsTheme As IMASCardsTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Cards
            End Get
        End Property

        Friend ReadOnly Property MediaTheme As IMASMediaTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Media
            End Get
        End Property

        Friend ReadOnly Property MenuTheme As IMASMenuTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Menu
            End Get
        End Property

        ''' <summary>
        ''' The Scroll and TopBar theme interfaces live in their own Theming namespaces, hence the
        ''' qualified type names.
        ''' </summary>
        Friend ReadOnly Property ScrollTheme As Scroll.Theming.IMASScrollTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Scroll
            End Get
        End Property

        Friend ReadOnly Property TopBarTheme As TopBar.Theming.IMASTopBarTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).TopBar
            End Get
        End Property

        Friend ReadOnly Property ToastTheme As IMASToastTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Toast
            End Get
        End Property

        Friend ReadOnly Property TooltipTheme As IMASTooltipTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Tooltip
            End Get
        End Property

        Friend ReadOnly Property CheckBoxTheme As IMASCheckBoxTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).CheckBox
            End Get
        End Property

        Friend ReadOnly Property RadioButtonTheme As IMASRadioButtonTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).RadioButton
            End Get
        End Property

        Friend ReadOnly Property ToggleSwitchTheme As IMASToggleSwitchTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).ToggleSwitch
            End Get
        End Property

        Friend ReadOnly Property TabTheme As IMASTabTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Tabs
            End Get
        End Property

        Friend ReadOnly Property GroupBoxTheme As IMASGroupBoxTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).GroupBox
            End Get
        End Property

        ''' <summary>
        ''' ThemeHost already passes a normalized value, so the normalization is applied a second
        ''' time here.
        ''' </summary>
        Private Shared Function NormalizeDpi(dpiScale As Single) As Single
            Return ZenleNor.General.PixelSnap.NormalizeDpiScale(dpiScale)
        End Function

    End Class

End Namespace
