' Draws horizontal hairline separators between adjacent visible rows of a list popup, using the
' theme's hairline color at a reduced alpha. The caller supplies a window of rows (start index,
' count, top y and row height) plus an optional predicate that marks rows as active. A line is
' drawn below every row in the window except the last item. Lines beside an active row are fainter
' than the rest.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Components.ListPopup
    ''' <summary>
    ''' Draws hairline separators between list rows.
    ''' Keeps boundary lines low-contrast.
    ''' </summary>
    Friend NotInheritable Class ListSeparatorRenderer

        ''' <summary>
        ''' The class exposes only shared members, and this private constructor blocks
        ''' instantiation.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Draws separator lines between adjacent rows.
        ''' </summary>
        Friend Shared Sub DrawBoundaries(ByVal canvas As SKCanvas,
                                            ByVal ctx As Theming.JalriRexContext,
                                            ByVal contentRect As SKRect,
                                            ByVal startIndex As Integer,
                                            ByVal rowsToDraw As Integer,
                                            ByVal startY As Single,
                                            ByVal rowH As Single,
                                            ByVal totalItems As Integer,
                                            ByVal dpi As Single,
                                            ByVal isBoundaryActive As Func(Of Integer, Boolean))

            ' A missing canvas or context, content of 1 px or less on either axis, or an empty
            ' window draws nothing.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If contentRect.Width <= 1.0F OrElse contentRect.Height <= 1.0F Then Return
            If rowsToDraw <= 0 OrElse totalItems <= 0 Then Return

            dpi = General.PixelSnap.SafeDpi(dpi)
            ' rowH is floored at 1, so y always advances and lines never stack on one spot.
            rowH = Math.Max(1.0F, rowH)

            Dim theme = ctx.Theme
            If theme Is Nothing Then Return

            Dim listTheme = Theming.DRAVOLIOAppThemeContracts.Families(theme).List
            If listTheme Is Nothing Then Return
            Dim separatorColor = listTheme.Surface.BorderHairline
            ' A fully transparent hairline color disables every separator.
            If separatorColor.Alpha <= 0 Then Return

            ' Width scales with dpi as a multiplier and is floored at 1 px.
            Dim strokeWidth As Single = Math.Max(1.0F, 1.0F * dpi)
            Using paint As New SKPaint With {
                .IsAntialias = True, .IsDither = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeCap = SKStrokeCap.Round, .StrokeJoin = SKStrokeJoin.Round,
                .StrokeWidth = strokeWidth,
                .Shader = Nothing, .BlendMode = SKBlendMode.SrcOver}

                ' Both ends use the same formula, the larger of the scaled minimum-inset token and
                ' 8 × dpi × the inner multiplier, so lines are symmetric.
                Dim insetStart As Single = Math.Max(Values.CollectionTokens.SeparatorMinInsetDip * dpi, 8.0F * dpi * Values.CollectionTokens.SeparatorInnerInsetMultiplier)
                Dim insetEnd As Single = Math.Max(Values.CollectionTokens.SeparatorMinInsetDip * dpi, 8.0F * dpi * Values.CollectionTokens.SeparatorInnerInsetMultiplier)
                Dim xLeft As Single = General.PixelSnap.SnapHalf(contentRect.Left + insetStart)
                Dim xRight As Single = General.PixelSnap.SnapHalf(contentRect.Right - insetEnd)
                ' Content too narrow after the insets draws no lines.
                If xRight <= xLeft Then Return

                Dim y As Single = startY
                For i As Integer = 0 To rowsToDraw - 1
                    Dim idx = startIndex + i
                    ' A negative index stops the loop. An index past the end returns, because no
                    ' later row can be valid either.
                    If idx < 0 Then Exit For
                    If idx >= totalItems Then Return

                    ' The last item gets no separator, since it has no following row.
                    If idx < totalItems - 1 Then
                        Dim nextIdx = idx + 1
                        Dim currentRowActive As Boolean = False
                        Dim nextRowActive As Boolean = False
                        ' An exception from the predicate goes to SwallowRenderFallback and the
                        ' row counts as inactive. The loop then continues with the remaining rows.
                        Try
                            currentRowActive = (isBoundaryActive IsNot Nothing AndAlso isBoundaryActive(idx))
                        Catch ex As Exception
                            Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(
                                ex,
                                Nothing,
                                "DrawBoundaries",
                                "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\List\Reusable\ListPopup\ListCore\ListSeparatorRenderer.vb",
                                81)
                            currentRowActive = False
                        End Try

                        Try
                            nextRowActive = (isBoundaryActive IsNot Nothing AndAlso isBoundaryActive(nextIdx))
                        Catch ex As Exception
                            Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(
                                ex,
                                Nothing,
                                "DrawBoundaries",
                                "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\List\Reusable\ListPopup\ListCore\ListSeparatorRenderer.vb",
                                88)
                            nextRowActive = False
                        End Try

                        Dim alpha = ResolveSeparatorAlpha(separatorColor.Alpha, currentRowActive, nextRowActive)
                        If alpha > 0 Then
                            Dim color = ResolveSeparatorColor(separatorColor, theme, currentRowActive, nextRowActive)
                            paint.Color = color.WithAlpha(alpha)
                            ' The line sits on the bottom edge of the current row, y + rowH.
                            Dim y1 = General.PixelSnap.SnapHalf(y + rowH)
                            canvas.DrawLine(xLeft, y1, xRight, y1, paint)
                        End If
                    End If
                    y += rowH
                Next
            End Using
        End Sub

        Private Shared Function ResolveSeparatorAlpha(ByVal baseAlpha As Byte,
                                                      ByVal currentActive As Boolean,
                                                      ByVal nextActive As Boolean) As Byte
            ' Example: with base alpha 255, a quiet boundary gets CInt(45.9) = 46, and a boundary
            ' touching an active row gets CInt(30.6) = 31.
            Dim alpha = CInt(baseAlpha)
            If currentActive OrElse nextActive Then
                alpha = CInt(alpha * 0.12F)
            Else
                alpha = CInt(alpha * 0.18F)
            End If
            alpha = Math.Max(0, Math.Min(255, alpha))
            Return CByte(alpha)
        End Function

        ''' <summary>
        ''' Returns baseColor unchanged for every input, so only the alpha reflects activity.
        ''' </summary>
        Private Shared Function ResolveSeparatorColor(ByVal baseColor As SKColor,
                                                      ByVal appTheme As Theming.IMASAppTheme,
                                                      ByVal currentActive As Boolean,
                                                      ByVal nextActive As Boolean) As SKColor
            ' Keep the separator structurally quiet. Interaction is communicated by
            ' the owner shell's border/ring, not by dragging the list linework itself
            ' toward the active theme accent.
            Return baseColor
        End Function

    End Class

End Namespace
