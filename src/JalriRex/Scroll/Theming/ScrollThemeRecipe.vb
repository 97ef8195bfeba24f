' Defines fixed colour sets for painting a scrollbar. ScrollThumbTheme holds the thumb's top and
' bottom colours, rim and hover and pressed colours as read-only fields set once by its
' constructor. ScrollThemeRecipe bundles it with channel, cap and metrics theme parts behind
' read-only properties, so a painter can take one object for the whole look.
Imports SkiaSharp

Namespace JalriRex.Scroll.Theming

    ''' <summary>
    ''' As a value type it is copied on assignment, and since all seven fields are ReadOnly a value
    ''' cannot be altered after construction.
    ''' </summary>
    Public Structure ScrollThumbTheme

        Public ReadOnly Top As SKColor
        Public ReadOnly Bottom As SKColor
        Public ReadOnly RimRgb As SKColor
        Public ReadOnly HoverFill As SKColor
        Public ReadOnly HoverRing As SKColor
        Public ReadOnly PressedFill As SKColor
        Public ReadOnly PressedRing As SKColor

        Public Sub New(
        top As SKColor,
        bottom As SKColor,
        rimRgb As SKColor,
        hoverFill As SKColor,
        hoverRing As SKColor,
        pressedFill As SKColor,
        pressedRing As SKColor)

            Me.Top = top
            Me.Bottom = bottom
            Me.RimRgb = rimRgb
            Me.HoverFill = hoverFill
            Me.HoverRing = hoverRing
            Me.PressedFill = pressedFill
            Me.PressedRing = pressedRing
        End Sub

    End Structure


    ''' <summary>
    ''' Holds the four theme parts unchanged for its lifetime; there are no setters, so changing any
    ''' part means building a new recipe.
    ''' </summary>
    Friend NotInheritable Class ScrollThemeRecipe

        Private ReadOnly _channel As ScrollChannelTheme
        Private ReadOnly _cap As ScrollCapTheme
        Private ReadOnly _thumb As ScrollThumbTheme
        Private ReadOnly _metrics As ScrollMetricsTheme

        Public Sub New(
        channel As ScrollChannelTheme,
        cap As ScrollCapTheme,
        thumb As ScrollThumbTheme,
        metrics As ScrollMetricsTheme)

            _channel = channel
            _cap = cap
            _thumb = thumb
            _metrics = metrics
        End Sub

        Public ReadOnly Property Channel As ScrollChannelTheme
            Get
                Return _channel
            End Get
        End Property

        Public ReadOnly Property Cap As ScrollCapTheme
            Get
                Return _cap
            End Get
        End Property

        Public ReadOnly Property Thumb As ScrollThumbTheme
            Get
                Return _thumb
            End Get
        End Property

        Public ReadOnly Property Metrics As ScrollMetricsTheme
            Get
                Return _metrics
            End Get
        End Property

    End Class
End Namespace
