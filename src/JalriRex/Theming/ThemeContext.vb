' Bundles a normalized DPI scale, typography, the active theme and an integer stamp into an
' immutable object that drawing code receives. The constructor rejects a null typography or theme
' and passes the DPI through PixelSnap normalization; nothing changes after that. The remaining
' properties are shortcuts that read the matching sub-theme from the stored theme on each access,
' so they reflect what that theme object returns at call time rather than a snapshot.
Imports JalriRex.Values

Namespace JalriRex.Theming

Public NotInheritable Class ThemeContext

  Private Const DPI_MIN As Single = 1.0F

  Private ReadOnly _dpi As Single
  Private ReadOnly _typography As Typography
  Private ReadOnly _theme As IAppTheme
  ''' <summary>
  ''' Kept exactly as passed; nothing in this class reads it except the ThemeStamp property.
  ''' </summary>
  Private ReadOnly _themeStamp As Integer


  ''' <summary>
  ''' themeStamp accepts any integer, including zero or negative values; only typography and theme
  ''' are checked.
  ''' </summary>
  Public Sub New(dpiScale As Single, typography As Typography, theme As IAppTheme, themeStamp As Integer)
    If typography Is Nothing Then Throw New ArgumentNullException(NameOf(typography))
    If theme Is Nothing Then Throw New ArgumentNullException(NameOf(theme))

    ' Normalization is delegated entirely to PixelSnap.NormalizeDpiScale, so Dpi holds that
    ' function's result rather than the raw dpiScale argument.
    _dpi = NormalizeDpi(dpiScale)
    _typography = typography
    _theme = theme
    _themeStamp = themeStamp
  End Sub

  Private Shared Function NormalizeDpi(dpiScale As Single) As Single
    Return General.PixelSnap.NormalizeDpiScale(dpiScale)
  End Function

  Public ReadOnly Property Dpi As Single
    Get
      Return _dpi
    End Get
  End Property

  Public ReadOnly Property Typography As Typography
    Get
      Return _typography
    End Get
  End Property

  Public ReadOnly Property Theme As IAppTheme
    Get
      Return _theme
    End Get
  End Property

  Public ReadOnly Property ThemeStamp As Integer
    Get
      Return _themeStamp
    End Get
  End Property

  ' Convenience shortcuts
  Public ReadOnly Property ColorPickerTheme As IColorPickerTheme
    Get
      ' Not cached: each get reads the theme's member, as every shortcut below does, so a null
      ' sub-theme from the theme reaches the caller unchanged.
      Return _theme.ColorPicker
    End Get
  End Property

  Public ReadOnly Property PanelShellTheme As IPanelShellTheme
    Get
      Return _theme.PanelShell
    End Get
  End Property

  Public ReadOnly Property BrandTheme As IBrandTheme
    Get
      Return _theme.Brand
    End Get
  End Property

  Public ReadOnly Property NeutralTheme As INeutralTheme
    Get
      Return _theme.Neutrals
    End Get
  End Property

  Public ReadOnly Property SemanticTheme As ISemanticTheme
    Get
      Return _theme.Semantics
    End Get
  End Property

  Public ReadOnly Property TextColorTheme As ITextColorTheme
    Get
      Return _theme.TextColors
    End Get
  End Property

  Public ReadOnly Property InteractionTheme As IInteractionTheme
    Get
      Return _theme.Interaction
    End Get
  End Property

  Public ReadOnly Property SurfaceTheme As IAcrylicSurfaceTheme
    Get
      Return _theme.Surface
    End Get
  End Property

  Public ReadOnly Property BackgroundTheme As IBackgroundTheme
    Get
      Return _theme.Background
    End Get
  End Property

  Public ReadOnly Property ProgressTheme As IProgressTheme
    Get
      Return _theme.Progress
    End Get
  End Property

  Public ReadOnly Property SelectorItemTheme As ISelectorItemTheme
    Get
      Return _theme.SelectorItem
    End Get
  End Property

  Public ReadOnly Property ListTheme As IListTheme
    Get
      Return _theme.List
    End Get
  End Property

  Public ReadOnly Property InputTheme As IInputTheme
    Get
      Return _theme.Input
    End Get
  End Property

  Public ReadOnly Property TileTheme As ITileTheme
    Get
      Return _theme.Tile
    End Get
  End Property

  Public ReadOnly Property ButtonTheme As IButtonTheme
    Get
      Return _theme.Buttons
    End Get
  End Property

  Public ReadOnly Property CardsTheme As ICardsTheme
    Get
      Return _theme.Cards
    End Get
  End Property

  Public ReadOnly Property MenuTheme As IMenuTheme
    Get
      Return _theme.Menu
    End Get
  End Property

  ''' <summary>
  ''' Scroll and TopBar sub-themes are typed through relative namespaces, Scroll.Theming and
  ''' TopBar.Theming, which resolve from the enclosing namespace and imports.
  ''' </summary>
  Public ReadOnly Property ScrollTheme As Scroll.Theming.IScrollTheme
    Get
      Return _theme.Scroll
    End Get
  End Property

  Public ReadOnly Property TopBarTheme As TopBar.Theming.ITopBarTheme
    Get
      Return _theme.TopBar
    End Get
  End Property

  Public ReadOnly Property ToastTheme As IToastTheme
    Get
      Return _theme.Toast
    End Get
  End Property

  Public ReadOnly Property TooltipTheme As ITooltipTheme
    Get
      Return _theme.Tooltip
    End Get
  End Property


  Public ReadOnly Property CheckBoxTheme As ICheckBoxTheme
    Get
      Return _theme.CheckBox
    End Get
  End Property

  Public ReadOnly Property RadioButtonTheme As IRadioButtonTheme
    Get
      Return _theme.RadioButton
    End Get
  End Property

  Public ReadOnly Property ToggleSwitchTheme As IToggleSwitchTheme
    Get
      Return _theme.ToggleSwitch
    End Get
  End Property

  ''' <summary>
  ''' Shortcut names differ from theme member names here and elsewhere (Tabs, Buttons, Neutrals,
  ''' Semantics), so search by the theme member when tracing a shortcut.
  ''' </summary>
  Public ReadOnly Property TabTheme As ITabTheme
    Get
      Return _theme.Tabs
    End Get
  End Property

  Public ReadOnly Property PreviewCardTheme As IPreviewCardTheme
    Get
      Return _theme.PreviewCard
    End Get
  End Property

  Public ReadOnly Property GroupBoxTheme As IGroupBoxTheme
    Get
      Return _theme.GroupBox
    End Get
  End Property

End Class

End Namespace
