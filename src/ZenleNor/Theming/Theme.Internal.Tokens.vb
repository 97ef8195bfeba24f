' Defines the eight token structures that make up a panel shell theme: border, chrome, divider,
' effects, header, shadow, surface and text. Seven of them are plain bundles of SKColor values,
' while the chrome structure holds two integer strengths instead. Each is filled once by its
' constructor and keeps its fields ReadOnly. Because they are value types, they are copied
' whenever they pass into PanelShellThemeRecipe and then into PanelShellTheme.
Imports SkiaSharp

Namespace ZenleNor.Theming

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOPanelShellBorderTheme
        Friend ReadOnly Outer As SKColor
        Friend ReadOnly Inner As SKColor
        Friend ReadOnly Strong As SKColor
        Friend ReadOnly Accent As SKColor
        Friend ReadOnly Hairline As SKColor

        Friend Sub New(outer As SKColor, inner As SKColor, strong As SKColor, accent As SKColor, hairline As SKColor)
            Me.Outer = outer
            Me.Inner = inner
            Me.Strong = strong
            Me.Accent = accent
            Me.Hairline = hairline
        End Sub
    End Structure

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOPanelShellChromeTheme
        Friend ReadOnly DefaultBorderStrength As Integer
        Friend ReadOnly DefaultSurfaceStrength As Integer

        ''' <summary>
        ''' Both strengths are stored exactly as passed. Unlike DRAVOLIOSurfaceChromeTheme, nothing here
        ''' limits them to 1 through 6, so any range check rests with whoever builds or reads this
        ''' value.
        ''' </summary>
        Friend Sub New(defaultBorderStrength As Integer, defaultSurfaceStrength As Integer)
            Me.DefaultBorderStrength = defaultBorderStrength
            Me.DefaultSurfaceStrength = defaultSurfaceStrength
        End Sub
    End Structure

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOPanelShellDividerTheme
        Friend ReadOnly Light As SKColor
        Friend ReadOnly Dark As SKColor
        Friend ReadOnly Accent As SKColor
        Friend ReadOnly HeaderSeparator As SKColor
        Friend ReadOnly ContentSeparator As SKColor

        Friend Sub New(light As SKColor, dark As SKColor, accent As SKColor, headerSeparator As SKColor, contentSeparator As SKColor)
            Me.Light = light
            Me.Dark = dark
            Me.Accent = accent
            Me.HeaderSeparator = headerSeparator
            Me.ContentSeparator = contentSeparator
        End Sub
    End Structure

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOPanelShellEffectsTheme
        Friend ReadOnly Glow As SKColor
        Friend ReadOnly Sheen As SKColor
        Friend ReadOnly Wash As SKColor
        Friend ReadOnly Scrim As SKColor
        Friend ReadOnly Focus As SKColor

        Friend Sub New(glow As SKColor, sheen As SKColor, wash As SKColor, scrim As SKColor, focus As SKColor)
            Me.Glow = glow
            Me.Sheen = sheen
            Me.Wash = wash
            Me.Scrim = scrim
            Me.Focus = focus
        End Sub
    End Structure
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOPanelShellHeaderTheme
        Friend ReadOnly FillTop As SKColor
        Friend ReadOnly FillMid As SKColor
        Friend ReadOnly FillBottom As SKColor
        ''' <summary>
        ''' Independent of DRAVOLIOPanelShellEffectsTheme.Sheen; the two fields are set separately
        ''' and may differ.
        ''' </summary>
        Friend ReadOnly Sheen As SKColor
        Friend ReadOnly Crown As SKColor
        Friend ReadOnly Separator As SKColor
        Friend ReadOnly InnerRim As SKColor

        Friend Sub New(fillTop As SKColor, fillMid As SKColor, fillBottom As SKColor,
                   sheen As SKColor, crown As SKColor, separator As SKColor,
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

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOPanelShellShadowTheme
        Friend ReadOnly Base As SKColor
        Friend ReadOnly Ambient As SKColor
        Friend ReadOnly Contact As SKColor
        Friend ReadOnly Glow As SKColor

        ''' <summary>
        ''' The baseColor parameter fills the field named Base, while the other three parameters
        ''' keep the same names as their fields.
        ''' </summary>
        Friend Sub New(baseColor As SKColor, ambient As SKColor, contact As SKColor, glow As SKColor)
            Me.Base = baseColor
            Me.Ambient = ambient
            Me.Contact = contact
            Me.Glow = glow
        End Sub
    End Structure

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOPanelShellSurfaceTheme
        Friend ReadOnly Top As SKColor
        Friend ReadOnly Mid As SKColor
        Friend ReadOnly Bottom As SKColor
        Friend ReadOnly Wash As SKColor
        Friend ReadOnly ColdTint As SKColor

        Friend Sub New(top As SKColor, mid As SKColor, bottom As SKColor, wash As SKColor, coldTint As SKColor)
            Me.Top = top
            Me.Mid = mid
            Me.Bottom = bottom
            Me.Wash = wash
            Me.ColdTint = coldTint
        End Sub
    End Structure

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOPanelShellTextTheme
        Friend ReadOnly Title As SKColor
        Friend ReadOnly Subtitle As SKColor
        Friend ReadOnly Detail As SKColor
        Friend ReadOnly Icon As SKColor
        Friend ReadOnly Accent As SKColor

        Friend Sub New(title As SKColor, subtitle As SKColor, detail As SKColor, icon As SKColor, accent As SKColor)
            Me.Title = title
            Me.Subtitle = subtitle
            Me.Detail = detail
            Me.Icon = icon
            Me.Accent = accent
        End Sub
    End Structure

End Namespace
