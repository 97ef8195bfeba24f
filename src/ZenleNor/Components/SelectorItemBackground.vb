' Paints the card surface behind a selector. Draw maps the Palette setting onto the primary or
' secondary card style and passes the rectangle and a corrected dpi to an owned CardPainter.
' Dispose releases that painter once.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Namespace ZenleNor.Components

''' <summary>
''' Card background shell for SelectorItem.
''' </summary>
Friend NotInheritable Class SelectorItemBackground
    Implements IDisposable

    Friend Enum CardPaletteType As Integer
        [Default] = 0
        Secondary = 1
    End Enum

    Friend Property Palette As CardPaletteType = CardPaletteType.Default

    Private ReadOnly _painter As New CardPainter()
    Private _disposed As Boolean

    ''' <summary>
    ''' A missing context throws, while a missing canvas or a rectangle one pixel or smaller is
    ''' ignored.
    ''' </summary>
    Friend Sub Draw(ctx As Theming.JalriRexContext, canvas As SKCanvas, rPx As SKRect, dpi As Single)
        If _disposed Then Return
        If ctx Is Nothing Then Throw New ArgumentNullException(NameOf(ctx))
        If canvas Is Nothing Then Return
        If rPx.IsEmpty Then Return
        If rPx.Width <= 1.0F OrElse rPx.Height <= 1.0F Then Return

        NormalizeDpi(dpi)

        ' Only Secondary selects a different style, and Default or any other value maps to
        ' Primary.
        Dim style As Theming.DRAVOLIOCardVisualStyle =
            If(Palette = CardPaletteType.Secondary,
               Theming.DRAVOLIOCardVisualStyle.Secondary,
               Theming.DRAVOLIOCardVisualStyle.Primary)

        _painter.Draw(canvas, ctx, rPx, dpi, style)
    End Sub

    ''' <summary>
    ''' Any dpi that is not a finite value of at least 1 becomes 1, e.g. 0.75 or NaN both give 1.
    ''' </summary>
    Private Shared Sub NormalizeDpi(ByRef dpi As Single)
        If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F
        If dpi < 1.0F Then dpi = 1.0F
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True

        Try
            _painter.Dispose()
        Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
        End Try
    End Sub

End Class

End Namespace
