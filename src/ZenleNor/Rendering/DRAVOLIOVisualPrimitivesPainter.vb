Option Strict On
Option Explicit On
Imports SkiaSharp
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports ZenleNor.Architecture
Imports ZenleNor.Diagnostics
Imports ZenleNor.Values
Namespace ZenleNor.Rendering

REM Embedded class members live in DRAVOLIOVisualPrimitivesPainter*.vb partial files.
REM Members include:
REM  - standard surfaces: panel shell, input fill, button surface, card, fenster surface
REM  - operable chrome: button, segmented-control chip, bar-like chrome
REM  - acrylic family routing and cached shader/resource sharing
    ''' <summary>
    ''' Internal rendering backend for DRAVOLIO primitive surfaces, chrome, acrylic, and small visual helpers.
    ''' Shares its visual resources (SKPaint/SKPath/SKShader) instead of building them inline.
    ''' Family palette extraction, gradient/shader caching, ChipBaseSpec tuple normalization, etc.
    ''' </summary>
    Partial Friend NotInheritable Class DRAVOLIOVisualPrimitivesPainter
        Implements IDisposable

        ''' <summary>
        ''' Set once by Dispose. Every Draw entry checks it and returns without drawing after
        ''' disposal.
        ''' </summary>
        Private _disposed As Boolean
        Private ReadOnly _visualResources As DRAVOLIOVisualPrimitivesResources

        Friend Sub New()
            ' The shared painters and caches are owned here and released only through Dispose.
            _visualResources = New DRAVOLIOVisualPrimitivesResources()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not _disposed Then
                ' The flag is set before the resources are released, so a second Dispose call does
                ' nothing.
                _disposed = True
                _visualResources.Dispose()
            End If
        End Sub

        Private Shared Sub SafeDisposeObject(obj As IDisposable)
            If obj Is Nothing Then Return
            ' Dispose failures go to the render fallback silencer instead of propagating, so one
            ' failing resource cannot stop the caller's teardown.
            Try
                obj.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, NameOf(SafeDisposeObject), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Visual\Primitives\Painting\DRAVOLIOVisualPrimitivesPainter.Shared.vb", 205)
            End Try
        End Sub
REM ════════════════════════════════════════════════════════════════════════════════
REM Shared key/spec/helper carriers and small deterministic utilities
REM ════════════════════════════════════════════════════════════════════════════════
REM Declaration-level keys, specs, and compact carriers used by eviction and acrylic emitters.
REM Key carriers for acrylic eviction and quality caches
        Friend Structure SizeDpiKey
            ''' <summary>
            ''' Whole pixels, never below 1; see BuildSizeDpiKey.
            ''' </summary>
            Friend W As Integer
            Friend H As Integer
            ''' <summary>
            ''' DPI scale times 100, rounded. For example, 1.25 becomes 125.
            ''' </summary>
            Friend Dpi100 As Integer
        End Structure

        Friend Structure AcrylicColorKey
            ''' <summary>
            ''' Compared field by field, alpha included, in AcrylicColorKeyEquals.
            ''' </summary>
            Friend Top As SKColor
            Friend Mid As SKColor
            Friend Bot As SKColor
            Friend Wash As SKColor
        End Structure

REM Chrome and family render specs
        Friend Structure ButtonChromeSpec
            ''' <summary>
            ''' Mirrors DRAVOLIOActionChromeSpec one to one. A field added here must also be copied in
            ''' each conversion in BuildButtonChromeSpec and DrawButtonChrome.
            ''' </summary>
            Friend FillTop As SKColor
            Friend FillBottom As SKColor
            Friend BorderOuter As SKColor
            Friend BorderInner As SKColor
            Friend InnerHighlight As SKColor
            Friend InnerShade As SKColor
            Friend MaterialWash As SKColor
            Friend BodyGlow As SKColor
            Friend TopSheen As SKColor
        End Structure

        Friend Structure ChipBaseSpec
            ''' <summary>
            ''' Mirrors DRAVOLIOSoftChipChromeSpec field by field. The alpha bytes travel separately from
            ''' the colours.
            ''' </summary>
            Friend Top As SKColor
            Friend Bot As SKColor
            Friend MidT As Single
            Friend TopAlpha As Byte
            Friend MidAlpha As Byte
            Friend BotAlpha As Byte
        End Structure

        Friend Structure ChipFxSpec
            ''' <summary>
            ''' Mirrors DRAVOLIOSoftChipChromeFxSpec. Only the DrawChipFx overload that takes an fx
            ''' spec reads it.
            ''' </summary>
            Friend WashColor As SKColor
            Friend WashAlpha As Byte
            Friend InnerGlossColor As SKColor
            Friend InnerGlossAlpha As Byte
            Friend InnerGlossFadeT As Single
            Friend InnerInsetMul As Single
            Friend InnerRadMul As Single
        End Structure

        Friend Structure BarChromeFxSpec
            ''' <summary>
            ''' Copied unchanged into DRAVOLIOBarChromeFxSpec. This class does not scale the Dip values;
            ''' it passes them on together with dpi.
            ''' </summary>
            Friend TopLift As SKColor
            Friend Sheen As SKColor
            Friend Base As SKColor
            Friend BottomShade As SKColor
            Friend InnerHighlightBase As SKColor
            Friend InnerShadowBase As SKColor
            Friend ShadowBase As SKColor
            Friend BulgeAlpha As Byte
            Friend SpecularAlpha As Byte
            Friend ShadowAlpha As Byte
            Friend SpecularBandHDip As Single
            Friend SpecularTopPadDip As Single
            Friend ShadowDyDip As Single
            Friend ShadowSigmaDip As Single
            Friend ShadowCasterHDip As Single
        End Structure

    End Class
End Namespace
