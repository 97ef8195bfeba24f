' Holds the splitter's interaction state (hover, dragging, grab offset) along with the tree width
' ratio that pane layout uses, and draws the splitter line and drag grip. HitTest underlies
' UpdateHover, BeginDrag and EndDrag. BeginDrag records where within the splitter the pointer
' grabbed it, UpdateDrag turns the pointer X into a new ratio, and EndDrag clears dragging. Each
' state-changing function returns True only when something visible changed, so the caller can skip
' repaints. The ratio is kept within 0.18 to 0.82 by both the property setter and UpdateDrag.
Imports SkiaSharp
Imports JalriRex.Theming
Imports JalriRex.Values

Namespace JalriRex.Components
    Friend NotInheritable Class DRAVOLIOFileExplorerSplitterController
        Private _treeWidthRatio As Single = 0.30F
        Private _splitGapDip As Single = 8.0F

        Private _isHover As Boolean = False
        Private _isDragging As Boolean = False
        ''' <summary>
        ''' This is the pointer X minus the splitter's center at grab time. Subtracting it during a
        ''' drag stops the splitter from jumping to center itself under the pointer.
        ''' </summary>
        Private _dragOffsetPx As Single = 0.0F

        Public Const SplitterVisualWidthDip As Single = 1.0F
        Public Const SplitterTopInsetDip As Single = 6.0F
        Public Const SplitterBottomInsetDip As Single = 6.0F
        Public Const SplitterHoverSlopDip As Single = 8.0F

        Friend Property TreeWidthRatio As Single
            Get
                Return _treeWidthRatio
            End Get
            Set(value As Single)
                _treeWidthRatio = ClampTreeRatio(value)
            End Set
        End Property

        Friend Property SplitGapDip As Single
            Get
                Return _splitGapDip
            End Get
            Set(value As Single)
                ' A negative, NaN or infinite gap falls back to the 8 dip default.
                If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
                    value = 8.0F
                End If
                _splitGapDip = value
            End Set
        End Property

        Friend ReadOnly Property IsHover As Boolean
            Get
                Return _isHover
            End Get
        End Property

        Friend ReadOnly Property IsDragging As Boolean
            Get
                Return _isDragging
            End Get
        End Property

        Friend Sub ResetInteraction()
            _isHover = False
            _isDragging = False
            _dragOffsetPx = 0.0F
        End Sub

        Friend Sub CancelInteraction()
            ResetInteraction()
        End Sub

        ''' <summary>
        ''' A splitter 1 px or less in either dimension is never hit. The hit area is widened by the
        ''' slop horizontally only. At dpi 1 a splitter spanning X 237 to 247 accepts X 229 to 255
        ''' between its top and bottom.
        ''' </summary>
        Friend Function HitTest(splitterRectPx As SKRect, ptPx As SKPoint, Optional dpi As Single = 1.0F) As Boolean
            If splitterRectPx.Width <= 1.0F OrElse splitterRectPx.Height <= 1.0F Then
                Return False
            End If

            dpi = General.PixelSnap.SafeDpi(dpi)
            Dim slopPx As Single = SplitterHoverSlopDip * dpi
            Dim hitRect As New SKRect(
                splitterRectPx.Left - slopPx,
                splitterRectPx.Top,
                splitterRectPx.Right + slopPx,
                splitterRectPx.Bottom)

            Return hitRect.Contains(ptPx.X, ptPx.Y)
        End Function

        Friend Function UpdateHover(splitterRectPx As SKRect, ptPx As SKPoint, Optional dpi As Single = 1.0F) As Boolean
            ' While dragging, hover is forced on regardless of pointer position, and True is
            ' returned only the first time.
            If _isDragging Then
                If Not _isHover Then
                    _isHover = True
                    Return True
                End If
                Return False
            End If

            Dim newHover As Boolean = HitTest(splitterRectPx, ptPx, dpi)
            If newHover = _isHover Then
                Return False
            End If

            _isHover = newHover
            Return True
        End Function

        Friend Function BeginDrag(splitterRectPx As SKRect, ptPx As SKPoint, Optional dpi As Single = 1.0F) As Boolean
            If Not HitTest(splitterRectPx, ptPx, dpi) Then
                Return False
            End If

            _isDragging = True
            _isHover = True
            ' Example: a splitter spanning 237 to 247 has its middle at 242, so a press at X 239
            ' stores an offset of -3.
            _dragOffsetPx = ptPx.X - splitterRectPx.MidX
            Return True
        End Function

        Friend Function EndDrag(splitterRectPx As SKRect, ptPx As SKPoint, Optional dpi As Single = 1.0F) As Boolean
            If Not _isDragging Then
                Return False
            End If

            _isDragging = False
            ' Hover after release reflects whether the pointer is still over the splitter, so the
            ' highlight goes away when the button is released elsewhere.
            _isHover = HitTest(splitterRectPx, ptPx, dpi)
            Return True
        End Function

        Friend Function UpdateDrag(paneHostRectPx As SKRect, dpi As Single, ptPx As SKPoint) As Boolean
            If Not _isDragging Then
                Return False
            End If
            If paneHostRectPx.Width <= 1.0F OrElse paneHostRectPx.Height <= 1.0F Then
                Return False
            End If

            Dim hostRect As SKRect = paneHostRectPx
            If hostRect.Width <= 1.0F Then
                Return False
            End If

            Dim splitGapPx As Single = Math.Max(0.0F, _splitGapDip * dpi)
            Dim minPaneWidthPx As Single = 160.0F * dpi
            ' Example at dpi 1 with host left 0, width 800, gap 8 and offset -3: a pointer at X
            ' 400 gives 400 + 3 - 0 - 4 = 399. That lies within 160 to 632, so the ratio becomes
            ' 399 / 800 = 0.49875.
            Dim proposedTreeWidth As Single = ptPx.X - _dragOffsetPx - hostRect.Left - splitGapPx * 0.5F

            proposedTreeWidth = Math.Max(minPaneWidthPx, proposedTreeWidth)
            ' When the host is narrower than twice the minimum plus the gap, this upper bound
            ' falls below the lower one and Min wins. ClampTreeRatio then still keeps the ratio in
            ' range.
            proposedTreeWidth = Math.Min(hostRect.Width - minPaneWidthPx - splitGapPx, proposedTreeWidth)

            If hostRect.Width <= 0.0F Then
                Return False
            End If

            Dim newRatio As Single = ClampTreeRatio(proposedTreeWidth / hostRect.Width)
            ' Ratio changes under 0.0001 are ignored, so tiny pointer moves cause no repaint.
            If Math.Abs(newRatio - _treeWidthRatio) < 0.0001F Then
                Return False
            End If

            _treeWidthRatio = newRatio
            Return True
        End Function

        Friend Sub Draw(canvas As SKCanvas,
                        ctx As ThemeContext,
                        dpi As Single,
                        usableRect As SKRect,
                        splitterCenterX As Single)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If usableRect.Width <= 1.0F OrElse usableRect.Height <= 1.0F Then Return
            ' Nothing is drawn while idle. The line appears only on hover or during a drag.
            If Not _isHover AndAlso Not _isDragging Then Return

            ' The line is inset 6 dip from the top and bottom of the usable rect and is skipped
            ' when the rect is too short for that.
            Dim top As Single = usableRect.Top + (SplitterTopInsetDip * dpi)
            Dim bottom As Single = usableRect.Bottom - (SplitterBottomInsetDip * dpi)
            If bottom <= top Then Return

            Dim accent As SKColor
            Dim strokeWidth As Single
            ' A drag uses the brand highlight passed through WithAlpha with 180 and a thicker
            ' stroke. A hover uses the muted text color with 120.
            If _isDragging Then
                accent = ColorMath.WithAlpha(ctx.Theme.Brand.BrandHighlight, 180.0F)
                strokeWidth = Math.Max(1.2F, 1.2F * dpi)
            Else
                accent = ColorMath.WithAlpha(ctx.Theme.TextColors.MutedText, 120.0F)
                strokeWidth = Math.Max(1.0F, 1.1F * dpi)
            End If

            Using splitterPaint As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeWidth = strokeWidth,
                .Color = accent
            }
                Dim lineX As Single = General.PixelSnap.SnapHalf(splitterCenterX)
                canvas.DrawLine(lineX, top, lineX, bottom, splitterPaint)
            End Using

            If _isDragging Then
                ' The grip fill uses 60 percent of the accent's alpha, clamped to 0 to 255 before
                ' the byte conversion.
                Using gripPaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(CByte(Math.Min(255, Math.Max(0, CInt(accent.Alpha * 0.60F)))))
                }
                    Dim gripWidth As Single = 26.0F * dpi
                    Dim gripHeight As Single = 4.0F * dpi
                    Dim gripTop As Single = usableRect.MidY - (gripWidth * 0.5F)

                    ' Draws three pills at -3.5, 0 and +3.5 dip from the splitter center. Each is
                    ' 4 dip across and 26 dip tall, centered vertically on the usable rect, with a
                    ' corner radius of half the 4 dip so the ends are fully round.
                    For index As Integer = -1 To 1
                        Dim centerX As Single = splitterCenterX + (index * (3.5F * dpi))
                        Dim gripRect As New SKRect(
                            centerX - (gripHeight * 0.5F),
                            gripTop,
                            centerX + (gripHeight * 0.5F),
                            gripTop + gripWidth)
                        canvas.DrawRoundRect(gripRect, gripHeight * 0.5F, gripHeight * 0.5F, gripPaint)
                    Next
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Shared by the property setter and UpdateDrag. NaN or infinity becomes 0.3, and any other
        ''' value is clamped into 0.18 to 0.82.
        ''' </summary>
        Private Shared Function ClampTreeRatio(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 0.3F
            End If
            Return Math.Max(0.18F, Math.Min(0.82F, value))
        End Function

    End Class
End Namespace
