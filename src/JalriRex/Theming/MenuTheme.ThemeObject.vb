' Defines the settings a menu is drawn from: one structure for the menu body, one for an item's
' surface and one for item text and icons, plus the MenuTheme that serves them through IMenuTheme.
' Code in the assembly fills a MenuThemeRecipe with the three groups and hands it to the MenuTheme
' constructor, which copies them by value into read-only fields. Many colors come paired with a
' separate Byte alpha, which limits each of those alphas to 0 through 255.
Option Explicit On
Option Strict On

Imports SkiaSharp

Namespace JalriRex.Theming

    ''' <summary>
    ''' Has two construction paths: the full constructor sets every field, while the two-color one
    ''' gives a flat item with both overlays switched off.
    ''' </summary>
    Public Structure MenuItemSurfaceTheme

        Public ReadOnly FillTop As SKColor
        Public ReadOnly FillBottom As SKColor
        Public ReadOnly Border As SKColor
        Public ReadOnly WashColor As SKColor
        ''' <summary>
        ''' This alpha is kept apart from WashColor, which has its own alpha channel as well. The
        ''' Byte type limits it to 0 through 255.
        ''' </summary>
        Public ReadOnly WashAlpha As Byte
        Public ReadOnly InnerGlossColor As SKColor
        Public ReadOnly InnerGlossAlpha As Byte
        ''' <summary>
        ''' These three Single values get no range check and are stored exactly as passed.
        ''' </summary>
        Public ReadOnly InnerGlossFadeT As Single
        Public ReadOnly InnerInsetMul As Single
        Public ReadOnly InnerRadMul As Single

        Public Sub New(
            fillTop As SKColor,
            fillBottom As SKColor,
            border As SKColor,
            washColor As SKColor,
            washAlpha As Byte,
            innerGlossColor As SKColor,
            innerGlossAlpha As Byte,
            innerGlossFadeT As Single,
            innerInsetMul As Single,
            innerRadMul As Single)

            Me.FillTop = fillTop
            Me.FillBottom = fillBottom
            Me.Border = border
            Me.WashColor = washColor
            Me.WashAlpha = washAlpha
            Me.InnerGlossColor = innerGlossColor
            Me.InnerGlossAlpha = innerGlossAlpha
            Me.InnerGlossFadeT = innerGlossFadeT
            Me.InnerInsetMul = innerInsetMul
            Me.InnerRadMul = innerRadMul

        End Sub

        ''' <summary>
        ''' FillTop and FillBottom both receive fill, so the two fill ends match. Wash and gloss get
        ''' transparent colors and zero alphas, so neither layer adds any color.
        ''' </summary>
        Public Sub New(fill As SKColor, border As SKColor)
            Me.FillTop = fill
            Me.FillBottom = fill
            Me.Border = border
            Me.WashColor = SKColors.Transparent
            Me.WashAlpha = 0
            Me.InnerGlossColor = SKColors.Transparent
            Me.InnerGlossAlpha = 0
            ' The three Single settings are not left at zero but fixed here. To choose other
            ' values, use the ten-argument constructor.
            Me.InnerGlossFadeT = 0.28F
            Me.InnerInsetMul = 0.08F
            Me.InnerRadMul = 0.82F
        End Sub

    End Structure

    Public Structure MenuItemTextTheme

        Public ReadOnly Text As SKColor
        Public ReadOnly TextDisabled As SKColor
        Public ReadOnly Icon As SKColor
        Public ReadOnly IconMuted As SKColor

        Public Sub New(
            text As SKColor,
            textDisabled As SKColor,
            icon As SKColor,
            iconMuted As SKColor)

            Me.Text = text
            Me.TextDisabled = textDisabled
            Me.Icon = icon
            Me.IconMuted = iconMuted

        End Sub

    End Structure

    ''' <summary>
    ''' Body colors for the whole menu: a three-stop surface, borders and a separator, a shadow
    ''' base, then color-and-alpha pairs for the veil, center density, side falloff, bottom anchor
    ''' and the inner edges.
    ''' </summary>
    Public Structure MenuSurfaceTheme

        Public ReadOnly SurfaceTop As SKColor
        Public ReadOnly SurfaceMid As SKColor
        Public ReadOnly SurfaceBot As SKColor

        Public ReadOnly BorderOuter As SKColor
        Public ReadOnly BorderInner As SKColor
        Public ReadOnly Separator As SKColor

        Public ReadOnly ShadowBase As SKColor

        ''' <summary>
        ''' Each overlay is a color plus its own Byte alpha, stored side by side. An alpha of 0 is
        ''' accepted like any other value.
        ''' </summary>
        Public ReadOnly TopVeilColor As SKColor
        Public ReadOnly TopVeilAlpha As Byte
        Public ReadOnly CenterDensityColor As SKColor
        Public ReadOnly CenterDensityAlpha As Byte
        Public ReadOnly SideFalloffColor As SKColor
        Public ReadOnly SideFalloffAlpha As Byte
        Public ReadOnly BottomAnchorColor As SKColor
        Public ReadOnly BottomAnchorAlpha As Byte

        ''' <summary>
        ''' The top and bottom edges each have a main line and a soft line, and each line has its
        ''' own color and alpha.
        ''' </summary>
        Public ReadOnly TopInnerEdgeColor As SKColor
        Public ReadOnly TopInnerEdgeAlpha As Byte
        Public ReadOnly TopInnerEdgeSoftColor As SKColor
        Public ReadOnly TopInnerEdgeSoftAlpha As Byte
        Public ReadOnly BottomInnerEdgeColor As SKColor
        Public ReadOnly BottomInnerEdgeAlpha As Byte
        Public ReadOnly BottomInnerEdgeSoftColor As SKColor
        Public ReadOnly BottomInnerEdgeSoftAlpha As Byte

        ''' <summary>
        ''' These positional parameters share few distinct types, so two swapped arguments still
        ''' compile cleanly. Keep the order of the field list above.
        ''' </summary>
        Public Sub New(
        surfaceTop As SKColor,
        surfaceMid As SKColor,
        surfaceBot As SKColor,
        borderOuter As SKColor,
        borderInner As SKColor,
        separator As SKColor,
        shadowBase As SKColor,
        topVeilColor As SKColor,
        topVeilAlpha As Byte,
        centerDensityColor As SKColor,
        centerDensityAlpha As Byte,
        sideFalloffColor As SKColor,
        sideFalloffAlpha As Byte,
        bottomAnchorColor As SKColor,
        bottomAnchorAlpha As Byte,
        topInnerEdgeColor As SKColor,
        topInnerEdgeAlpha As Byte,
        topInnerEdgeSoftColor As SKColor,
        topInnerEdgeSoftAlpha As Byte,
        bottomInnerEdgeColor As SKColor,
        bottomInnerEdgeAlpha As Byte,
        bottomInnerEdgeSoftColor As SKColor,
        bottomInnerEdgeSoftAlpha As Byte)

            Me.SurfaceTop = surfaceTop
            Me.SurfaceMid = surfaceMid
            Me.SurfaceBot = surfaceBot

            Me.BorderOuter = borderOuter
            Me.BorderInner = borderInner
            Me.Separator = separator

            Me.ShadowBase = shadowBase

            Me.TopVeilColor = topVeilColor
            Me.TopVeilAlpha = topVeilAlpha
            Me.CenterDensityColor = centerDensityColor
            Me.CenterDensityAlpha = centerDensityAlpha
            Me.SideFalloffColor = sideFalloffColor
            Me.SideFalloffAlpha = sideFalloffAlpha
            Me.BottomAnchorColor = bottomAnchorColor
            Me.BottomAnchorAlpha = bottomAnchorAlpha

            Me.TopInnerEdgeColor = topInnerEdgeColor
            Me.TopInnerEdgeAlpha = topInnerEdgeAlpha
            Me.TopInnerEdgeSoftColor = topInnerEdgeSoftColor
            Me.TopInnerEdgeSoftAlpha = topInnerEdgeSoftAlpha
            Me.BottomInnerEdgeColor = bottomInnerEdgeColor
            Me.BottomInnerEdgeAlpha = bottomInnerEdgeAlpha
            Me.BottomInnerEdgeSoftColor = bottomInnerEdgeSoftColor
            Me.BottomInnerEdgeSoftAlpha = bottomInnerEdgeSoftAlpha
        End Sub

    End Structure

    ''' <summary>
    ''' Public type with a Friend constructor, so only code in this assembly can create a menu
    ''' theme, while other code reads it through IMenuTheme.
    ''' </summary>
    Public NotInheritable Class MenuTheme
        Implements IMenuTheme

        Private ReadOnly _surface As MenuSurfaceTheme
        Private ReadOnly _itemSurface As MenuItemSurfaceTheme
        Private ReadOnly _itemText As MenuItemTextTheme

        Friend Sub New(recipe As MenuThemeRecipe)
            ' The recipe is the only argument that can be Nothing. Failing here keeps the copies
            ' below from dereferencing a null recipe.
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            ' Structure assignments copy, so the theme owns independent values and keeps no link
            ' to the recipe.
            _surface = recipe.Surface
            _itemSurface = recipe.ItemSurface
            _itemText = recipe.ItemText
        End Sub

        Public ReadOnly Property Surface As MenuSurfaceTheme Implements IMenuTheme.Surface
            Get
                Return _surface
            End Get
        End Property

        Public ReadOnly Property ItemSurface As MenuItemSurfaceTheme Implements IMenuTheme.ItemSurface
            Get
                Return _itemSurface
            End Get
        End Property

        Public ReadOnly Property ItemText As MenuItemTextTheme Implements IMenuTheme.ItemText
            Get
                Return _itemText
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Friend bundle that lets the theme constructor take one argument. Its parameters are
    ''' structures, so Nothing passed for any of them arrives as the default value with every field
    ''' zero.
    ''' </summary>
    Friend NotInheritable Class MenuThemeRecipe

        Private ReadOnly _surface As MenuSurfaceTheme
        Private ReadOnly _itemSurface As MenuItemSurfaceTheme
        Private ReadOnly _itemText As MenuItemTextTheme

        Public Sub New(
    surface As MenuSurfaceTheme,
    itemSurface As MenuItemSurfaceTheme,
    itemText As MenuItemTextTheme)
            _surface = surface
            _itemSurface = itemSurface
            _itemText = itemText
        End Sub

        Public ReadOnly Property Surface As MenuSurfaceTheme
            Get
                Return _surface
            End Get
        End Property

        Public ReadOnly Property ItemSurface As MenuItemSurfaceTheme
            Get
                Return _itemSurface
            End Get
        End Property

        Public ReadOnly Property ItemText As MenuItemTextTheme
            Get
                Return _itemText
            End Get
        End Property

    End Class

End Namespace
