' Holds four SkiaSharp colors for a background palette and exposes them through
' IBackgroundPaletteTheme. Every field is ReadOnly and SKColor is a value type, so an instance
' cannot change after New, and each getter returns a copy of the stored color.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace JalriRex.Theming

    Friend NotInheritable Class BackgroundPaletteTheme
        Implements IBackgroundPaletteTheme

        Private ReadOnly _baseBg As SKColor
        Private ReadOnly _coldTint As SKColor
        Private ReadOnly _washBase As SKColor
        Private ReadOnly _vignetteBase As SKColor

        ''' <summary>
        ''' Stores the colors exactly as given, with no checks, and any SKColor is accepted. Because
        ''' all four parameters share one type, the argument order (base, cold tint, wash, vignette)
        ''' is the only thing that keeps them apart.
        ''' </summary>
        Public Sub New(baseBg As SKColor, coldTint As SKColor, washBase As SKColor, vignetteBase As SKColor)
            _baseBg = baseBg
            _coldTint = coldTint
            _washBase = washBase
            _vignetteBase = vignetteBase
        End Sub

        Public ReadOnly Property BaseBg As SKColor Implements IBackgroundPaletteTheme.BaseBg
            Get
                Return _baseBg
            End Get
        End Property

        Public ReadOnly Property ColdTint As SKColor Implements IBackgroundPaletteTheme.ColdTint
            Get
                Return _coldTint
            End Get
        End Property

        Public ReadOnly Property WashBase As SKColor Implements IBackgroundPaletteTheme.WashBase
            Get
                Return _washBase
            End Get
        End Property

        Public ReadOnly Property VignetteBase As SKColor Implements IBackgroundPaletteTheme.VignetteBase
            Get
                Return _vignetteBase
            End Get
        End Property
    End Class

End Namespace
