' Bundles eight surface, border, shadow and background colors behind IMASFoundationSurfaceTheme.
' The constructor runs the same all-zero check on every argument before storing any of them, and
' the properties then return the read-only fields unchanged. The three surface stops, top, mid and
' bottom, are stored as separate colors; this type neither blends nor compares them.
Imports SkiaSharp

Namespace ZenleNor.Theming
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOFoundationSurfaceTheme
    Implements IMASFoundationSurfaceTheme

    Private ReadOnly _surfaceTop As SKColor
    Private ReadOnly _surfaceMid As SKColor
    Private ReadOnly _surfaceBot As SKColor
    Private ReadOnly _materialWash As SKColor
    Private ReadOnly _borderOuter As SKColor
    Private ReadOnly _borderInner As SKColor
    Private ReadOnly _shadowBase As SKColor
    Private ReadOnly _backgroundColdTint As SKColor

    Friend Sub New(surfaceTop As SKColor, surfaceMid As SKColor, surfaceBot As SKColor, materialWash As SKColor, borderOuter As SKColor, borderInner As SKColor, shadowBase As SKColor, backgroundColdTint As SKColor)
        ' Validation order follows the parameter list, so the first all-zero argument from
        ' surfaceTop through backgroundColdTint is the one named in the exception.
        ValidateRequiredColor(surfaceTop, "surfaceTop")
        ValidateRequiredColor(surfaceMid, "surfaceMid")
        ValidateRequiredColor(surfaceBot, "surfaceBot")
        ValidateRequiredColor(materialWash, "materialWash")
        ValidateRequiredColor(borderOuter, "borderOuter")
        ValidateRequiredColor(borderInner, "borderInner")
        ValidateRequiredColor(shadowBase, "shadowBase")
        ValidateRequiredColor(backgroundColdTint, "backgroundColdTint")
        ' Reached only when all eight checks succeed; from here on the values are fixed for the
        ' life of the instance because the fields are ReadOnly.
        _surfaceTop = surfaceTop
        _surfaceMid = surfaceMid
        _surfaceBot = surfaceBot
        _materialWash = materialWash
        _borderOuter = borderOuter
        _borderInner = borderInner
        _shadowBase = shadowBase
        _backgroundColdTint = backgroundColdTint
    End Sub

    ''' <summary>
    ''' Shared top surface stop.
    ''' </summary>
    Public ReadOnly Property SurfaceTop As SKColor Implements IMASFoundationSurfaceTheme.SurfaceTop
        Get
            Return _surfaceTop
        End Get
    End Property

    ''' <summary>
    ''' Shared middle surface stop.
    ''' </summary>
    Public ReadOnly Property SurfaceMid As SKColor Implements IMASFoundationSurfaceTheme.SurfaceMid
        Get
            Return _surfaceMid
        End Get
    End Property

    ''' <summary>
    ''' Shared bottom surface stop.
    ''' </summary>
    Public ReadOnly Property SurfaceBot As SKColor Implements IMASFoundationSurfaceTheme.SurfaceBot
        Get
            Return _surfaceBot
        End Get
    End Property

    ''' <summary>
    ''' Shared material wash color.
    ''' </summary>
    Public ReadOnly Property MaterialWash As SKColor Implements IMASFoundationSurfaceTheme.MaterialWash
        Get
            Return _materialWash
        End Get
    End Property

    ''' <summary>
    ''' Shared outer border color.
    ''' </summary>
    Public ReadOnly Property BorderOuter As SKColor Implements IMASFoundationSurfaceTheme.BorderOuter
        Get
            Return _borderOuter
        End Get
    End Property

    ''' <summary>
    ''' Shared inner border color.
    ''' </summary>
    Public ReadOnly Property BorderInner As SKColor Implements IMASFoundationSurfaceTheme.BorderInner
        Get
            Return _borderInner
        End Get
    End Property

    ''' <summary>
    ''' Base shadow tint.
    ''' </summary>
    Public ReadOnly Property ShadowBase As SKColor Implements IMASFoundationSurfaceTheme.ShadowBase
        Get
            ' Returned as given, so any alpha the caller supplied is kept and a translucent shadow
            ' tint passed in stays translucent.
            Return _shadowBase
        End Get
    End Property

    ''' <summary>
    ''' Framework background cold tint.
    ''' </summary>
    Public ReadOnly Property BackgroundColdTint As SKColor Implements IMASFoundationSurfaceTheme.BackgroundColdTint
        Get
            Return _backgroundColdTint
        End Get
    End Property

    ''' <summary>
    ''' Same rule as the other theme classes in this namespace: only a color with Alpha, Red, Green
    ''' and Blue all 0 is refused. A shadow or wash color that is fully transparent but has a
    ''' nonzero channel, such as alpha 0 with blue 10, is still accepted.
    ''' </summary>
    Private Shared Sub ValidateRequiredColor(color As SKColor, paramName As String)
        If color.Alpha = 0 AndAlso color.Red = 0 AndAlso color.Green = 0 AndAlso color.Blue = 0 Then
            Throw New ArgumentException("Color cannot be empty or fully transparent black.", paramName)
        End If
    End Sub
End Class
End Namespace
