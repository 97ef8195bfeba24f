' Immutable value groups holding the scrollbar's gradient colors, rim RGBs and rim alphas, plus
' ScrollTheme, which exposes the four groups through IMASScrollTheme. ScrollThemeRecipe carries
' the groups into the ScrollTheme constructor, which copies them once. ScrollbarPainter reads the
' channel and cap gradients, the thumb gradient and rim RGB, and the two rim alphas through these
' members.
Imports SkiaSharp

Imports ZenleNor.Theming

Namespace ZenleNor.Scroll.Theming
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOScrollChannelTheme

        ''' <summary>
        ''' Top and Bottom are the start and end stops of the channel's vertical gradient.
        ''' </summary>
        Friend ReadOnly Top As SKColor
        Friend ReadOnly Bottom As SKColor
        ''' <summary>
        ''' Only the RGB matters to the painter: it applies ChannelRimAlpha for the rim edge and
        ''' alpha 0 for the fade end.
        ''' </summary>
        Friend ReadOnly RimEdgeRgb As SKColor
        Friend Sub New(top As SKColor, bottom As SKColor, rimEdgeRgb As SKColor)
            Me.Top = top
            Me.Bottom = bottom
            Me.RimEdgeRgb = rimEdgeRgb
        End Sub

    End Structure
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOScrollCapTheme

        ''' <summary>
        ''' Gradient stops for the end caps; each cap's gradient spans its own rect rather than the
        ''' whole channel.
        ''' </summary>
        Friend ReadOnly Top As SKColor
        Friend ReadOnly Bottom As SKColor

        Friend Sub New(top As SKColor, bottom As SKColor)
            Me.Top = top
            Me.Bottom = bottom
        End Sub

    End Structure
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOScrollThumbTheme

        Friend ReadOnly Top As SKColor
        Friend ReadOnly Bottom As SKColor
        ''' <summary>
        ''' The painter applies ThumbRimAlpha to this for the thumb outline, and alpha 185 for the
        ''' arrow glyph ink.
        ''' </summary>
        Friend ReadOnly RimRgb As SKColor
        Friend ReadOnly HoverFill As SKColor
        Friend ReadOnly HoverRing As SKColor
        Friend ReadOnly PressedFill As SKColor
        Friend ReadOnly PressedRing As SKColor


        Friend Sub New(top As SKColor, bottom As SKColor, rimRgb As SKColor, hoverFill As SKColor, hoverRing As SKColor, pressedFill As SKColor, pressedRing As SKColor)
            Me.Top = top
            Me.Bottom = bottom
            Me.RimRgb = rimRgb
            Me.HoverFill = hoverFill
            Me.HoverRing = hoverRing
            Me.PressedFill = pressedFill
            Me.PressedRing = pressedRing
        End Sub

    End Structure
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOScrollMetricsTheme

        ''' <summary>
        ''' Alpha bytes from 0 to 255; zero makes the matching rim fully transparent.
        ''' </summary>
        Friend ReadOnly ChannelRimAlpha As Byte
        Friend ReadOnly ThumbRimAlpha As Byte


        Friend Sub New(channelRimAlpha As Byte, thumbRimAlpha As Byte)
            Me.ChannelRimAlpha = channelRimAlpha
            Me.ThumbRimAlpha = thumbRimAlpha
        End Sub
    End Structure


    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class ScrollTheme
        Implements IMASScrollTheme

        ''' <summary>
        ''' Copied once from the recipe in the constructor; as structures with ReadOnly fields, the
        ''' values cannot change afterward.
        ''' </summary>
        Private ReadOnly _channel As DRAVOLIOScrollChannelTheme
        Private ReadOnly _cap As DRAVOLIOScrollCapTheme
        Private ReadOnly _thumb As DRAVOLIOScrollThumbTheme
        Private ReadOnly _metrics As DRAVOLIOScrollMetricsTheme

        ''' <summary>
        ''' A null recipe throws; the recipe's groups are not otherwise validated, so default
        ''' structures pass through as all-transparent colors.
        ''' </summary>
        Friend Sub New(recipe As ScrollThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            _channel = recipe.Channel
            _cap = recipe.Cap
            _thumb = recipe.Thumb
            _metrics = recipe.Metrics
        End Sub

        Public ReadOnly Property Channel As DRAVOLIOScrollChannelTheme Implements IMASScrollTheme.Channel
            Get
                Return _channel
            End Get
        End Property

        Public ReadOnly Property Cap As DRAVOLIOScrollCapTheme Implements IMASScrollTheme.Cap
            Get
                Return _cap
            End Get
        End Property

        Public ReadOnly Property Thumb As DRAVOLIOScrollThumbTheme Implements IMASScrollTheme.Thumb
            Get
                Return _thumb
            End Get
        End Property

        Public ReadOnly Property Metrics As DRAVOLIOScrollMetricsTheme Implements IMASScrollTheme.Metrics
            Get
                Return _metrics
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Plain carrier passed to the ScrollTheme constructor; its properties are set only by this
    ''' constructor.
    ''' </summary>
    Friend NotInheritable Class ScrollThemeRecipe

        Friend Sub New(channel As DRAVOLIOScrollChannelTheme, cap As DRAVOLIOScrollCapTheme, thumb As DRAVOLIOScrollThumbTheme, metrics As DRAVOLIOScrollMetricsTheme)
            Me.Channel = channel
            Me.Cap = cap
            Me.Thumb = thumb
            Me.Metrics = metrics
        End Sub

        Friend ReadOnly Property Channel As DRAVOLIOScrollChannelTheme
        Friend ReadOnly Property Cap As DRAVOLIOScrollCapTheme
        Friend ReadOnly Property Thumb As DRAVOLIOScrollThumbTheme
        Friend ReadOnly Property Metrics As DRAVOLIOScrollMetricsTheme

    End Class


End Namespace
