' Defines the structure parts of a selector item theme (title, core, chip and badge) and the
' Friend recipe that bundles them for SelectorItemTheme. Each part is a structure with ReadOnly
' fields set only by its constructor, so its values are fixed once built and are passed by copy.
' Core and chip have short constructors that fill their optional members from fixed values or from
' required arguments, so those defaults live in this file.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace JalriRex.Theming

    Public Structure SelectorItemTitleTheme
        Public ReadOnly TextColor As SKColor
        Public ReadOnly DividerColor As SKColor

        Public Sub New(textColor As SKColor, dividerColor As SKColor)
            Me.TextColor = textColor
            Me.DividerColor = dividerColor
        End Sub

    End Structure

    ''' <summary>
    ''' A default instance skips the short constructor, so its icon colors are not copied from
    ''' IconColor; each one stays at the SKColor default.
    ''' </summary>
    Public Structure SelectorItemCoreTheme
        Public ReadOnly Hairline As SKColor
        Public ReadOnly ShadowUmbraBase As SKColor
        Public ReadOnly TextColor As SKColor
        Public ReadOnly IconColor As SKColor
        Public ReadOnly IconLiftColor As SKColor
        Public ReadOnly IconGlowColor As SKColor
        Public ReadOnly IconSelectedColor As SKColor

        Public Sub New(hairline As SKColor, shadowUmbraBase As SKColor,
                       textColor As SKColor,
                       iconColor As SKColor, iconLiftColor As SKColor, iconGlowColor As SKColor, iconSelectedColor As SKColor)
            Me.Hairline = hairline
            Me.ShadowUmbraBase = shadowUmbraBase
            Me.TextColor = textColor
            Me.IconColor = iconColor
            Me.IconLiftColor = iconLiftColor
            Me.IconGlowColor = iconGlowColor
            Me.IconSelectedColor = iconSelectedColor
        End Sub

        ''' <summary>
        ''' Short form for a single icon color: iconColor is reused for the lift, glow and selected
        ''' colors. For example, New(h, s, t, c) sets all four icon fields to c.
        ''' </summary>
        Public Sub New(hairline As SKColor, shadowUmbraBase As SKColor,
                       textColor As SKColor,
                       iconColor As SKColor)
            Me.New(hairline, shadowUmbraBase, textColor, iconColor, iconColor, iconColor, iconColor)
        End Sub
    End Structure

    ''' <summary>
    ''' A default instance skips both constructors, leaving InnerGlossFadeT, InnerInsetMul and
    ''' InnerRadMul at 0 rather than at the short form's values.
    ''' </summary>
    Public Structure SelectorItemChipTheme
        Public ReadOnly BaseTop As SKColor
        Public ReadOnly BaseBottom As SKColor
        Public ReadOnly BaseRim As SKColor
        Public ReadOnly WashColor As SKColor
        Public ReadOnly WashAlpha As Byte
        Public ReadOnly InnerGlossColor As SKColor
        Public ReadOnly InnerGlossAlpha As Byte
        Public ReadOnly InnerGlossFadeT As Single
        Public ReadOnly InnerInsetMul As Single
        Public ReadOnly InnerRadMul As Single

        Public Sub New(baseTop As SKColor, baseBottom As SKColor, baseRim As SKColor,
                       washColor As SKColor, washAlpha As Byte,
                       innerGlossColor As SKColor, innerGlossAlpha As Byte,
                       innerGlossFadeT As Single, innerInsetMul As Single,
                       innerRadMul As Single)
            Me.BaseTop = baseTop
            Me.BaseBottom = baseBottom
            Me.BaseRim = baseRim
            Me.WashColor = washColor
            Me.WashAlpha = washAlpha
            Me.InnerGlossColor = innerGlossColor
            Me.InnerGlossAlpha = innerGlossAlpha
            Me.InnerGlossFadeT = innerGlossFadeT
            Me.InnerInsetMul = innerInsetMul
            Me.InnerRadMul = innerRadMul
        End Sub

        ''' <summary>
        ''' Short form for a plain chip, with the same defaults as SegmentedControlTrackTheme's
        ''' short constructor. Wash and gloss become transparent with alpha 0, and InnerGlossFadeT,
        ''' InnerInsetMul and InnerRadMul become 0.28, 0.08 and 0.82.
        ''' </summary>
        Public Sub New(baseTop As SKColor, baseBottom As SKColor, baseRim As SKColor)
            Me.New(
                baseTop, baseBottom, baseRim,
                SKColors.Transparent, CByte(0),
                SKColors.Transparent, CByte(0),
                0.28F, 0.08F, 0.82F)
        End Sub
    End Structure

    Public Structure SelectorItemBadgeTheme
        Public ReadOnly BackColor As SKColor
        Public ReadOnly TextColor As SKColor

        Public Sub New(backColor As SKColor, textColor As SKColor)
            Me.BackColor = backColor
            Me.TextColor = textColor
        End Sub
    End Structure

    ''' <summary>
    ''' Unlike the list and tab recipes, this one has no null checks, because every part is a
    ''' structure and cannot be Nothing.
    ''' </summary>
    Friend NotInheritable Class SelectorItemThemeRecipe
        Private ReadOnly _title As SelectorItemTitleTheme
        Private ReadOnly _core As SelectorItemCoreTheme
        Private ReadOnly _chip As SelectorItemChipTheme
        Private ReadOnly _badge As SelectorItemBadgeTheme

        ''' <summary>
        ''' The parameter order here is title, core, chip, badge, which differs from
        ''' SelectorItemTheme's field order. Positional arguments must follow this signature.
        ''' </summary>
        Public Sub New(title As SelectorItemTitleTheme,
                       core As SelectorItemCoreTheme,
                       chip As SelectorItemChipTheme,
                       badge As SelectorItemBadgeTheme)
            _title = title
            _core = core
            _chip = chip
            _badge = badge
        End Sub

        Public ReadOnly Property Title As SelectorItemTitleTheme
            Get
                Return _title
            End Get
        End Property

        Public ReadOnly Property Core As SelectorItemCoreTheme
            Get
                Return _core
            End Get
        End Property

        Public ReadOnly Property Chip As SelectorItemChipTheme
            Get
                Return _chip
            End Get
        End Property

        Public ReadOnly Property Badge As SelectorItemBadgeTheme
            Get
                Return _badge
            End Get
        End Property
    End Class

End Namespace
