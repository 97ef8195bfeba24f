' Holds one fixed set of frame-surface colors behind the IFrameSurfaceTheme contract, so drawing
' code can read them through the interface without knowing this class. Every value arrives through
' the single constructor and sits in a read-only auto property, so an instance never changes after
' it is built and can be handed to any number of readers.
Option Explicit On
Option Strict On

Imports SkiaSharp

Namespace JalriRex.Theming

    ''' <summary>
    ''' Friend and NotInheritable, so only code in this assembly can create it and no subclass can
    ''' override or add to the colors it reports.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFrameSurfaceTheme
        Implements IFrameSurfaceTheme

        ''' <summary>
        ''' Read-only auto properties can be assigned only inside the constructor. Each one also
        ''' satisfies the same-named interface member, so readers of IFrameSurfaceTheme see exactly
        ''' the values passed in.
        ''' </summary>
        Public ReadOnly Property FallbackFill As SKColor Implements IFrameSurfaceTheme.FallbackFill
        Public ReadOnly Property BorderHairline As SKColor Implements IFrameSurfaceTheme.BorderHairline
        Public ReadOnly Property SeparatorHairline As SKColor Implements IFrameSurfaceTheme.SeparatorHairline

        Public ReadOnly Property SurfaceTop As SKColor Implements IFrameSurfaceTheme.SurfaceTop
        Public ReadOnly Property SurfaceMid As SKColor Implements IFrameSurfaceTheme.SurfaceMid
        Public ReadOnly Property SurfaceBot As SKColor Implements IFrameSurfaceTheme.SurfaceBot

        Public ReadOnly Property MaterialWash As SKColor Implements IFrameSurfaceTheme.MaterialWash
        Public ReadOnly Property ColdTint As SKColor Implements IFrameSurfaceTheme.ColdTint
        Public ReadOnly Property BorderOuter As SKColor Implements IFrameSurfaceTheme.BorderOuter
        Public ReadOnly Property BorderInner As SKColor Implements IFrameSurfaceTheme.BorderInner
        Public ReadOnly Property ShadowBase As SKColor Implements IFrameSurfaceTheme.ShadowBase

        Public ReadOnly Property BorderAccent As SKColor Implements IFrameSurfaceTheme.BorderAccent
        Public ReadOnly Property TopLift As SKColor Implements IFrameSurfaceTheme.TopLift
        Public ReadOnly Property BottomAnchor As SKColor Implements IFrameSurfaceTheme.BottomAnchor

        ''' <summary>
        ''' Every parameter has the same type, so two swapped arguments still type-check and show up
        ''' only as wrong colors on screen. Callers must keep this order or use named arguments.
        ''' </summary>
        Public Sub New(
        fallbackFill As SKColor,
        borderHairline As SKColor,
        separatorHairline As SKColor,
        surfaceTop As SKColor,
        surfaceMid As SKColor,
        surfaceBot As SKColor,
        materialWash As SKColor,
        coldTint As SKColor,
        borderOuter As SKColor,
        borderInner As SKColor,
        shadowBase As SKColor,
        borderAccent As SKColor,
        topLift As SKColor,
        bottomAnchor As SKColor)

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
