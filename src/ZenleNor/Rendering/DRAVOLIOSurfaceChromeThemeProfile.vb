Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace ZenleNor.Rendering
    ''' <summary>
    ''' Read-only colours for headers, text, shadows, dividers and glow, plus default strength
    ''' levels. A default instance skips the constructor, leaving every colour transparent black and
    ''' both levels at 0.
    ''' </summary>
    Friend Structure DRAVOLIOSurfaceChromeThemeProfile
        ''' <summary>
        ''' Header colours are stored top to bottom as separate values. The structure does not
        ''' compare or order them, so equal or reversed stops are kept as passed.
        ''' </summary>
        Friend ReadOnly HeaderTop As SKColor
        Friend ReadOnly HeaderMid As SKColor
        Friend ReadOnly HeaderBottom As SKColor
        Friend ReadOnly HeaderSheen As SKColor
        Friend ReadOnly HeaderSeparator As SKColor
        ''' <summary>
        ''' Text colours for five roles are stored exactly as passed. Only the two Integer levels
        ''' are adjusted by the constructor, and no colour is changed.
        ''' </summary>
        Friend ReadOnly TextTitle As SKColor
        Friend ReadOnly TextSubtitle As SKColor
        Friend ReadOnly TextIcon As SKColor
        Friend ReadOnly TextDetail As SKColor
        Friend ReadOnly TextAccent As SKColor
        ''' <summary>
        ''' This ShadowBase is independent of the frame profile's ShadowBase field of the same name,
        ''' and nothing here keeps the two in step.
        ''' </summary>
        Friend ReadOnly ShadowBase As SKColor
        Friend ReadOnly ShadowAmbient As SKColor
        Friend ReadOnly ShadowContact As SKColor
        ''' <summary>
        ''' A level in 1..6 is guaranteed only for instances built through the constructor. A
        ''' default instance holds 0, so code reading a possibly default profile cannot rely on that
        ''' range.
        ''' </summary>
        Friend ReadOnly DefaultBorderStrengthLevel As Integer
        Friend ReadOnly DefaultSurfaceStrengthLevel As Integer
        Friend ReadOnly DividerLight As SKColor
        Friend ReadOnly DividerDark As SKColor
        Friend ReadOnly Glow As SKColor

        ''' <summary>
        ''' Sixteen of the eighteen parameters share the SKColor type, so two swapped colour
        ''' arguments still compile and only show up as wrong colours. The two Integer levels sit at
        ''' positions 14 and 15.
        ''' </summary>
        Friend Sub New(headerTop As SKColor,
                       headerMid As SKColor,
                       headerBottom As SKColor,
                       headerSheen As SKColor,
                       headerSeparator As SKColor,
                       textTitle As SKColor,
                       textSubtitle As SKColor,
                       textIcon As SKColor,
                       textDetail As SKColor,
                       textAccent As SKColor,
                       shadowBase As SKColor,
                       shadowAmbient As SKColor,
                       shadowContact As SKColor,
                       defaultBorderStrengthLevel As Integer,
                       defaultSurfaceStrengthLevel As Integer,
                       dividerLight As SKColor,
                       dividerDark As SKColor,
                       glow As SKColor)
            Me.HeaderTop = headerTop
            Me.HeaderMid = headerMid
            Me.HeaderBottom = headerBottom
            Me.HeaderSheen = headerSheen
            Me.HeaderSeparator = headerSeparator
            Me.TextTitle = textTitle
            Me.TextSubtitle = textSubtitle
            Me.TextIcon = textIcon
            Me.TextDetail = textDetail
            Me.TextAccent = textAccent
            Me.ShadowBase = shadowBase
            Me.ShadowAmbient = shadowAmbient
            Me.ShadowContact = shadowContact
            ' Strength levels are clamped to the same 1..6 range as the material context's surface
            ' strength.
            Me.DefaultBorderStrengthLevel = ClampStrength(defaultBorderStrengthLevel)
            ' The surface level is clamped separately from the border level. Any pair within 1..6
            ' is accepted, with no rule linking the two.
            Me.DefaultSurfaceStrengthLevel = ClampStrength(defaultSurfaceStrengthLevel)
            Me.DividerLight = dividerLight
            Me.DividerDark = dividerDark
            Me.Glow = glow
        End Sub

        ''' <summary>
        ''' Out-of-range levels saturate, e.g. 0 gives 1 and 9 gives 6.
        ''' </summary>
        Private Shared Function ClampStrength(value As Integer) As Integer
            ' The low check runs first, but since 1 < 6 no value can satisfy both checks, so their
            ' order does not change the result.
            If value < 1 Then
                Return 1
            End If

            If value > 6 Then
                Return 6
            End If

            ' Values from 1 through 6 inclusive pass through unchanged, for example 4 returns 4.
            ' Values beyond the range saturate, for example -3 returns 1 and 7 returns 6.
            Return value
        End Function

    End Structure
End Namespace
