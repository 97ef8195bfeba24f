' Exposes a segmented control recipe through ISegmentedControlTheme. The constructor copies the
' three structure parts out of the recipe once. After that the theme holds its own values, and its
' properties never read the recipe again.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace JalriRex.Theming

    Friend NotInheritable Class SegmentedControlTheme
        Implements ISegmentedControlTheme

        Private ReadOnly _track As SegmentedControlTrackTheme
        Private ReadOnly _indicator As SegmentedControlIndicatorTheme
        Private ReadOnly _text As SegmentedControlTextTheme

        Public Sub New(recipe As SegmentedControlThemeRecipe)
            ' Only the recipe reference can be Nothing. Its parts are structures, so once this
            ' check passes every property returns a value.
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))

            _track = recipe.Track
            _indicator = recipe.Indicator
            _text = recipe.Text
        End Sub

        Public ReadOnly Property Track As SegmentedControlTrackTheme Implements ISegmentedControlTheme.Track
            Get
                Return _track
            End Get
        End Property

        Public ReadOnly Property Indicator As SegmentedControlIndicatorTheme Implements ISegmentedControlTheme.Indicator
            Get
                Return _indicator
            End Get
        End Property

        Public ReadOnly Property Text As SegmentedControlTextTheme Implements ISegmentedControlTheme.Text
            Get
                Return _text
            End Get
        End Property

    End Class

End Namespace
