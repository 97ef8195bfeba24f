' Builds the panel shell theme from a recipe in two steps. PanelShellThemeRecipe gathers eight
' color and strength groups through its constructor. PanelShellTheme then copies each group out of
' the recipe and serves them through the IMASPanelShellTheme properties. Every group is a
' structure, so the theme holds its own copies and keeps no reference to the recipe, which can be
' dropped or reused once the theme exists. Neither class changes after construction, because both
' set their fields only in their constructors and expose them through getters alone.
Imports SkiaSharp

Namespace ZenleNor.Theming

    ''' <summary>
    ''' Instances never change after construction, so one instance can be read by several consumers
    ''' without copying the theme itself.
    ''' </summary>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class PanelShellTheme
        Implements IMASPanelShellTheme

        Friend Sub New(recipe As PanelShellThemeRecipe)

            ' Only a Nothing recipe is rejected. The groups are structures and cannot be Nothing,
            ' but their contents are not validated. In particular, the Chrome strengths are not
            ' limited to 1 through 6 the way DRAVOLIOSurfaceChromeTheme limits its own.
            If recipe Is Nothing Then
                Throw New ArgumentNullException(NameOf(recipe))
            End If
            ' Each assignment copies a structure value, so the eight fields hold snapshots of the
            ' recipe's groups rather than links to them.
            Me._surface = recipe.Surface
            Me._header = recipe.Header
            Me._text = recipe.Text
            Me._chrome = recipe.Chrome
            Me._border = recipe.Border
            Me._shadow = recipe.Shadow
            Me._divider = recipe.Divider
            Me._effects = recipe.Effects
        End Sub

        ''' <summary>
        ''' Declared ReadOnly, so only the constructor above can set these fields.
        ''' </summary>
        Private ReadOnly _surface As DRAVOLIOPanelShellSurfaceTheme
        Private ReadOnly _header As DRAVOLIOPanelShellHeaderTheme
        Private ReadOnly _text As DRAVOLIOPanelShellTextTheme
        Private ReadOnly _chrome As DRAVOLIOPanelShellChromeTheme
        Private ReadOnly _border As DRAVOLIOPanelShellBorderTheme
        Private ReadOnly _shadow As DRAVOLIOPanelShellShadowTheme
        Private ReadOnly _divider As DRAVOLIOPanelShellDividerTheme
        Private ReadOnly _effects As DRAVOLIOPanelShellEffectsTheme

        ''' <summary>
        ''' Like the other seven properties, returns a copy of the stored group, since every group
        ''' type is a structure.
        ''' </summary>
        Public ReadOnly Property Surface As DRAVOLIOPanelShellSurfaceTheme Implements IMASPanelShellTheme.Surface
            Get
                Return Me._surface
            End Get
        End Property

        Public ReadOnly Property Header As DRAVOLIOPanelShellHeaderTheme Implements IMASPanelShellTheme.Header
            Get
                Return Me._header
            End Get
        End Property

        Public ReadOnly Property Text As DRAVOLIOPanelShellTextTheme Implements IMASPanelShellTheme.Text
            Get
                Return Me._text
            End Get
        End Property

        Public ReadOnly Property Chrome As DRAVOLIOPanelShellChromeTheme Implements IMASPanelShellTheme.Chrome
            Get
                Return Me._chrome
            End Get
        End Property

        Public ReadOnly Property Border As DRAVOLIOPanelShellBorderTheme Implements IMASPanelShellTheme.Border
            Get
                Return Me._border
            End Get
        End Property

        Public ReadOnly Property Shadow As DRAVOLIOPanelShellShadowTheme Implements IMASPanelShellTheme.Shadow
            Get
                Return Me._shadow
            End Get
        End Property

        Public ReadOnly Property Divider As DRAVOLIOPanelShellDividerTheme Implements IMASPanelShellTheme.Divider
            Get
                Return Me._divider
            End Get
        End Property

        Public ReadOnly Property Effects As DRAVOLIOPanelShellEffectsTheme Implements IMASPanelShellTheme.Effects
            Get
                Return Me._effects
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Holds the eight groups only until a PanelShellTheme is built from it. It does no checking of
    ''' its own and leaves the Nothing check on the recipe itself to the PanelShellTheme
    ''' constructor.
    ''' </summary>
    Friend NotInheritable Class PanelShellThemeRecipe

        ''' <summary>
        ''' Arguments are positional in the order surface, header, text, chrome, border, shadow,
        ''' divider, effects. Each parameter has its own distinct structure type, so passing two of
        ''' them in swapped positions would not compile.
        ''' </summary>
        Friend Sub New(surface As DRAVOLIOPanelShellSurfaceTheme, header As DRAVOLIOPanelShellHeaderTheme, text As DRAVOLIOPanelShellTextTheme,
                       chrome As DRAVOLIOPanelShellChromeTheme, border As DRAVOLIOPanelShellBorderTheme, shadow As DRAVOLIOPanelShellShadowTheme,
                        divider As DRAVOLIOPanelShellDividerTheme, effects As DRAVOLIOPanelShellEffectsTheme)
            Me._surface = surface
            Me._header = header
            Me._text = text
            Me._chrome = chrome
            Me._border = border
            Me._shadow = shadow
            Me._divider = divider
            Me._effects = effects
        End Sub
        Private ReadOnly _surface As DRAVOLIOPanelShellSurfaceTheme
        Private ReadOnly _header As DRAVOLIOPanelShellHeaderTheme
        Private ReadOnly _text As DRAVOLIOPanelShellTextTheme
        Private ReadOnly _chrome As DRAVOLIOPanelShellChromeTheme
        Private ReadOnly _border As DRAVOLIOPanelShellBorderTheme
        Private ReadOnly _shadow As DRAVOLIOPanelShellShadowTheme
        Private ReadOnly _divider As DRAVOLIOPanelShellDividerTheme
        Private ReadOnly _effects As DRAVOLIOPanelShellEffectsTheme
        ''' <summary>
        ''' PanelShellTheme's constructor reads each of these eight properties once. They are
        ''' Friend, so only code in the same assembly sees the recipe's contents.
        ''' </summary>
        Friend ReadOnly Property Surface As DRAVOLIOPanelShellSurfaceTheme
            Get
                Return Me._surface
            End Get
        End Property
        Friend ReadOnly Property Header As DRAVOLIOPanelShellHeaderTheme
            Get
                Return Me._header
            End Get
        End Property
        Friend ReadOnly Property Text As DRAVOLIOPanelShellTextTheme
            Get
                Return Me._text
            End Get
        End Property
        Friend ReadOnly Property Chrome As DRAVOLIOPanelShellChromeTheme
            Get
                Return Me._chrome
            End Get
        End Property
        Friend ReadOnly Property Border As DRAVOLIOPanelShellBorderTheme
            Get
                Return Me._border
            End Get
        End Property
        Friend ReadOnly Property Shadow As DRAVOLIOPanelShellShadowTheme
            Get
                Return Me._shadow
            End Get
        End Property
        Friend ReadOnly Property Divider As DRAVOLIOPanelShellDividerTheme
            Get
                Return Me._divider
            End Get
        End Property
        Friend ReadOnly Property Effects As DRAVOLIOPanelShellEffectsTheme
            Get
                Return Me._effects
            End Get
        End Property
    End Class

End Namespace
