' Carries the nine SkiaSharp colors describing a button body: a top and bottom fill, outer and
' inner borders, an inner highlight and shade, and wash, glow and sheen layers.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace JalriRex.Theming
    ''' <summary>
    ''' A structure with ReadOnly fields, so it is copied on every assignment or return and no
    ''' holder can change another's colors after construction.
    ''' </summary>
    Public Structure ButtonSurfaceTheme
        Public ReadOnly FillTop As SKColor
        Public ReadOnly FillBottom As SKColor

        Public ReadOnly BorderOuter As SKColor
        Public ReadOnly BorderInner As SKColor

        Public ReadOnly InnerHighlight As SKColor
        Public ReadOnly InnerShade As SKColor

        Public ReadOnly MaterialWash As SKColor
        Public ReadOnly BodyGlow As SKColor
        Public ReadOnly TopSheen As SKColor

        ''' <summary>
        ''' Parameter order matches field order, and all are SKColor, so a swapped pair still
        ''' compiles.
        ''' </summary>
        Public Sub New(
        fillTop As SKColor,
        fillBottom As SKColor,
        borderOuter As SKColor,
        borderInner As SKColor,
        innerHighlight As SKColor,
        innerShade As SKColor,
        materialWash As SKColor,
        bodyGlow As SKColor,
        topSheen As SKColor
    )
            Me.FillTop = fillTop
            Me.FillBottom = fillBottom
            Me.BorderOuter = borderOuter
            Me.BorderInner = borderInner
            Me.InnerHighlight = innerHighlight
            Me.InnerShade = innerShade
            Me.MaterialWash = materialWash
            Me.BodyGlow = bodyGlow
            Me.TopSheen = topSheen
        End Sub
    End Structure
End Namespace
