' Draws horizontal hairlines between consecutive visible list rows, using the list theme's
' BorderHairline colour. For each visible row that has a following row, it asks the caller's
' predicate whether either neighbour is active. It then picks a fainter or slightly stronger alpha
' and draws the line at that row's bottom edge. A single paint, changed only in colour, is reused
' for every line, and each line spans the content width minus a dpi-scaled inset on each side.
Imports System.Runtime.CompilerServices
Imports SkiaSharp
Imports JalriRex.Values
Imports JalriRex.General
Imports JalriRex.Architecture
Imports JalriRex.Theming


Namespace JalriRex.Components.ListPopup

    Friend NotInheritable Class ListSeparatorRenderer

        Private Sub New()
        End Sub

        Public Shared Sub DrawBoundaries(canvas As SKCanvas,
                                     ctx As ThemeContext,
                                     contentRect As SKRect,
                                     startIndex As Integer,
                                     rowsToDraw As Integer,
                                     startY As Single,
                                     rowH As Single,
                                     totalItems As Integer,
                                     dpi As Single,
                                     isBoundaryActive As Func(Of Integer, Boolean))
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return
            If contentRect.Width <= 1.0F Then Return
            If contentRect.Height <= 1.0F Then Return
            ' Nothing is drawn for an empty range or an empty list.
            If rowsToDraw <= 0 OrElse totalItems <= 0 Then Return

            dpi = PixelSnap.SafeDpi(dpi)
            rowH = Math.Max(1.0F, rowH)

            Dim theme = ctx.Theme
            If theme Is Nothing Then Return

            Dim listTheme = theme.List
            If listTheme Is Nothing Then Return

            Dim separatorColor = listTheme.Surface.BorderHairline
            ' A fully transparent hairline colour skips all the work below.
            If separatorColor.Alpha <= 0 Then Return

            ' The stroke is 1 unit per dpi factor, with a minimum of 1.
            Dim stroke = Math.Max(1.0F, 1.0F * dpi)

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeJoin = SKStrokeJoin.Round,
                .StrokeWidth = stroke,
                .Shader = Nothing,
                .BlendMode = SKBlendMode.SrcOver
            }
                ' For a positive dpi this works out to 8 × dpi. For example, dpi 1.25 gives 10.
                Dim sidePadding = Math.Max(8.0F * dpi, 8.0F * dpi * 0.9F)
                Dim rightPadding = Math.Max(8.0F * dpi, 8.0F * dpi * 0.9F)

                Dim x1 = PixelSnap.SnapHalf(contentRect.Left + sidePadding)
                Dim x2 = PixelSnap.SnapHalf(contentRect.Right - rightPadding)
                ' Content too narrow for the insets draws no lines.
                If x2 <= x1 Then Return

                ' y tracks the top of the current row, so y + rowH is the boundary between this
                ' row and the next one.
                Dim y = startY

                For rowOffset = 0 To rowsToDraw - 1
                    Dim currentIndex = startIndex + rowOffset
                    ' A negative index ends the loop, and an index past the end of the list ends
                    ' the call.
                    If currentIndex < 0 Then Exit For
                    If currentIndex >= totalItems Then Return

                    ' The last item gets no line below it, so n visible items produce at most n −
                    ' 1 lines.
                    If currentIndex < totalItems - 1 Then
                        Dim nextIndex = currentIndex + 1

                        Dim currentActive = False
                        Dim nextActive = False
                        ' Each neighbour's predicate call is guarded separately, so a throwing
                        ' predicate counts that side as inactive.
                        Try
                            currentActive = isBoundaryActive IsNot Nothing AndAlso isBoundaryActive.Invoke(currentIndex)
                        Catch
                            currentActive = False
                        End Try

                        Try
                            nextActive = isBoundaryActive IsNot Nothing AndAlso isBoundaryActive.Invoke(nextIndex)
                        Catch
                            nextActive = False
                        End Try

                        Dim alpha = ResolveSeparatorAlpha(separatorColor.Alpha, currentActive, nextActive)
                        If alpha > 0 Then
                            Dim color = ResolveSeparatorColor(separatorColor, theme, currentActive, nextActive)
                            paint.Color = color.WithAlpha(alpha)

                            ' The line y is snapped the same way as x1 and x2.
                            Dim lineY = PixelSnap.SnapHalf(y + rowH)
                            canvas.DrawLine(x1, lineY, x2, lineY, paint)
                        End If
                    End If

                    y += rowH
                Next
            End Using
        End Sub

        ''' <summary>
        ''' A line next to an active row keeps 12% of the base alpha, and other lines keep 18%. For
        ''' example, a base alpha of 255 gives 31 or 46.
        ''' </summary>
        Private Shared Function ResolveSeparatorAlpha(baseAlpha As Byte,
                                                      currentActive As Boolean,
                                                      nextActive As Boolean) As Byte
            Dim out As Integer = baseAlpha

            If currentActive OrElse nextActive Then
                out = CInt(Math.Round(out * 0.12F))
            Else
                out = CInt(Math.Round(out * 0.18F))
            End If

            out = Math.Max(0, Math.Min(255, out))
            Return CByte(out)
        End Function

        ''' <summary>
        ''' Returns the base colour unchanged. The theme and the activity flags do not affect the
        ''' colour here.
        ''' </summary>
        Private Shared Function ResolveSeparatorColor(baseColor As SKColor,
                                                      appTheme As IAppTheme,
                                                      currentActive As Boolean,
                                                      nextActive As Boolean) As SKColor
            Return baseColor
        End Function

    End Class
End Namespace
