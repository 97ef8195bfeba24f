' Declares an immutable interaction state that pairs a fill layer with a ring layer, with a None
' value made from two None layers, plus a class that cannot be instantiated from outside.
Option Explicit On
Option Strict On
Option Infer Off

Imports SkiaSharp

Namespace JalriRex.Theming

    ''' <summary>
    ''' Etat d'interaction déclaratif utilisé par les couches fonctionnelles DRAVOLIO.
    ''' Aucune tonalité ne doit vivre ici.
    ''' </summary>
    Public Structure InteractionThemeState
        ''' <summary>
        ''' Read-only fields, set only by the constructor, so a value never changes after it is
        ''' built.
        ''' </summary>
        Private ReadOnly _fill As InteractionThemeLayer
        Private ReadOnly _ring As InteractionThemeLayer

        Public Sub New(fill As InteractionThemeLayer,
                       ring As InteractionThemeLayer)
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

        ''' <summary>
        ''' Builds a new value on each access from two InteractionThemeLayer.None layers.
        ''' </summary>
        Public Shared ReadOnly Property None As InteractionThemeState
            Get
                Return New InteractionThemeState(
                    InteractionThemeLayer.None,
                    InteractionThemeLayer.None
                )
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' The only constructor is private and no members are shown, so this class is never
    ''' instantiated outside itself.
    ''' </summary>
    Friend NotInheritable Class ThemeSystemConstitution
        Private Sub New()
        End Sub
    End Class

End Namespace
