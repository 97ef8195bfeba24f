' Gathers the colors a group box draws with into four small read-only structures: surface colors
' plus an alpha scale for the disabled plain surface, title text colors, separator colors, and a
' title plate holding three GroupBoxTitlePlateVisualTheme variants. Each is a value type filled
' once by its constructor, so passing one around copies it and no holder can change another
' holder's values. GroupBoxThemeRecipe carries one of each into GroupBoxTheme, which exposes them
' unchanged.
Imports SkiaSharp

Namespace ZenleNor.Theming

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOGroupBoxSeparatorTheme
        Friend ReadOnly Color As SKColor
        Friend ReadOnly DisabledColor As SKColor

        Friend Sub New(color As SKColor, disabledColor As SKColor)
            Me.Color = color
            Me.DisabledColor = disabledColor
        End Sub
    End Structure

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOGroupBoxSurfaceTheme
        Friend ReadOnly PlainTop As SKColor
        Friend ReadOnly PlainMid As SKColor
        Friend ReadOnly PlainBottom As SKColor
        ''' <summary>
        ''' Stored as passed with no range check, so nothing here limits it to 0 through 1 or keeps
        ''' it positive.
        ''' </summary>
        Friend ReadOnly PlainDisabledAlphaScale As Single

        Friend Sub New(plainTop As SKColor,
                       plainMid As SKColor,
                       plainBottom As SKColor,
                       plainDisabledAlphaScale As Single)
            Me.PlainTop = plainTop
            Me.PlainMid = plainMid
            Me.PlainBottom = plainBottom
            Me.PlainDisabledAlphaScale = plainDisabledAlphaScale
        End Sub
    End Structure

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOGroupBoxTextTheme
        Friend ReadOnly Title As SKColor
        Friend ReadOnly TitleDisabled As SKColor

        Friend Sub New(title As SKColor, titleDisabled As SKColor)
            Me.Title = title
            Me.TitleDisabled = titleDisabled
        End Sub
    End Structure

    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOGroupBoxTitlePlateTheme
        ''' <summary>
        ''' Soft, Premium and Strong are each a complete GroupBoxTitlePlateVisualTheme with its own
        ''' normal and disabled colors, copied in by value.
        ''' </summary>
        Friend ReadOnly Soft As GroupBoxTitlePlateVisualTheme
        Friend ReadOnly Premium As GroupBoxTitlePlateVisualTheme
        Friend ReadOnly Strong As GroupBoxTitlePlateVisualTheme

        Friend Sub New(soft As GroupBoxTitlePlateVisualTheme,
                       premium As GroupBoxTitlePlateVisualTheme,
                       strong As GroupBoxTitlePlateVisualTheme)
            Me.Soft = soft
            Me.Premium = premium
            Me.Strong = strong
        End Sub
    End Structure

End Namespace
