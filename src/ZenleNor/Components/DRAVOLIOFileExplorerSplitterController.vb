' Holds the tree/list splitter's state: its width ratio, its gap, and whether the pointer is
' hovering or dragging. It draws the splitter to match that state. The host feeds pointer
' positions in pixels: UpdateHover on move, BeginDrag on press, UpdateDrag while moving, and
' EndDrag on release. The Boolean results tell the host whether anything changed. UpdateDrag does
' nothing unless BeginDrag succeeded first, and it turns the pointer position into a new clamped
' TreeWidthRatio. Draw reads the same hover and drag flags to choose the line, glow and grip
' styling.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.General

Namespace ZenleNor.Components

    ''' <summary>
    ''' DRAVOLIOFileExplorerSplitterController
    ''' 
    ''' Responsibility
    ''' - Own FileExplorer splitter interaction state and rendering.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFileExplorerSplitterController

        ''' <summary>
        ''' Sizes in device-independent units, multiplied by the sanitized dpi wherever they are
        ''' used.
        ''' </summary>
        Friend Const SplitterVisualWidthDip As Single = 1.0F
        Friend Const SplitterTopInsetDip As Single = 6.0F
        Friend Const SplitterBottomInsetDip As Single = 6.0F
        ''' <summary>
        ''' With zero slop, HitTest accepts only points inside the splitter rect itself.
        ''' </summary>
        Friend Const SplitterHoverSlopDip As Single = 0.0F

        ''' <summary>
        ''' Fraction of the usable pane width given to the tree. Every assignment passes through
        ''' ClampTreeRatio.
        ''' </summary>
        Private _treeWidthRatio As Single = FileBrowserTokens.ExplorerTreeWidthRatio
        Private _splitGapDip As Single = FileBrowserTokens.ExplorerSplitGap
        Private _isHover As Boolean = False
        Private _isDragging As Boolean = False
        ''' <summary>
        ''' Horizontal distance from the splitter's centre to the pointer at BeginDrag. UpdateDrag
        ''' subtracts it so the splitter does not jump under the cursor.
        ''' </summary>
        Private _dragOffsetPx As Single = 0.0F

        Friend Property TreeWidthRatio As Single
            Get
                Return _treeWidthRatio
            End Get
            Set(value As Single)
                ' Out-of-range values are clamped, and NaN or infinity falls back to
                ' ExplorerRatioFallback.
                _treeWidthRatio = ClampTreeRatio(value)
            End Set
        End Property

        Friend Property SplitGapDip As Single
            Get
                Return _splitGapDip
            End Get
            Set(value As Single)
                Dim v As Single = value
                ' NaN, infinite or negative gaps revert to the ExplorerSplitGap token. Zero is
                ' accepted.
                If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v < 0 Then v = FileBrowserTokens.ExplorerSplitGap
                _splitGapDip = v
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

        ''' <summary>
        ''' Clears hover, drag and the grab offset but leaves the ratio and gap unchanged.
        ''' </summary>
        Friend Sub ResetInteraction()
            _isHover = False
            _isDragging = False
            _dragOffsetPx = 0.0F
        End Sub

        Friend Sub CancelInteraction()
            ResetInteraction()
        End Sub

        ''' <summary>
        ''' A rect 1 pixel or less wide or tall never hits. When slop is positive, the rect widens
        ''' horizontally only.
        ''' </summary>
        Friend Function HitTest(splitterRectPx As SKRect, ptPx As SKPoint, Optional dpi As Single = 1.0F) As Boolean
            If splitterRectPx.Width <= 1.0F OrElse splitterRectPx.Height <= 1.0F Then Return False

            dpi = DRAVOLIOResizeInteractionPolicy.SafeDpi(dpi)
            Dim slopPx As Single = Math.Max(0.0F, SplitterHoverSlopDip * dpi)

            Dim sizeRect As New SKRect(splitterRectPx.Left, splitterRectPx.Top, splitterRectPx.Right, splitterRectPx.Bottom)
            If slopPx > 0.0F Then
                sizeRect = New SKRect(sizeRect.Left - slopPx, sizeRect.Top, sizeRect.Right + slopPx, sizeRect.Bottom)
            End If

            Return sizeRect.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' Returns True only when the hover flag actually flips, so the host can redraw just then.
        ''' During a drag, hover is forced on regardless of pointer position.
        ''' </summary>
        Friend Function UpdateHover(splitterRectPx As SKRect, ptPx As SKPoint, Optional dpi As Single = 1.0F) As Boolean
            If _isDragging Then
                If Not _isHover Then
                    _isHover = True
                    Return True
                End If
                Return False
            End If

            Dim newHover As Boolean = HitTest(splitterRectPx, ptPx, dpi)
            If newHover = _isHover Then Return False

            _isHover = newHover
            Return True
        End Function

        ''' <summary>
        ''' Starts a drag only when the press lands on the splitter. It also sets hover so the drag
        ''' styling shows at once.
        ''' </summary>
        Friend Function BeginDrag(splitterRectPx As SKRect, ptPx As SKPoint, Optional dpi As Single = 1.0F) As Boolean
            If Not HitTest(splitterRectPx, ptPx, dpi) Then Return False
            _isDragging = True
            _isHover = True
            ' Example: a splitter spanning 100 to 104 has MidX 102. A press at 103 gives an offset
            ' of 1.
            _dragOffsetPx = ptPx.X - splitterRectPx.MidX
            Return True
        End Function

        Friend Function EndDrag(splitterRectPx As SKRect, ptPx As SKPoint, Optional dpi As Single = 1.0F) As Boolean
            If Not _isDragging Then Return False
            _isDragging = False
            ' Ends the drag and recomputes hover from the release point. It returns False if no
            ' drag was active.
            _isHover = HitTest(splitterRectPx, ptPx, dpi)
            Return True
        End Function

        ''' <summary>
        ''' Needs an active drag and a host rect wider and taller than 1 pixel. It returns True only
        ''' when the stored ratio changes meaningfully.
        ''' </summary>
        Friend Function UpdateDrag(paneHostRectPx As SKRect,
                                   dpi As Single,
                                   ptPx As SKPoint,
                                   Optional layoutScale As Single = 1.0F) As Boolean
            If Not _isDragging Then Return False
            If paneHostRectPx.Width <= 1.0F OrElse paneHostRectPx.Height <= 1.0F Then Return False

            dpi = DRAVOLIOResizeInteractionPolicy.SafeDpi(dpi)
            Dim scaledDpi As Single = dpi * NormalizeLayoutScale(layoutScale)
            Dim splitterWidth As Single = DRAVOLIOFileExplorerLayoutCalculator.ResolveSplitterGripWidthPx(_splitGapDip,
                                                                                                      dpi,
                                                                                                      layoutScale)
            Dim splitterHalfWidth As Single = splitterWidth * 0.5F
            Dim usableWidth As Single = paneHostRectPx.Width - splitterWidth
            Dim minTreeW As Single = DRAVOLIOFileExplorerLayoutCalculator.MinPaneWidthDip * scaledDpi
            If usableWidth <= 1.0F Then Return False

            ' Example: host left 0 and grip width 8 (half 4), with the pointer at 400 and offset
            ' 1. That gives 400 - 1 - 0 - 4 = 395 px of tree. With a usable width of 792, the
            ' ratio is about 0.499 before clamping.
            Dim treeWidth As Single = ptPx.X - _dragOffsetPx - paneHostRectPx.Left - splitterHalfWidth
            treeWidth = Math.Max(minTreeW, treeWidth)
            ' The upper bound is applied last, so when usableWidth is under twice minTreeW the
            ' result can fall below minTreeW.
            treeWidth = Math.Min(usableWidth - minTreeW, treeWidth)

            If usableWidth <= 0.0F Then Return False

            Dim targetRatio As Single = ClampTreeRatio(treeWidth / usableWidth)
            ' Tiny moves that do not count as a meaningful change leave the ratio untouched and
            ' return False, avoiding needless relayouts.
            If Not DRAVOLIOResizeInteractionPolicy.HasMeaningfulRatioChange(_treeWidthRatio, targetRatio) Then Return False

            _treeWidthRatio = targetRatio
            Return True
        End Function

        Friend Sub Draw(canvas As SKCanvas,
                        ctx As JalriRexContext,
                        dpi As Single,
                        usableRect As SKRect,
                        splitterCenterX As Single)
            ' Nothing is drawn without a canvas or context, for a rect 1 pixel or less in either
            ' dimension, or when the top and bottom insets leave no height.
            If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
            If usableRect.Width <= 1.0F OrElse usableRect.Height <= 1.0F Then Exit Sub

            dpi = DRAVOLIOResizeInteractionPolicy.SafeDpi(dpi)
            Dim clipTopPx = usableRect.Top + SplitterTopInsetDip * dpi
            Dim clipBottomPx = usableRect.Bottom - SplitterBottomInsetDip * dpi
            If clipBottomPx <= clipTopPx Then Exit Sub

            ' Snapping to a half pixel keeps a thin line crisp.
            Dim cx As Single = PixelSnap.SnapHalf(splitterCenterX)

            Dim foundation As IJalriRexFoundation = DRAVOLIOAppThemeContracts.Foundation(ctx.Theme)
            Dim hlColor As SKColor = ColorMath.WithAlpha(foundation.Brand.BrandHighlight, 165.0F)
            Dim lineColor As SKColor = ColorMath.WithAlpha(foundation.TextColors.MutedText, 55.0F)
            Dim lineW As Single = Math.Max(1.0F, SplitterVisualWidthDip * dpi)

            ' Drag wins over hover. Dragging uses the highlight at alpha 210 and a thicker line,
            ' hover uses the plain highlight, and idle uses the faint muted line.
            If _isDragging Then
                lineColor = hlColor.WithAlpha(210)
                lineW = Math.Max(1.35F, 1.35F * dpi)
            ElseIf _isHover Then
                lineColor = hlColor
                lineW = Math.Max(1.2F, 1.2F * dpi)
            End If

            If _isHover OrElse _isDragging Then
                ' A soft rounded band behind the line is drawn, wider and stronger while dragging
                ' (7 dip, alpha 42) than on hover (5 dip, alpha 26).
                Dim glowW = If(_isDragging, 7.0F * dpi, 5.0F * dpi)
                Dim glowRect = New SKRect(cx - glowW * 0.5F, clipTopPx, cx + glowW * 0.5F, clipBottomPx)
                Using glowPaint As New SKPaint With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
                    glowPaint.Color = hlColor.WithAlpha(If(_isDragging, CByte(42), CByte(26)))
                    canvas.DrawRoundRect(glowRect, glowW * 0.5F, glowW * 0.5F, glowPaint)
                End Using
            End If

            Using linePaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeCap = SKStrokeCap.Round,
                    .StrokeWidth = lineW,
                    .Color = lineColor
            }
                canvas.DrawLine(cx, clipTopPx, cx, clipBottomPx, linePaint)
            End Using

            If _isHover OrElse _isDragging Then
                Using bg As New SKPaint With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
                    ' The grip dots use the line colour at 72% of its alpha, clamped to 0 to 255.
                    bg.Color = lineColor.WithAlpha(CByte(Math.Min(255, Math.Max(0, CInt(lineColor.Alpha * 0.72F)))))
                    Dim dotH = 24.0F * dpi
                    Dim dotR = Math.Max(2.0F, 2.4F * dpi)
                    Dim dotY = usableRect.MidY - dotH * 0.5F
                    ' Three vertical pills, 24 dip tall and centred on the rect, are placed at -3,
                    ' 0 and +3 dip from the line.
                    For i = -1 To 1
                        Dim dotX As Single = cx + i * (3.0F * dpi)
                        Dim dotRect = New SKRect(dotX - dotR * 0.5F, dotY, dotX + dotR * 0.5F, dotY + dotH)
                        canvas.DrawRoundRect(dotRect, dotR * 0.5F, dotR * 0.5F, bg)
                    Next
                End Using
            End If
        End Sub

        Private Shared Function NormalizeLayoutScale(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            ' Invalid or non-positive scales become 1. Valid ones are clamped to 0.62 to 1.22, so
            ' 2.0 becomes 1.22.
            Return Math.Max(0.62F, Math.Min(1.22F, value))
        End Function

        Private Shared Function ClampTreeRatio(value As Single) As Single
            Dim v = value
            ' NaN or infinity takes the fallback token before the min and max clamp.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then v = FileBrowserTokens.ExplorerRatioFallback
            If v < FileBrowserTokens.ExplorerRatioMin Then v = FileBrowserTokens.ExplorerRatioMin
            If v > FileBrowserTokens.ExplorerRatioMax Then v = FileBrowserTokens.ExplorerRatioMax
            Return v
        End Function

    End Class

End Namespace
