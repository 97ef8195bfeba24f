' Background component that combines a palette with a surface-material key. Each Render first
' offers the drawing to the surface-material gateway, and falls back to BackgroundPainter's cached
' bitmap only when the gateway reports that it did not draw. The setters and the fluent With*
' helpers invalidate the painter's cache only when the value really changes. After Dispose, the
' setters, Render and InvalidateCache all do nothing.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports ZenleNor.Rendering
Imports ZenleNor.Scenes
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Components
    ''' <summary>
    ''' Background surface component.
    ''' Owns a bitmap cache internally via BackgroundPainter — consumers do not
    ''' need to manage an SKSurface or handle DPI changes separately.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOBackground
        Implements IDisposable

        Private ReadOnly _painter As New BackgroundPainter()
        ''' <summary>
        ''' Held in normalized form; the initial key is "auto".
        ''' </summary>
        Private _surfaceMaterialKey As String = "auto"
        Private _disposed As Boolean

        Friend ReadOnly Property Painter As BackgroundPainter
            Get
                Return _painter
            End Get
        End Property

        ''' <summary>
        ''' Reads straight through to the painter, so there is a single stored palette.
        ''' </summary>
        Friend Property Palette As DRAVOLIOBackgroundPalette
            Get
                Return _painter.Palette
            End Get
            Set(value As DRAVOLIOBackgroundPalette)
                If _disposed Then Return
                ' Assigning the current palette keeps the cached image.
                If _painter.Palette <> value Then
                    _painter.Palette = value
                    _painter.InvalidateCache()
                End If
            End Set
        End Property

        Friend Property SurfaceMaterial As String
            Get
                Return _surfaceMaterialKey
            End Get
            Set(value As String)
                If _disposed Then Return
                ' Keys are normalized and then compared without regard to case, so variants that
                ' differ only in case do not invalidate the cache.
                Dim nextKey = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
                If Not String.Equals(_surfaceMaterialKey, nextKey, StringComparison.OrdinalIgnoreCase) Then
                    _surfaceMaterialKey = nextKey
                    _painter.InvalidateCache()
                End If
            End Set
        End Property

        Friend Shared Function Create() As DRAVOLIOBackground
            Return New DRAVOLIOBackground()
        End Function

        Friend Shared Function [Default]() As DRAVOLIOBackground
            ' A new instance already uses the Default palette, so this call changes nothing and
            ' does not invalidate the cache.
            Return Create().WithPalette([DRAVOLIOBackgroundPalette].Default)
        End Function

        Friend Shared Function WithDefaultPalette() As DRAVOLIOBackground
            Return [Default]()
        End Function

        Friend Function WithPalette(palette As DRAVOLIOBackgroundPalette) As DRAVOLIOBackground
            Me.Palette = palette
            Return Me
        End Function

        Friend Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOBackground
            Me.SurfaceMaterial = materialKey
            Return Me
        End Function

        Friend Function Refresh() As DRAVOLIOBackground
            InvalidateCache()
            Return Me
        End Function

        Friend Sub Render(canvas As SKCanvas,
                      ctx As JalriRexContext,
                      surfaceWidthPx As Int32,
                      surfaceHeightPx As Int32)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Sizes are clamped to at least 1. A 1 px surface still reaches the gateway, but the
            ' painter fallback rejects rects with a width or height of 1 or less and draws
            ' nothing.
            Dim w = Math.Max(1I, surfaceWidthPx)
            Dim h = Math.Max(1I, surfaceHeightPx)
            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            Dim rect = New SKRect(0.0F, 0.0F, CSng(w), CSng(h))
            ' The painter draws only when TryDrawBackgroundSurface returns False.
            If Not DRAVOLIOSurfaceMaterialComponentGateway.TryDrawBackgroundSurface(
                   canvas, ctx, rect, _surfaceMaterialKey, dpi, 0.0F, 1.0F, 3, 1, DRAVOLIOSurfaceFrameStrength.Level1) Then
                _painter.Render(canvas, ctx, rect, dpi)
            End If
        End Sub

        Friend Sub Render(canvas As SKCanvas, ctx As JalriRexContext, rectPx As SKRect)
            ' Unlike the size-based overload, this one rejects thin rects before the gateway is
            ' tried.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing _
               OrElse rectPx.Width <= 1.0F OrElse rectPx.Height <= 1.0F Then Return

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            If Not DRAVOLIOSurfaceMaterialComponentGateway.TryDrawBackgroundSurface(
                   canvas, ctx, rectPx, _surfaceMaterialKey, dpi, 0.0F, 1.0F, 3, 1, DRAVOLIOSurfaceFrameStrength.Level1) Then
                _painter.Render(canvas, ctx, rectPx, dpi)
            End If
        End Sub

        Friend Sub InvalidateCache()
            If _disposed Then Return
            _painter.InvalidateCache()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            ' An exception from the painter's Dispose is caught here and passed to
            ' SwallowDisposeCleanup.
            Try
                _painter.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try
        End Sub

    End Class

End Namespace
