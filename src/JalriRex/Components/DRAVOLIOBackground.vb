Imports JalriRex.Theming
Imports JalriRex.Values
Imports SkiaSharp

Namespace JalriRex.Components

    ''' <summary>
    ''' Background surface component that draws a themed base background and optional overlay effects.
    ''' </summary>
    ''' <remarks>
    ''' Implements <see cref="IDisposable"/> for deterministic disposal.
    ''' </remarks>
    Public NotInheritable Class DRAVOLIOBackground
        Implements IDisposable

        ''' <summary>
        ''' Owned by this component and disposed in Dispose.
        ''' </summary>
        Private ReadOnly _painter As BackgroundPainter
        Private _disposed As Boolean

        ''' <summary>Initializes a new instance of the component.</summary>
        Public Sub New()
            _painter = New BackgroundPainter()
        End Sub

        ''' <summary>
        ''' Calls made through this property bypass this component's _disposed checks.
        ''' </summary>
        Friend ReadOnly Property Painter As BackgroundPainter
            Get
                Return _painter
            End Get
        End Property

        ' -------------------- Fluent configuration --------------------

        ''' <summary>
        ''' Gets or sets the background palette used for depth layers (Default or Secondary).
        ''' </summary>
        Public Property Palette As DRAVOLIOBackgroundPalette
            Get
                Return _painter.Palette
            End Get
            Set(value As DRAVOLIOBackgroundPalette)
                ' After disposal, assignments are ignored. The getter still returns the painter's
                ' value.
                If _disposed Then Return
                If _painter.Palette <> value Then
                    _painter.Palette = value
                    ' NeedsRebuild would also detect the palette change. Invalidating drops the
                    ' image at once.
                    _painter.InvalidateCache()
                End If
            End Set
        End Property

        ' -------------------- Fluent creation / chaining --------------------

        ''' <summary>Creates a new background component.</summary>
        Public Shared Function Create() As DRAVOLIOBackground
            Return New DRAVOLIOBackground()
        End Function

        Public Shared Function [Default]() As DRAVOLIOBackground
            Return Create().WithPalette(DRAVOLIOBackgroundPalette.Default)
        End Function

        Public Shared Function WithDefaultPalette() As DRAVOLIOBackground
            Return [Default]()
        End Function

        Public Function WithPalette(palette As DRAVOLIOBackgroundPalette) As DRAVOLIOBackground
            Me.Palette = palette
            Return Me
        End Function

        ''' <summary>Forces palette/theme refresh by invalidating internal render cache.</summary>
        Public Function Refresh() As DRAVOLIOBackground
            ' Forces a rebuild even when every token compares equal within the change tolerances.
            InvalidateCache()
            Return Me
        End Function

        ''' <summary>Renders the full background using integer pixel surface dimensions (DPI is sourced from context).</summary>
        Public Sub Render(canvas As SKCanvas,
                          ctx As ThemeContext,
                          surfaceWidthPx As Integer,
                          surfaceHeightPx As Integer)

            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return

            ' Sizes are clamped to at least 1. The painter still draws nothing unless both sides
            ' exceed 1 px.
            Dim W As Integer = Math.Max(1, surfaceWidthPx)
            Dim H As Integer = Math.Max(1, surfaceHeightPx)
            ' DPI always comes from ctx here, not from the caller.
            Dim dpi As Single = General.PixelSnap.SafeDpi(ctx.Dpi)
            Dim rect = New SKRect(0, 0, W, H)
            _painter.Render(canvas, ctx, rect, dpi)
        End Sub

        ''' <summary>
        ''' Renders into a destination rectangle (device-independent pixel coordinates).
        ''' </summary>
        ''' <remarks>
        ''' This allows this background to be composed by higher-level containers alongside other backgrounds.
        ''' </remarks>
        Public Sub Render(canvas As SKCanvas,
                          ctx As ThemeContext,
                          rectPx As SKRect)

            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Mirrors the painter's own size guard, so degenerate rects return before DPI is read.
            If rectPx.Width <= 1.0F OrElse rectPx.Height <= 1.0F Then Return

            Dim dpi As Single = General.PixelSnap.SafeDpi(ctx.Dpi)

            _painter.Render(canvas, ctx, rectPx, dpi)
        End Sub

        ' -------------------- Cache invalidation --------------------

        Public Sub InvalidateCache()
            If _disposed Then Return
            _painter.InvalidateCache()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                _painter.Dispose()
            Catch ex As Exception
                ' Dispose never throws from the painter. _disposed is already set, so it is not
                ' retried.
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
            End Try
        End Sub
    End Class
End Namespace
