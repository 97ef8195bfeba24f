' Pairs a fill layer with a ring layer and adds no validation, relying on each
' InteractionThemeLayer having passed its own constructor check. None disables both layers.
Option Strict On

Namespace JalriRex.Theming
    Public Structure MelneZaThemeState
        Public Shared ReadOnly Property None As MelneZaThemeState
            Get
                Return New MelneZaThemeState(InteractionThemeLayer.None, InteractionThemeLayer.None)
            End Get
        End Property

        Private ReadOnly _fill As InteractionThemeLayer
        Private ReadOnly _ring As InteractionThemeLayer

        ''' <summary>
        ''' Either layer may be disabled on its own, for example a visible fill with no ring.
        ''' </summary>
        Public Sub New(fill As InteractionThemeLayer, ring As InteractionThemeLayer)
            _fill = fill
            _ring = ring
        End Sub

        Public ReadOnly Property Fill As InteractionThemeLayer
            Get
                Return _fill
            End Get
        End Property

        Public ReadOnly Property Ring As InteractionThemeLayer
            Get
                Return _ring
            End Get
        End Property
    End Structure
End Namespace
