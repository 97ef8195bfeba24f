' Immutable colour and alpha data for the scrollbar. Cap and channel structures each pair a top
' and bottom gradient colour, and the channel adds a rim colour. A metrics structure holds two
' alpha bytes. ScrollTheme copies these from a recipe once, at construction, and exposes them
' read-only through IScrollTheme.
Namespace JalriRex.Scroll.Theming

    Public Structure ScrollCapTheme

        Public ReadOnly Top, Bottom As SkiaSharp.SKColor

        Public Sub New(top As SkiaSharp.SKColor, bottom As SkiaSharp.SKColor)
            Me.Top = top
            Me.Bottom = bottom
        End Sub

    End Structure

    Public Structure ScrollChannelTheme

        Public ReadOnly Top, Bottom As SkiaSharp.SKColor
        ''' <summary>
        ''' ScrollbarPainter replaces this colour's alpha with ChannelRimAlpha and also derives a
        ''' zero-alpha copy for the rim fade.
        ''' </summary>
        Public ReadOnly RimEdgeRgb As SkiaSharp.SKColor

        Public Sub New(top As SkiaSharp.SKColor, bottom As SkiaSharp.SKColor, rimEdgeRgb As SkiaSharp.SKColor)

            Me.Top = top
            Me.Bottom = bottom
            Me.RimEdgeRgb = rimEdgeRgb

        End Sub

    End Structure

    Public Structure ScrollMetricsTheme

        ''' <summary>
        ''' Byte alphas, 0 to 255, applied through WithAlpha to the channel rim and thumb rim
        ''' colours.
        ''' </summary>
        Public ReadOnly ChannelRimAlpha, ThumbRimAlpha As Byte

        Public Sub New(channelRimAlpha As Byte, thumbRimAlpha As Byte)
            Me.ChannelRimAlpha = channelRimAlpha
            Me.ThumbRimAlpha = thumbRimAlpha
        End Sub

    End Structure


    Public NotInheritable Class ScrollTheme
        Implements IScrollTheme

        Private ReadOnly _channel As ScrollChannelTheme
        Private ReadOnly _cap As ScrollCapTheme
        Private ReadOnly _thumb As ScrollThumbTheme
        Private ReadOnly _metrics As ScrollMetricsTheme

        ''' <summary>
        ''' A null recipe throws. The channel, cap and metrics structures are copied by value, so
        ''' the theme does not follow later changes to the recipe.
        ''' </summary>
        Friend Sub New(recipe As ScrollThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            _channel = recipe.Channel
            _cap = recipe.Cap
            _thumb = recipe.Thumb
            _metrics = recipe.Metrics
        End Sub

        Public ReadOnly Property Channel As ScrollChannelTheme Implements IScrollTheme.Channel
            Get
                Return _channel
            End Get
        End Property

        Public ReadOnly Property Cap As ScrollCapTheme Implements IScrollTheme.Cap
            Get
                Return _cap
            End Get
        End Property

        Public ReadOnly Property Thumb As ScrollThumbTheme Implements IScrollTheme.Thumb
            Get
                Return _thumb
            End Get
        End Property

        Public ReadOnly Property Metrics As ScrollMetricsTheme Implements IScrollTheme.Metrics
            Get
                Return _metrics
            End Get
        End Property

    End Class

End Namespace
