' Draws the card surface behind a SelectorItem by passing a CardPainter style chosen from Palette.
' The class owns the painter and disposes it once.
Imports JalriRex.Theming
Imports System.ComponentModel
Imports JalriRex.Diagnostics
Namespace JalriRex.Components

    ''' <summary>
    ''' Render a theme-aware card for <c>SelectorItem</c> containers.
    ''' </summary>
    Public NotInheritable Class SelectorItemBackground
        Implements IDisposable

        ' ------------------------------ Public API ------------------------------
        Public Enum CardPaletteType
            [Default] = 0
            Secondary = 1
        End Enum

        ''' <summary>Gets or sets which palette tokens the surface uses.</summary>
        Public Property Palette As CardPaletteType = CardPaletteType.Default

        ' ----------------------------- Implementation ---------------------------

        Private ReadOnly _painter As New CardPainter()
        Private _disposed As Boolean


        ''' <summary>Draws the theme-aware card background inside <paramref name="rPx"/>.</summary>
        Public Sub Draw(ctx As ThemeContext, canvas As SkiaSharp.SKCanvas, rPx As SkiaSharp.SKRect, dpi As Single)
            If _disposed Then Return
            ' A null context throws, while a null canvas or a rect 1 px or smaller just draws
            ' nothing.
            If ctx Is Nothing Then Throw New ArgumentNullException(NameOf(ctx))
            If canvas Is Nothing OrElse rPx.IsEmpty OrElse rPx.Width <= 1 OrElse rPx.Height <= 1 Then Return

            ' The dpi used for painting is clamped to at least 1.0.
            NormalizeDpi(dpi)

            ' Only Secondary maps to the secondary style; every other value draws the default one.
            Dim style As CardVisualStyle = If(Palette = CardPaletteType.Secondary, CardVisualStyle.Secondary, CardVisualStyle.Default)
            _painter.Draw(canvas, ctx, rPx, dpi, style)
        End Sub


        ''' <summary>
        ''' NaN, infinite, zero and negative values become 1.0. Finite values below 1 are raised
        ''' too, so 0.75 becomes 1.0.
        ''' </summary>
        Private Shared Sub NormalizeDpi(ByRef dpi As Single)
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F
            If dpi < 1.0F Then dpi = 1.0F
        End Sub

        ''' <summary>
        ''' Later calls do nothing, and Draw returns early afterwards. Painter exceptions go to
        ''' DRAVOLIOExceptionSilencer.Swallow.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                _painter.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

        End Sub
    End Class

End Namespace
