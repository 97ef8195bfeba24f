' Holds a fixed set of fourteen SkiaSharp colors that describe a frame surface and exposes them
' through the IMASFrameSurfaceTheme interface. Each value is passed once to the constructor and
' stored in a ReadOnly auto-property. An instance therefore cannot change after it is built and
' can be shared between consumers.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports SkiaSharp

Namespace ZenleNor.Theming
    Friend NotInheritable Class DRAVOLIOFrameSurfaceTheme
        Implements IMASFrameSurfaceTheme

        Public ReadOnly Property FallbackFill As SKColor Implements IMASFrameSurfaceTheme.FallbackFill
        Public ReadOnly Property BorderHairline As SKColor Implements IMASFrameSurfaceTheme.BorderHairline
        Public ReadOnly Property SeparatorHairline As SKColor Implements IMASFrameSurfaceTheme.SeparatorHairline
        Public ReadOnly Property SurfaceTop As SKColor Implements IMASFrameSurfaceTheme.SurfaceTop
        Public ReadOnly Property SurfaceMid As SKColor Implements IMASFrameSurfaceTheme.SurfaceMid
        Public ReadOnly Property SurfaceBot As SKColor Implements IMASFrameSurfaceTheme.SurfaceBot
        Public ReadOnly Property MaterialWash As SKColor Implements IMASFrameSurfaceTheme.MaterialWash
        Public ReadOnly Property ColdTint As SKColor Implements IMASFrameSurfaceTheme.ColdTint
        Public ReadOnly Property BorderOuter As SKColor Implements IMASFrameSurfaceTheme.BorderOuter
        Public ReadOnly Property BorderInner As SKColor Implements IMASFrameSurfaceTheme.BorderInner
        Public ReadOnly Property ShadowBase As SKColor Implements IMASFrameSurfaceTheme.ShadowBase
        Public ReadOnly Property BorderAccent As SKColor Implements IMASFrameSurfaceTheme.BorderAccent
        Public ReadOnly Property TopLift As SKColor Implements IMASFrameSurfaceTheme.TopLift
        Public ReadOnly Property BottomAnchor As SKColor Implements IMASFrameSurfaceTheme.BottomAnchor

        ''' <summary>
        ''' All fourteen parameters are SKColor and are matched by position. Swapping two arguments
        ''' still compiles without error and silently paints the wrong part, so call sites must keep
        ''' the same order as this parameter list. SKColor is a structure, so each value is copied
        ''' in, and later changes to the caller's variables do not reach this instance.
        ''' </summary>
        Friend Sub New(fallbackFill As SKColor, borderHairline As SKColor, separatorHairline As SKColor, surfaceTop As SKColor, surfaceMid As SKColor, surfaceBot As SKColor, materialWash As SKColor, coldTint As SKColor, borderOuter As SKColor, borderInner As SKColor, shadowBase As SKColor, borderAccent As SKColor, topLift As SKColor, bottomAnchor As SKColor)
            Me.FallbackFill = fallbackFill
            Me.BorderHairline = borderHairline
            Me.SeparatorHairline = separatorHairline
            Me.SurfaceTop = surfaceTop
            Me.SurfaceMid = surfaceMid
            Me.SurfaceBot = surfaceBot
            Me.MaterialWash = materialWash
            Me.ColdTint = coldTint
            Me.BorderOuter = borderOuter
            Me.BorderInner = borderInner
            Me.ShadowBase = shadowBase
            Me.BorderAccent = borderAccent
            Me.TopLift = topLift
            Me.BottomAnchor = bottomAnchor
        End Sub
    End Class
End Namespace
