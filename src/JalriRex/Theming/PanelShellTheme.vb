' Groups the colors and default strengths a panel shell is drawn from into eight value-type
' groups: body surface, header, text, chrome strengths, borders, shadow, dividers and overlays.
' Code in the assembly fills a PanelShellThemeRecipe with all eight and passes it to
' PanelShellTheme. That constructor copies each group into a read-only field and exposes it
' through IPanelShellTheme. Every group is a structure whose read-only fields are set only in its
' constructor, so a theme is fixed once built and each copy handed out is independent of the
' others.
Option Explicit On
Option Strict On

Imports SkiaSharp

Namespace JalriRex.Theming

    ''' <summary>
    ''' The constructor assigns each parameter to the field of the same name, in the order declared.
    ''' </summary>
    Public Structure PanelShellBorderTheme
        Public ReadOnly Outer As SKColor
        Public ReadOnly Inner As SKColor
        Public ReadOnly Strong As SKColor
        Public ReadOnly Accent As SKColor
        Public ReadOnly Hairline As SKColor

        Public Sub New(outer As SKColor,
                   inner As SKColor,
                   strong As SKColor,
                   accent As SKColor,
                   hairline As SKColor)
            Me.Outer = outer
            Me.Inner = inner
            Me.Strong = strong
            Me.Accent = accent
            Me.Hairline = hairline

        End Sub

    End Structure

    ''' <summary>
    ''' The only group that holds numbers instead of colors. Both are plain Integers with no range
    ''' check, so zero or negative values are stored as given.
    ''' </summary>
    Public Structure PanelShellChromeTheme
        Public ReadOnly DefaultBorderStrength As Integer
        Public ReadOnly DefaultSurfaceStrength As Integer

        Public Sub New(defaultBorderStrength As Integer, defaultSurfaceStrength As Integer)
            Me.DefaultBorderStrength = defaultBorderStrength
            Me.DefaultSurfaceStrength = defaultSurfaceStrength

        End Sub

    End Structure

    ''' <summary>
    ''' Accent appears here and in the border, divider and overlay groups. Each is a separate field,
    ''' so one can change without touching the others.
    ''' </summary>
    Public Structure PanelShellTextTheme
        Public ReadOnly Title As SKColor
        Public ReadOnly Subtitle As SKColor
        Public ReadOnly Detail As SKColor
        Public ReadOnly Icon As SKColor
        Public ReadOnly Accent As SKColor

        Public Sub New(title As SKColor,
                   subtitle As SKColor,
                   detail As SKColor,
                   icon As SKColor,
                   accent As SKColor)
            Me.Title = title
            Me.Subtitle = subtitle
            Me.Detail = detail
            Me.Icon = icon
            Me.Accent = accent

        End Sub

    End Structure

    ''' <summary>
    ''' The first constructor parameter is baseColor, but it fills the field named Base. The other
    ''' three names match their fields.
    ''' </summary>
    Public Structure PanelShellShadowTheme
        Public ReadOnly Base As SKColor
        Public ReadOnly Ambient As SKColor
        Public ReadOnly Contact As SKColor
        Public ReadOnly Glow As SKColor

        Public Sub New(baseColor As SKColor,
                   ambient As SKColor,
                   contact As SKColor,
                   glow As SKColor)
            Me.Base = baseColor
            Me.Ambient = ambient
            Me.Contact = contact
            Me.Glow = glow

        End Sub

    End Structure

    ''' <summary>
    ''' Light and Dark sit beside two named separators. Each is set independently, so the header and
    ''' content separators may differ from each other and from Light and Dark.
    ''' </summary>
    Public Structure PanelShellDividerTheme
        Public ReadOnly Light As SKColor
        Public ReadOnly Dark As SKColor
        Public ReadOnly Accent As SKColor
        Public ReadOnly HeaderSeparator As SKColor
        Public ReadOnly ContentSeparator As SKColor

        Public Sub New(light As SKColor,
                   dark As SKColor,
                   accent As SKColor,
                   headerSeparator As SKColor,
                   contentSeparator As SKColor)
            Me.Light = light
            Me.Dark = dark
            Me.Accent = accent
            Me.HeaderSeparator = headerSeparator
            Me.ContentSeparator = contentSeparator

        End Sub

    End Structure

    ''' <summary>
    ''' Overlay colors are kept apart from the surface ones, so Wash here and Wash in the surface
    ''' group are independent values.
    ''' </summary>
    Public Structure PanelShellOverlayTheme
        Public ReadOnly Glow As SKColor
        Public ReadOnly Sheen As SKColor
        Public ReadOnly Wash As SKColor
        Public ReadOnly Scrim As SKColor
        Public ReadOnly Focus As SKColor

        Public Sub New(glow As SKColor,
                   sheen As SKColor,
                   wash As SKColor,
                   scrim As SKColor,
                   focus As SKColor)
            Me.Glow = glow
            Me.Sheen = sheen
            Me.Wash = wash
            Me.Scrim = scrim
            Me.Focus = focus

        End Sub

    End Structure

    ''' <summary>
    ''' The header fill has three stops of its own, separate from the body surface stops, plus rim,
    ''' crown, sheen and separator colors.
    ''' </summary>
    Public Structure PanelShellHeaderTheme
        Public ReadOnly FillTop As SKColor
        Public ReadOnly FillMid As SKColor
        Public ReadOnly FillBottom As SKColor
        Public ReadOnly Sheen As SKColor
        Public ReadOnly Crown As SKColor
        Public ReadOnly Separator As SKColor
        Public ReadOnly InnerRim As SKColor

        Public Sub New(fillTop As SKColor,
                   fillMid As SKColor,
                   fillBottom As SKColor,
                   sheen As SKColor,
                   crown As SKColor,
                   separator As SKColor,
                   innerRim As SKColor)
            Me.FillTop = fillTop
            Me.FillMid = fillMid
            Me.FillBottom = fillBottom
            Me.Sheen = sheen
            Me.Crown = crown
            Me.Separator = separator
            Me.InnerRim = innerRim
        End Sub

    End Structure

    ''' <summary>
    ''' ColdTint sits beside the three surface stops and the wash, and all five are stored as given.
    ''' </summary>
    Public Structure PanelShellSurfaceTheme
        Public ReadOnly Top As SKColor
        Public ReadOnly Mid As SKColor
        Public ReadOnly Bottom As SKColor
        Public ReadOnly Wash As SKColor
        Public ReadOnly ColdTint As SKColor

        Public Sub New(top As SKColor,
                   mid As SKColor,
                   bottom As SKColor,
                   wash As SKColor,
                   coldTint As SKColor)
            Me.Top = top
            Me.Mid = mid
            Me.Bottom = bottom
            Me.Wash = wash
            Me.ColdTint = coldTint

        End Sub

    End Structure

    ''' <summary>
    ''' Public type with a Friend constructor and a Friend recipe, so only this assembly can build a
    ''' panel shell theme. Other code reads it through IPanelShellTheme.
    ''' </summary>
    Public NotInheritable Class PanelShellTheme
        Implements IPanelShellTheme

#Region " THEME "

        ''' <summary>
        ''' Each field receives a structure copy at construction and is never reassigned, so a theme
        ''' keeps its values even after the recipe is dropped.
        ''' </summary>
        Private ReadOnly _surface As PanelShellSurfaceTheme
        Private ReadOnly _header As PanelShellHeaderTheme
        Private ReadOnly _text As PanelShellTextTheme

        Private ReadOnly _chrome As PanelShellChromeTheme
        Private ReadOnly _border As PanelShellBorderTheme
        Private ReadOnly _shadow As PanelShellShadowTheme
        Private ReadOnly _divider As PanelShellDividerTheme
        Private ReadOnly _overlay As PanelShellOverlayTheme

        Friend Sub New(recipe As PanelShellThemeRecipe)
            ' The recipe is the single reference-type argument. Rejecting Nothing here stops every
            ' group read below from failing on a null reference.
            If recipe Is Nothing Then
                Throw New ArgumentNullException(NameOf(recipe))
            End If

            _surface = recipe.Surface
            _header = recipe.Header
            _text = recipe.Text
            _chrome = recipe.Chrome
            _border = recipe.Border
            _shadow = recipe.Shadow
            _divider = recipe.Divider
            _overlay = recipe.Overlay

        End Sub

        ' Surface colors used to paint the panel body.
        Public ReadOnly Property Surface As PanelShellSurfaceTheme Implements IPanelShellTheme.Surface
            Get
                Return _surface
            End Get
        End Property

        ' Header colors used to paint the panel's top bar.
        Public ReadOnly Property Header As PanelShellHeaderTheme Implements IPanelShellTheme.Header
            Get
                Return _header
            End Get
        End Property

        ' Colors for the panel's title, subtitle, etc.
        Public ReadOnly Property Text As PanelShellTextTheme Implements IPanelShellTheme.Text
            Get
                Return _text
            End Get
        End Property

        ' How strong the panel's border appears by default, before
        ' a specific countour picks its own weight.
        Public ReadOnly Property Chrome As PanelShellChromeTheme Implements IPanelShellTheme.Chrome
            Get
                Return _chrome
            End Get
        End Property

        ' Every border color the control might use.
        Public ReadOnly Property Border As PanelShellBorderTheme Implements IPanelShellTheme.Border
            Get
                Return _border
            End Get
        End Property

        ' Drop-shadow color values.
        ' (These control the shadow tint/darkness.)
        Public ReadOnly Property Shadow As PanelShellShadowTheme Implements IPanelShellTheme.Shadow
            Get
                Return _shadow
            End Get
        End Property

        ' Highlight/shadow lines used to separate header/content.
        ' (They usually form the subtle "etched line" effect.)
        Public ReadOnly Property Divider As PanelShellDividerTheme Implements IPanelShellTheme.Divider
            Get
                Return _divider
            End Get
        End Property

        ' Extra effect layers such as glow, sheen, wash, scrim, etc.
        Public ReadOnly Property Overlay As PanelShellOverlayTheme Implements IPanelShellTheme.Overlay
            Get
                Return _overlay
            End Get
        End Property

#End Region

    End Class

#Region " THEME RECIPE"

    ''' <summary>
    ''' Friend carrier that gathers all eight groups so the theme constructor takes one argument.
    ''' Every parameter is a structure, so Nothing passed for one arrives as its default value, with
    ''' colors and strengths at zero.
    ''' </summary>
    Friend NotInheritable Class PanelShellThemeRecipe

        Public Sub New(
        surface As PanelShellSurfaceTheme,
        header As PanelShellHeaderTheme,
        text As PanelShellTextTheme,
        chrome As PanelShellChromeTheme,
        border As PanelShellBorderTheme,
        shadow As PanelShellShadowTheme,
        divider As PanelShellDividerTheme,
        overlay As PanelShellOverlayTheme)

            Me.Surface = surface
            Me.Header = header
            Me.Text = text
            Me.Chrome = chrome
            Me.Border = border
            Me.Shadow = shadow
            Me.Divider = divider
            Me.Overlay = overlay
        End Sub

        ''' <summary>
        ''' Read-only auto properties can be set only in the constructor above, so the recipe is
        ''' fixed once it is built.
        ''' </summary>
        Public ReadOnly Property Surface As PanelShellSurfaceTheme
        Public ReadOnly Property Header As PanelShellHeaderTheme
        Public ReadOnly Property Text As PanelShellTextTheme
        Public ReadOnly Property Chrome As PanelShellChromeTheme
        Public ReadOnly Property Border As PanelShellBorderTheme
        Public ReadOnly Property Shadow As PanelShellShadowTheme
        Public ReadOnly Property Divider As PanelShellDividerTheme
        Public ReadOnly Property Overlay As PanelShellOverlayTheme

    End Class

#End Region

End Namespace
