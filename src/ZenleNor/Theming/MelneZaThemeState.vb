' Pairs a fill layer with a ring layer to describe one interaction state; it adds no checks
' because each MelneZaThemeLayer enforced its own alpha rule when constructed.
Namespace ZenleNor.Theming
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
Friend Structure MelneZaThemeState
    Private ReadOnly _fill As MelneZaThemeLayer
    Private ReadOnly _ring As MelneZaThemeLayer

    Friend Sub New(fill As MelneZaThemeLayer, ring As MelneZaThemeLayer)
        _fill = fill
        _ring = ring
    End Sub

    Friend ReadOnly Property Fill As MelneZaThemeLayer
        Get
            Return _fill
        End Get
    End Property

    Friend ReadOnly Property Ring As MelneZaThemeLayer
        Get
            Return _ring
        End Get
    End Property

    Friend Shared ReadOnly Property None As MelneZaThemeState
        Get
            ' Built fresh on every read from two MelneZaThemeLayer.None values, so both layers
            ' report Enabled as False.
            Return New MelneZaThemeState(MelneZaThemeLayer.None, MelneZaThemeLayer.None)
        End Get
    End Property
End Structure
End Namespace
