Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace ZenleNor.Rendering
    ''' <summary>
    ''' Read-only colours for frame fill, borders, separators, the body gradient, wash, cold tint,
    ''' lift, anchor and shadow. Values are stored as given, with no clamping. A default instance
    ''' has every colour transparent black.
    ''' </summary>
    Friend Structure DRAVOLIOSurfaceFrameThemeProfile
        ''' <summary>
        ''' Every field is ReadOnly and set only in the constructor, so changing one colour means
        ''' building a new profile with all fourteen values.
        ''' </summary>
        Friend ReadOnly FallbackFill As SKColor
        Friend ReadOnly BorderHairline As SKColor
        Friend ReadOnly SeparatorHairline As SKColor
        ''' <summary>
        ''' The three body stops are stored in top, middle, bottom order as three independent
        ''' values. Nothing checks that they differ or follow any brightness order.
        ''' </summary>
        Friend ReadOnly SurfaceTop As SKColor
        Friend ReadOnly SurfaceMid As SKColor
        Friend ReadOnly SurfaceBottom As SKColor
        Friend ReadOnly MaterialWash As SKColor
        Friend ReadOnly ColdTint As SKColor
        Friend ReadOnly BorderOuter As SKColor
        Friend ReadOnly BorderInner As SKColor
        ''' <summary>
        ''' This ShadowBase is separate from the chrome profile's ShadowBase, so the two profiles
        ''' can hold different shadow colours.
        ''' </summary>
        Friend ReadOnly ShadowBase As SKColor
        Friend ReadOnly BorderAccent As SKColor
        Friend ReadOnly TopLift As SKColor
        Friend ReadOnly BottomAnchor As SKColor

        ''' <summary>
        ''' All fourteen parameters are SKColor. A transposed pair of arguments therefore compiles
        ''' without complaint and only appears as misplaced colours when drawn.
        ''' </summary>
        Friend Sub New(fallbackFill As SKColor,
                       borderHairline As SKColor,
                       separatorHairline As SKColor,
                       surfaceTop As SKColor,
                       surfaceMid As SKColor,
                       surfaceBottom As SKColor,
                       materialWash As SKColor,
                       coldTint As SKColor,
                       borderOuter As SKColor,
                       borderInner As SKColor,
                       shadowBase As SKColor,
                       borderAccent As SKColor,
                       topLift As SKColor,
                       bottomAnchor As SKColor)
            ' Each assignment copies the SKColor value into the field one to one, in parameter
            ' order, with no blending, clamping or defaulting of any channel.
            Me.FallbackFill = fallbackFill
            Me.BorderHairline = borderHairline
            Me.SeparatorHairline = separatorHairline
            Me.SurfaceTop = surfaceTop
            Me.SurfaceMid = surfaceMid
            Me.SurfaceBottom = surfaceBottom
            Me.MaterialWash = materialWash
            Me.ColdTint = coldTint
            Me.BorderOuter = borderOuter
            Me.BorderInner = borderInner
            Me.ShadowBase = shadowBase
            Me.BorderAccent = borderAccent
            Me.TopLift = topLift
            Me.BottomAnchor = bottomAnchor
        End Sub

    End Structure
End Namespace
