' Defines the values a segmented control theme is made of: a track, an indicator fill pair, and
' idle and selected text colors. SegmentedControlThemeRecipe bundles the three parts, and
' SegmentedControlTheme then reads them. Each part is a structure with ReadOnly fields, so every
' holder keeps its own copy and no part can change after construction.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace JalriRex.Theming

    ''' <summary>
    ''' A default instance skips both constructors, so its three Single values are 0. They are not
    ''' the 0.28, 0.08 and 0.82 that the short constructor supplies.
    ''' </summary>
    Public Structure SegmentedControlTrackTheme
        Public ReadOnly FillTop As SKColor
        Public ReadOnly FillBottom As SKColor
        Public ReadOnly RimColor As SKColor
        Public ReadOnly WashColor As SKColor
        Public ReadOnly WashAlpha As Byte
        Public ReadOnly InnerGlossColor As SKColor
        Public ReadOnly InnerGlossAlpha As Byte
        Public ReadOnly InnerGlossFadeT As Single
        Public ReadOnly InnerInsetMul As Single
        Public ReadOnly InnerRadMul As Single

        Public Sub New(fillTop As SKColor, fillBottom As SKColor, rimColor As SKColor,
                       washColor As SKColor, washAlpha As Byte,
                       innerGlossColor As SKColor, innerGlossAlpha As Byte,
                       innerGlossFadeT As Single, innerInsetMul As Single,
                       innerRadMul As Single)
            Me.FillTop = fillTop
            Me.FillBottom = fillBottom
            Me.RimColor = rimColor
            Me.WashColor = washColor
            Me.WashAlpha = washAlpha
            Me.InnerGlossColor = innerGlossColor
            Me.InnerGlossAlpha = innerGlossAlpha
            Me.InnerGlossFadeT = innerGlossFadeT
            Me.InnerInsetMul = innerInsetMul
            Me.InnerRadMul = innerRadMul
        End Sub

        ''' <summary>
        ''' Short form for a plain track. Wash and inner gloss become SKColors.Transparent with
        ''' alpha 0, and InnerGlossFadeT, InnerInsetMul and InnerRadMul become 0.28, 0.08 and 0.82.
        ''' For example, New(a, b, c) equals the full constructor called with exactly those extra
        ''' values.
        ''' </summary>
        Public Sub New(fillTop As SKColor, fillBottom As SKColor, rimColor As SKColor)
            Me.New(
                fillTop, fillBottom, rimColor,
                SKColors.Transparent, CByte(0),
                SKColors.Transparent, CByte(0),
                0.28F, 0.08F, 0.82F)
        End Sub
    End Structure

    Public Structure SegmentedControlIndicatorTheme
        Public ReadOnly FillTop As SKColor
        Public ReadOnly FillBottom As SKColor

        Public Sub New(fillTop As SKColor, fillBottom As SKColor)
            Me.FillTop = fillTop
            Me.FillBottom = fillBottom
        End Sub
    End Structure

    Public Structure SegmentedControlTextTheme
        Public ReadOnly Idle As SKColor
        Public ReadOnly Selected As SKColor

        Public Sub New(idle As SKColor, selected As SKColor)
            Me.Idle = idle
            Me.Selected = selected
        End Sub
    End Structure

    Public NotInheritable Class SegmentedControlThemeRecipe
        Public ReadOnly Property Track As SegmentedControlTrackTheme
        Public ReadOnly Property Indicator As SegmentedControlIndicatorTheme
        Public ReadOnly Property Text As SegmentedControlTextTheme

        ''' <summary>
        ''' No null checks are needed here: all three parts are structures and are stored by value.
        ''' </summary>
        Public Sub New(track As SegmentedControlTrackTheme, indicator As SegmentedControlIndicatorTheme, text As SegmentedControlTextTheme)
            Me.Track = track
            Me.Indicator = indicator
            Me.Text = text
        End Sub

    End Class

End Namespace
