' Draws a read-only metric card and works out both its size and its inner layout. Setters and the
' fluent With/Set methods normalize input through the policy type and skip unchanged values. Text
' and compactness changes also request a layout refresh, and every change invalidates the visual.
' Render snaps the bounds and builds a DRAVOLIOMetricCardLayoutPlan from a responsive profile plus
' the card state. It then paints the surface and draws the accent rail, header, body and
' sparkline, in that order, inside the padded content rectangle. The layout plan is an immutable
' set of pixel sizes and visibility flags that its Create method derives from density and
' compactness.
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values

Imports SkiaSharp

Namespace ZenleNor.Components

    ''' <summary>
    ''' DRAVOLIOMetricCard renders one compact KPI pulse: bounded card surface, contextual title,
    ''' tone-aware metric value, optional trend pill, optional secondary caption, and an
    ''' optional bounded sparkline preview.
    ''' It consumes density, responsive layout, theme tokens, pixel snapping, visual primitives,
    ''' and typography.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOMetricCard
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and shared by every instance. Render hands it to the
        ''' card-surface painter, so the surface follows this component's resolved contract.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOMetricCard))

        ''' <summary>
        ''' Painter owned by this card instance. Only the card surface is drawn through it; the
        ''' rail, pill, text and sparkline are painted directly with SkiaSharp.
        ''' </summary>
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Holds the normalized sparkline samples. SetTrendSamples replaces the whole list, so old
        ''' and new series never mix. Fewer than two samples means no sparkline is laid out or
        ''' drawn.
        ''' </summary>
        Private ReadOnly _sparklineSamples As New List(Of Double)()

        ''' <summary>
        ''' These defaults apply only to a card built with New. Create and the setters replace them
        ''' with policy-normalized values.
        ''' </summary>
        Private _title As String = "Metric"
        Private _valueText As String = "0"
        Private _subtitle As String = String.Empty
        Private _trendText As String = String.Empty
        Private _tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Info
        Private _showTrend As Boolean = True
        Private _isCompact As Boolean
        ''' <summary>
        ''' Padded, pixel-snapped area from the most recent render. Render rewrites it each frame
        ''' before the draw helpers receive it, so between frames it only reflects the previous
        ''' layout.
        ''' </summary>
        Private _contentRect As SKRect = SKRect.Empty

        ''' <summary>
        ''' Sets the backing fields directly, so no layout refresh or invalidation is requested.
        ''' Arguments left as Nothing still pass through the policy normalizers.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing,
                                      Optional valueText As String = Nothing) As DRAVOLIOMetricCard
            Return New DRAVOLIOMetricCard() With {
                ._title = DRAVOLIOMetricCardPolicy.NormalizeTitle(title),
                ._valueText = DRAVOLIOMetricCardPolicy.NormalizeValueText(valueText)
            }
        End Function

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' Each text setter normalizes first and then compares the normalized form
                ' ordinally. Assigning a value that normalizes to the current text therefore does
                ' nothing, not even a repaint.
                Dim normalized As String = DRAVOLIOMetricCardPolicy.NormalizeTitle(value)
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                _title = normalized
                ' Title, value text, subtitle and compactness are the changes reported as
                ' size-affecting. The key string is built from the class name plus the member
                ' name.
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOMetricCard) + ".Title")
                InvalidateVisual()
            End Set
        End Property

        Public Property ValueText As String
            Get
                Return _valueText
            End Get
            Set(value As String)
                Dim normalized As String = DRAVOLIOMetricCardPolicy.NormalizeValueText(value)
                If String.Equals(_valueText, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                _valueText = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOMetricCard) + ".ValueText")
                InvalidateVisual()
            End Set
        End Property

        Public Property Subtitle As String
            Get
                Return _subtitle
            End Get
            Set(value As String)
                Dim normalized As String = DRAVOLIOMetricCardPolicy.NormalizeSubtitle(value)
                If String.Equals(_subtitle, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                _subtitle = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOMetricCard) + ".Subtitle")
                InvalidateVisual()
            End Set
        End Property

        Public Property TrendText As String
            Get
                Return _trendText
            End Get
            Set(value As String)
                Dim normalized As String = DRAVOLIOMetricCardPolicy.NormalizeTrendText(value)
                If String.Equals(_trendText, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                ' Trend text only repaints: MeasureIntrinsicSize does not read it. Whether the
                ' pill fits is decided on each render by the layout plan.
                _trendText = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property Tone As DRAVOLIOToastTone
            Get
                Return _tone
            End Get
            Set(value As DRAVOLIOToastTone)
                ' The tone is normalized before the comparison, so a value the policy maps to the
                ' current tone causes no repaint.
                Dim normalized As DRAVOLIOToastTone = DRAVOLIOMetricCardPolicy.NormalizeTone(value)
                If _tone = normalized Then
                    Return
                End If

                _tone = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property ShowTrend As Boolean
            Get
                Return _showTrend
            End Get
            Set(value As Boolean)
                If _showTrend = value Then
                    Return
                End If

                _showTrend = value
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Compactness switches MeasureIntrinsicSize between the compact and the preferred height
        ''' token. That is why this setter requests a layout refresh as well as a repaint.
        ''' </summary>
        Public Property IsCompact As Boolean
            Get
                Return _isCompact
            End Get
            Set(value As Boolean)
                If _isCompact = value Then
                    Return
                End If

                _isCompact = value
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOMetricCard) + ".IsCompact")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Two samples is the minimum for a line. The same threshold gates the sparkline in the
        ''' layout plan and again in DrawSparkline.
        ''' </summary>
        Public ReadOnly Property HasTrendSamples As Boolean
            Get
                Return _sparklineSamples.Count >= 2
            End Get
        End Property

        ''' <summary>
        ''' Replaces all five fields in one step without per-field equality checks, so it always
        ''' requests one layout refresh and one repaint, even when nothing changed. An omitted
        ''' subtitle or trend text is normalized from Nothing and overwrites any earlier value, and
        ''' the tone is normalized from Info when omitted.
        ''' </summary>
        Public Function SetMetric(title As String,
                                  valueText As String,
                                  Optional subtitle As String = Nothing,
                                  Optional trendText As String = Nothing,
                                  Optional tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Info) As DRAVOLIOMetricCard
            _title = DRAVOLIOMetricCardPolicy.NormalizeTitle(title)
            _valueText = DRAVOLIOMetricCardPolicy.NormalizeValueText(valueText)
            _subtitle = DRAVOLIOMetricCardPolicy.NormalizeSubtitle(subtitle)
            _trendText = DRAVOLIOMetricCardPolicy.NormalizeTrendText(trendText)
            _tone = DRAVOLIOMetricCardPolicy.NormalizeTone(tone)

            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOMetricCard) + ".SetMetric")
            InvalidateVisual()
            Return Me
        End Function

        Public Function SetMetricValue(value As Double,
                                       Optional suffix As String = Nothing) As DRAVOLIOMetricCard
            ' Goes through the ValueText setter, so an unchanged formatted result triggers no
            ' refresh. Formatting of the number and handling of the suffix are left to the policy.
            ValueText = DRAVOLIOMetricCardPolicy.BuildFormattedValue(value, suffix)
            Return Me
        End Function

        ''' <summary>
        ''' Input is normalized by the policy before it is stored. A repaint is requested even when
        ''' the new series equals the old one.
        ''' </summary>
        Public Function SetTrendSamples(samples As IEnumerable(Of Double)) As DRAVOLIOMetricCard
            _sparklineSamples.Clear()
            _sparklineSamples.AddRange(DRAVOLIOMetricCardPolicy.NormalizeSparklineSamples(samples))
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Returns early on an empty list, so clearing twice does not repaint.
        ''' </summary>
        Public Function ClearTrendSamples() As DRAVOLIOMetricCard
            If _sparklineSamples.Count = 0 Then
                Return Me
            End If

            _sparklineSamples.Clear()
            InvalidateVisual()
            Return Me
        End Function

        Public Function WithTitle(value As String) As DRAVOLIOMetricCard
            Title = value
            Return Me
        End Function

        Public Function WithValueText(value As String) As DRAVOLIOMetricCard
            ValueText = value
            Return Me
        End Function

        Public Function WithSubtitle(value As String) As DRAVOLIOMetricCard
            Subtitle = value
            Return Me
        End Function

        ''' <summary>
        ''' The tone is always assigned, so calling WithTrend(text) without a tone sets the tone
        ''' from Info and drops any earlier tone. Pass the tone explicitly to keep it.
        ''' </summary>
        Public Function WithTrend(value As String,
                                  Optional tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Info) As DRAVOLIOMetricCard
            TrendText = value
            Me.Tone = tone
            Return Me
        End Function

        Public Function WithTone(value As DRAVOLIOToastTone) As DRAVOLIOMetricCard
            Tone = value
            Return Me
        End Function

        Public Function WithTrendVisible(value As Boolean) As DRAVOLIOMetricCard
            ShowTrend = value
            Return Me
        End Function

        Public Function WithCompact(value As Boolean) As DRAVOLIOMetricCard
            IsCompact = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOMetricCard
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Both layout queries re-run the full intrinsic measurement with the current SizeIntent.
        ''' The preferred and minimum sizes come from the same result type.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize _
            Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize _
            Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' A null layout context still yields a size context through EnsureContext, so both layout
        ''' queries can measure without one.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Measures from tokens only, so the text never changes the result. Width starts at the
        ''' preferred token, height depends on compactness, and the minimum comes from the contract
        ''' tokens. The resolver then applies the size intent and lets both axes grow.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext,
                                             intent As DRAVOLIOSize) As DRAVOLIOSizeResult _
            Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim preferredHeightDip As Single = If(_isCompact, MetricCardTokens.CompactHeightDip, MetricCardTokens.PreferredHeightDip)
            Dim preferred As New SKSize(MetricCardTokens.PreferredWidthDip, preferredHeightDip)
            Dim min As New SKSize(MetricCardTokens.ContractMinWidthDip, MetricCardTokens.ContractMinHeightDip)
            ' Height has no upper bound, while width is capped by the max-width token.
            Dim max As New SKSize(MetricCardTokens.MaxWidthDip, Single.PositiveInfinity)

            Return DRAVOLIOSizeResolver.FromMeasured(
                preferred,
                min,
                max,
                intent,
                sizeContext,
                canGrowWidth:=True,
                canGrowHeight:=True)
        End Function

        ''' <summary>
        ''' Draws in device pixels. Each guard returns before anything is painted, so a card that is
        ''' too small after snapping shows nothing rather than a partial surface.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas,
                                       ctx As JalriRexContext,
                                       pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Bounds of one pixel or less are rejected both before and after snapping, because
            ' snapping can shrink a small rect below that.
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim snappedBounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If snappedBounds.Width <= 1.0F OrElse snappedBounds.Height <= 1.0F Then Return

            ' The plan is rebuilt every frame from a responsive profile for the snapped bounds.
            ' Hiding of the header, pill, subtitle and sparkline therefore follows the space
            ' actually given, not the measured size.
            Dim layout As DRAVOLIOMetricCardLayoutPlan =
                DRAVOLIOMetricCardLayoutPlan.Create(
                    DRAVOLIOResponsiveLayoutResolver.FromTheme(
                        ctx,
                        snappedBounds,
                        SizeIntent,
                        DRAVOLIOMetricCardLayoutPlan.Thresholds),
                    _isCompact,
                    _showTrend,
                    _trendText,
                    _subtitle,
                    _sparklineSamples.Count)

            ' The surface covers the full snapped bounds, before padding, in the Secondary card
            ' style.
            _primitives.DrawCardSurface(
                canvas,
                ctx,
                snappedBounds,
                dpi,
                _contract,
                DRAVOLIOCardVisualStyle.Secondary)

            ' Padding comes from the plan, and the result is snapped again so the text and the
            ' rail start on whole pixels. A padding larger than half the card gives an empty or
            ' inverted rect, which the next check rejects.
            _contentRect =
                PixelSnap.SnapRect(Inset(snappedBounds, layout.PaddingPx), dpi)
            If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then Return

            ' The tone color and the reading direction are resolved once here and passed to the
            ' draw helpers.
            Dim toneColor As SKColor = DRAVOLIOMetricCardPolicy.ResolveToneColor(ctx, _tone)
            Dim isRtl As Boolean = DRAVOLIOMetricCardPolicy.ResolveRightToLeft()

            ' Order matters because later calls paint over earlier ones. The sparkline, drawn last
            ' along the content bottom, sits on top of any body text it reaches.
            DrawAccentRail(canvas, _contentRect, layout, toneColor, isRtl)
            DrawHeader(canvas, ctx, _contentRect, layout, toneColor, isRtl)
            DrawBody(canvas, ctx, _contentRect, layout, toneColor, isRtl)
            If layout.ShowSparkline Then
                DrawSparkline(canvas, _contentRect, layout, toneColor)
            End If
        End Sub

        ''' <summary>
        ''' Draws a vertical bar at the leading edge of the content: on the left for left-to-right
        ''' text, on the right for right-to-left.
        ''' </summary>
        Private Sub DrawAccentRail(canvas As SKCanvas,
                                   content As SKRect,
                                   plan As DRAVOLIOMetricCardLayoutPlan,
                                   toneColor As SKColor,
                                   isRtl As Boolean)
            Dim railWidth As Single = plan.AccentRailWidthPx
            ' A zero width from the plan switches the rail off.
            If railWidth <= 0.0F Then Return

            ' The rail is shortened by 2 units at the top and at the bottom, scaled by plan.Dpi,
            ' so its rounded ends stay clear of the content edges.
            Dim railRect As SKRect
            If isRtl Then
                railRect =
                    New SKRect(
                        content.Right - railWidth,
                        content.Top + 2.0F * plan.Dpi,
                        content.Right,
                        content.Bottom - 2.0F * plan.Dpi)
            Else
                railRect =
                    New SKRect(
                        content.Left,
                        content.Top + 2.0F * plan.Dpi,
                        content.Left + railWidth,
                        content.Bottom - 2.0F * plan.Dpi)
            End If

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = toneColor.WithAlpha(MetricCardTokens.AccentAlpha)
            }
                ' The corner radius is half the rail width, which gives fully rounded ends. For
                ' example, a 4 px rail gets 2 px radii.
                canvas.DrawRoundRect(
                    railRect,
                    railWidth * 0.5F,
                    railWidth * 0.5F,
                    paint)
            End Using
        End Sub

        Private Sub DrawHeader(canvas As SKCanvas,
                               ctx As JalriRexContext,
                               content As SKRect,
                               plan As DRAVOLIOMetricCardLayoutPlan,
                               toneColor As SKColor,
                               isRtl As Boolean)
            ' In Collapsed mode the plan hides the header and gives it zero height, so the body
            ' moves up to the content top.
            If Not plan.ShowHeader OrElse plan.HeaderHeightPx <= 0.0F Then Return

            ' The header spans the content width minus the text inset on each side, with its
            ' height taken from the plan.
            Dim textInset As Single = plan.TextInsetPx
            Dim headerRect As New SKRect(
                content.Left + textInset,
                content.Top,
                content.Right - textInset,
                content.Top + plan.HeaderHeightPx)

            Dim titleRect As SKRect = headerRect
            ' The pill sits at the trailing end of the header, and the title takes what is left
            ' minus an 8-unit gap. For example, LTR with a 200 px header, a 60 px pill and Dpi 1
            ' leaves the title 132 px.
            If plan.ShowTrendPill Then
                Dim pillWidth As Single = ResolveTrendPillWidth(plan)
                Dim pillRect As SKRect
                If isRtl Then
                    pillRect = New SKRect(
                        headerRect.Left,
                        headerRect.Top,
                        headerRect.Left + pillWidth,
                        headerRect.Top + plan.TrendPillHeightPx)
                    titleRect = New SKRect(
                        pillRect.Right + 8.0F * plan.Dpi,
                        headerRect.Top,
                        headerRect.Right,
                        headerRect.Bottom)
                Else
                    pillRect = New SKRect(
                        headerRect.Right - pillWidth,
                        headerRect.Top,
                        headerRect.Right,
                        headerRect.Top + plan.TrendPillHeightPx)
                    titleRect = New SKRect(
                        headerRect.Left,
                        headerRect.Top,
                        pillRect.Left - 8.0F * plan.Dpi,
                        headerRect.Bottom)
                End If

                ' The pill is drawn before the title. Its height is the plan's pill height rather
                ' than the header height, so it is aligned to the top of the header.
                DrawTrendPill(canvas, ctx, pillRect, plan, toneColor)
            End If

            ' The title is drawn as a single line in the Small style, aligned to the leading edge
            ' for the reading direction.
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                _title,
                titleRect,
                plan.Dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                DRAVOLIOMetricCardPolicy.ResolveTitleColor(ctx),
                If(isRtl, TypographyTextPrimitives.TextAlign.Right,
                    TypographyTextPrimitives.TextAlign.Left))
        End Sub

        ''' <summary>
        ''' Estimates the pill width as the character count (at least 2) times 6.6 units, scaled by
        ''' content scale, plus 22 units. For example, "+12%" at Dpi 1 with scales of 1 gives 4 ×
        ''' 6.6 + 22 = 48.4 px.
        ''' </summary>
        Private Function ResolveTrendPillWidth(plan As DRAVOLIOMetricCardLayoutPlan) As Single
            Dim normalized As String = DRAVOLIOMetricCardPolicy.NormalizeTrendText(_trendText)
            Dim estimated As Single =
                Math.Max(2, normalized.Length) * 6.6F * plan.Dpi *
                plan.ResponsiveProfile.ContentScale + 22.0F * plan.Dpi
            ' The estimate is capped at 118 units times chrome scale, but the plan minimum is
            ' applied last. A minimum above that cap therefore still sets the width.
            Return Math.Max(
                plan.TrendPillMinWidthPx,
                Math.Min(estimated, 118.0F * plan.Dpi * plan.ResponsiveProfile.ChromeScale))
        End Function

        ''' <summary>
        ''' Paints the fill first, then a border stroke, then the centered trend text in the Micro
        ''' style.
        ''' </summary>
        Private Sub DrawTrendPill(canvas As SKCanvas,
                                  ctx As JalriRexContext,
                                  rect As SKRect,
                                  plan As DRAVOLIOMetricCardLayoutPlan,
                                  toneColor As SKColor)
            Dim radius As Single = plan.TrendPillRadiusPx
            Using fillPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = toneColor.WithAlpha(MetricCardTokens.PillFillAlpha)
            }
                canvas.DrawRoundRect(rect, radius, radius, fillPaint)
            End Using

            Using borderPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, plan.Dpi),
                .Color = toneColor.WithAlpha(CByte(Math.Min(255, 74)))
            }
                ' The border rect is inset by half a unit so the stroke stays inside the pill. The
                ' radius shrinks by the same amount to follow the inset and never drops below 1
                ' px.
                canvas.DrawRoundRect(
                    Inset(rect, 0.5F * plan.Dpi),
                    Math.Max(1.0F, radius - 0.5F * plan.Dpi),
                    Math.Max(1.0F, radius - 0.5F * plan.Dpi),
                    borderPaint)
            End Using

            ' The text box is the pill inset by 8 units on every side.
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                _trendText,
                Inset(rect, 8.0F * plan.Dpi),
                plan.Dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                toneColor.WithAlpha(MetricCardTokens.TrendTextAlpha),
                TypographyTextPrimitives.TextAlign.Center)
        End Sub

        Private Sub DrawBody(canvas As SKCanvas,
                             ctx As JalriRexContext,
                             content As SKRect,
                             plan As DRAVOLIOMetricCardLayoutPlan,
                             toneColor As SKColor,
                             isRtl As Boolean)
            Dim textInset As Single = plan.TextInsetPx
            ' The body top is the content top plus the header height plus the gap. With a
            ' collapsed header, only the gap remains.
            Dim bodyTop As Single = content.Top + plan.HeaderHeightPx + plan.BodyGapPx
            Dim valueRect As New SKRect(
                content.Left + textInset,
                bodyTop,
                content.Right - textInset,
                bodyTop + plan.ValueHeightPx)
            ' The subtitle height is zero when the plan hides the subtitle. This leaves a
            ' zero-height rect whose MidY sits just under the value line.
            Dim subtitleRect As New SKRect(
                content.Left + textInset,
                valueRect.Bottom + 2.0F * plan.Dpi,
                content.Right - textInset,
                valueRect.Bottom + 2.0F * plan.Dpi + plan.SubtitleHeightPx)

            Dim align As TypographyTextPrimitives.TextAlign =
                If(isRtl, TypographyTextPrimitives.TextAlign.Right,
                   TypographyTextPrimitives.TextAlign.Left)

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                _valueText,
                valueRect,
                plan.Dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Title,
                DRAVOLIOMetricCardPolicy.ResolveValueColor(ctx),
                align)

            If plan.ShowSubtitle Then
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    _subtitle,
                    subtitleRect,
                    plan.Dpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                    DRAVOLIOMetricCardPolicy.ResolveSubtitleColor(ctx),
                    align)
            End If

            ' The marker is a faint tinted dot at the trailing edge of the subtitle line. It is
            ' shown whenever the layout is not compact, whether or not a subtitle exists.
            If plan.ShowAccentMarker Then
                Using markerPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = toneColor.WithAlpha(CByte(28))
                }
                    ' The marker size scales with density and chrome. For example, Dpi 1.5 with
                    ' chrome scale 1 gives a 12 px circle.
                    Dim markerSize As Single = 8.0F * plan.Dpi * plan.ResponsiveProfile.ChromeScale
                    Dim markerRect As New SKRect(
                        content.Right - textInset - markerSize,
                        subtitleRect.MidY - markerSize * 0.5F,
                        content.Right - textInset,
                        subtitleRect.MidY + markerSize * 0.5F)
                    ' For right-to-left text the marker moves to the left edge, mirroring the
                    ' default right-side position.
                    If isRtl Then
                        markerRect = New SKRect(
                            content.Left + textInset,
                            subtitleRect.MidY - markerSize * 0.5F,
                            content.Left + textInset + markerSize,
                            subtitleRect.MidY + markerSize * 0.5F)
                    End If
                    canvas.DrawOval(markerRect, markerPaint)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Draws a filled area with a stroked line on top, across a band at the bottom of the
        ''' content. Samples are scaled so the lowest touches the band bottom and the highest
        ''' touches its top.
        ''' </summary>
        Private Sub DrawSparkline(canvas As SKCanvas,
                                  content As SKRect,
                                  plan As DRAVOLIOMetricCardLayoutPlan,
                                  toneColor As SKColor)
            ' Re-checks the sample count so the per-index x factor below never divides by zero,
            ' and skips drawing when the band has no height.
            If _sparklineSamples.Count < 2 OrElse plan.SparklineHeightPx <= 0.0F Then Return

            Dim textInset As Single = plan.TextInsetPx
            Dim height As Single = plan.SparklineHeightPx
            Dim sparkRect As New SKRect(
                content.Left + textInset,
                content.Bottom - height,
                content.Right - textInset,
                content.Bottom)
            ' Bands narrower than 8 px or shorter than 4 px are skipped.
            If sparkRect.Width <= 8.0F OrElse sparkRect.Height <= 4.0F Then Return

            ' A single pass finds the minimum and maximum used to map every sample into the range
            ' 0 to 1.
            Dim minValue As Double = _sparklineSamples(0)
            Dim maxValue As Double = _sparklineSamples(0)
            For Each sample As Double In _sparklineSamples
                If sample < minValue Then minValue = sample
                If sample > maxValue Then maxValue = sample
            Next
            ' A flat series would give a zero range. The 0.0001 floor avoids dividing by zero and
            ' puts every point on the bottom edge; for example, samples 3, 3, 3 all map to 0.
            Dim valueRange As Double = Math.Max(0.0001, maxValue - minValue)

            Using linePath As New SKPath(),
                    fillPath As New SKPath()
                ' Samples are spaced evenly by index. For example, [2, 5, 3] in a 100 px band
                ' gives x at 0, 50 and 100 px, with normalized values 0, 1 and 0.33.
                For index As Integer = 0 To _sparklineSamples.Count - 1
                    Dim xFactor As Single =
                        CSng(index) / CSng(_sparklineSamples.Count - 1)
                    Dim x As Single = sparkRect.Left + xFactor * sparkRect.Width
                    Dim normal As Single =
                        CSng((_sparklineSamples(index) - minValue) / valueRange)
                    ' Skia's y axis grows downward, so higher values are measured up from the band
                    ' bottom.
                    Dim y As Single = sparkRect.Bottom - normal * sparkRect.Height
                    ' The fill path starts on the baseline under the first point. After tracing
                    ' the samples it drops to the bottom-right corner, so closing it encloses the
                    ' area under the line.
                    If index = 0 Then
                        linePath.MoveTo(x, y)
                        fillPath.MoveTo(x, sparkRect.Bottom)
                        fillPath.LineTo(x, y)
                    Else
                        linePath.LineTo(x, y)
                        fillPath.LineTo(x, y)
                    End If
                Next

                ' The last sample's x equals sparkRect.Right, so this segment runs straight down
                ' to the baseline.
                fillPath.LineTo(sparkRect.Right, sparkRect.Bottom)
                fillPath.Close()

                ' The fill is painted before the stroke so the line stays visible on top of it.
                Using fillPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = toneColor.WithAlpha(MetricCardTokens.SparklineFillAlpha)
                }
                    canvas.DrawPath(fillPath, fillPaint)
                End Using

                Using linePaint As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.35F * plan.Dpi, 1.0F),
                    .StrokeCap = SKStrokeCap.Round,
                    .StrokeJoin = SKStrokeJoin.Round,
                    .Color = toneColor.WithAlpha(MetricCardTokens.SparklineAlpha)
                }
                    canvas.DrawPath(linePath, linePaint)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Shrinks a rect by the same amount on all four sides; for example, an inset of 10 on
        ''' (0,0,100,50) gives (10,10,90,40). A large inset yields an inverted rect, which Render
        ''' rejects for the content area through its width and height check.
        ''' </summary>
        Private Shared Function Inset(rect As SKRect,
                                      insetPx As Single) As SKRect
            Return New SKRect(
                rect.Left + insetPx,
                rect.Top + insetPx,
                rect.Right - insetPx,
                rect.Bottom - insetPx)
        End Function

        ''' <summary>
        ''' The card is display-only and asks for neither keyboard nor pointer focus.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return False
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Returns the default manifest; none of this instance's state goes into it.
        ''' </summary>
        Friend Function CreateMetricCardReadinessManifest() As DRAVOLIOMetricCardReadinessManifest
            Return DRAVOLIOMetricCardReadinessManifest.CreateDefault()
        End Function

    End Class

    ''' <summary>
    ''' Per-render layout holding pixel sizes and visibility flags, computed once by Create and read
    ''' by the card's draw helpers. The constructor clamps each size, so readers never see NaN,
    ''' infinity or negative values.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMetricCardLayoutPlan
        Private _ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Private _Mode As DRAVOLIOResponsiveLayoutMode
        Private _Dpi As Single
        Private _PaddingPx As Single
        Private _TextInsetPx As Single
        Private _HeaderHeightPx As Single
        Private _BodyGapPx As Single
        Private _ValueHeightPx As Single
        Private _SubtitleHeightPx As Single
        Private _SparklineHeightPx As Single
        Private _AccentRailWidthPx As Single
        Private _TrendPillHeightPx As Single
        Private _TrendPillMinWidthPx As Single
        Private _TrendPillRadiusPx As Single
        Private _ShowHeader As Boolean
        Private _ShowTrendPill As Boolean
        Private _ShowSubtitle As Boolean
        Private _ShowSparkline As Boolean
        Private _ShowAccentMarker As Boolean

        ''' <summary>
        ''' Shared thresholds that start with the card's preferred width and height tokens. Render
        ''' passes this same set to the responsive resolver, and the null-profile fallback uses it
        ''' too.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds =
            New DRAVOLIOResponsiveLayoutThresholds(
                MetricCardTokens.PreferredWidthDip, MetricCardTokens.PreferredHeightDip,
                240.0F, 116.0F,
                180.0F, 84.0F,
                128.0F, 58.0F)

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
            Get
                Return _ResponsiveProfile
            End Get
        End Property

        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
            Get
                Return _Mode
            End Get
        End Property

        Friend ReadOnly Property Dpi As Single
            Get
                Return _Dpi
            End Get
        End Property

        Friend ReadOnly Property PaddingPx As Single
            Get
                Return _PaddingPx
            End Get
        End Property

        Friend ReadOnly Property TextInsetPx As Single
            Get
                Return _TextInsetPx
            End Get
        End Property

        Friend ReadOnly Property HeaderHeightPx As Single
            Get
                Return _HeaderHeightPx
            End Get
        End Property

        Friend ReadOnly Property BodyGapPx As Single
            Get
                Return _BodyGapPx
            End Get
        End Property

        Friend ReadOnly Property ValueHeightPx As Single
            Get
                Return _ValueHeightPx
            End Get
        End Property

        Friend ReadOnly Property SubtitleHeightPx As Single
            Get
                Return _SubtitleHeightPx
            End Get
        End Property

        Friend ReadOnly Property SparklineHeightPx As Single
            Get
                Return _SparklineHeightPx
            End Get
        End Property

        Friend ReadOnly Property AccentRailWidthPx As Single
            Get
                Return _AccentRailWidthPx
            End Get
        End Property

        Friend ReadOnly Property TrendPillHeightPx As Single
            Get
                Return _TrendPillHeightPx
            End Get
        End Property

        Friend ReadOnly Property TrendPillMinWidthPx As Single
            Get
                Return _TrendPillMinWidthPx
            End Get
        End Property

        Friend ReadOnly Property TrendPillRadiusPx As Single
            Get
                Return _TrendPillRadiusPx
            End Get
        End Property

        Friend ReadOnly Property ShowHeader As Boolean
            Get
                Return _ShowHeader
            End Get
        End Property

        Friend ReadOnly Property ShowTrendPill As Boolean
            Get
                Return _ShowTrendPill
            End Get
        End Property

        Friend ReadOnly Property ShowSubtitle As Boolean
            Get
                Return _ShowSubtitle
            End Get
        End Property

        Friend ReadOnly Property ShowSparkline As Boolean
            Get
                Return _ShowSparkline
            End Get
        End Property

        Friend ReadOnly Property ShowAccentMarker As Boolean
            Get
                Return _ShowAccentMarker
            End Get
        End Property

        ''' <summary>
        ''' Private, so Create is the only way to build a plan.
        ''' </summary>
        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                        paddingPx As Single,
                        textInsetPx As Single,
                        headerHeightPx As Single,
                        bodyGapPx As Single,
                        valueHeightPx As Single,
                        subtitleHeightPx As Single,
                        sparklineHeightPx As Single,
                        accentRailWidthPx As Single,
                        trendPillHeightPx As Single,
                        trendPillMinWidthPx As Single,
                        trendPillRadiusPx As Single,
                        showHeader As Boolean,
                        showTrendPill As Boolean,
                        showSubtitle As Boolean,
                        showSparkline As Boolean,
                        showAccentMarker As Boolean)
            ' A null profile is replaced by one resolved from an empty context and an empty size,
            ' the same fallback that Create uses.
            Dim safeProfile As DRAVOLIOResponsiveLayoutProfile =
                If(
                    profile,
                    DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                        DRAVOLIOSizeLayoutIntegrationContext.Empty,
                        SKSize.Empty,
                        DRAVOLIOSize.Default,
                        Thresholds))
            _ResponsiveProfile = safeProfile
            _Mode = safeProfile.Mode
            ' Dpi falls back to 1 when the profile gives NaN, infinity or a non-positive scale,
            ' and it never goes below 0.64.
            _Dpi = Math.Max(0.64F, PositiveOrDefault(safeProfile.DpiScale, 1.0F))
            _PaddingPx = PositiveOrZero(paddingPx)
            _TextInsetPx = PositiveOrZero(textInsetPx)
            _HeaderHeightPx = PositiveOrZero(headerHeightPx)
            _BodyGapPx = PositiveOrZero(bodyGapPx)
            ' The value height is kept at 18 px or more, so the value line always has room even
            ' when the computed height is zero or invalid.
            _ValueHeightPx =
                Math.Max(18.0F, PositiveOrDefault(valueHeightPx, 18.0F))
            _SubtitleHeightPx = PositiveOrZero(subtitleHeightPx)
            _SparklineHeightPx = PositiveOrZero(sparklineHeightPx)
            _AccentRailWidthPx = PositiveOrZero(accentRailWidthPx)
            _TrendPillHeightPx = PositiveOrZero(trendPillHeightPx)
            _TrendPillMinWidthPx = PositiveOrZero(trendPillMinWidthPx)
            _TrendPillRadiusPx = PositiveOrZero(trendPillRadiusPx)
            _ShowHeader = showHeader
            _ShowTrendPill = showTrendPill
            _ShowSubtitle = showSubtitle
            _ShowSparkline = showSparkline
            _ShowAccentMarker = showAccentMarker
        End Sub

        ''' <summary>
        ''' Derives every size as a token in device-independent units times one of three
        ''' multipliers, and turns compactness into visibility flags. An explicit compact request
        ''' and the profile's compact modes have the same effect.
        ''' </summary>
        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile,
                                      isExplicitCompact As Boolean,
                                      showTrend As Boolean,
                                      trendText As String,
                                      subtitle As String,
                                      sparklineSampleCount As Integer) As DRAVOLIOMetricCardLayoutPlan
            Dim safeProfile As DRAVOLIOResponsiveLayoutProfile =
                If(
                    profile,
                    DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                        DRAVOLIOSizeLayoutIntegrationContext.Empty,
                        SKSize.Empty,
                        DRAVOLIOSize.Default,
                        Thresholds))
            ' Each multiplier combines density with one profile scale and is floored at 0.64. For
            ' example, DpiScale 1.5 with ChromeScale 0.8 gives a chrome multiplier of 1.2, while
            ' DpiScale 0.5 with a scale of 1 is raised to 0.64.
            Dim densityScale As Single = Math.Max(0.64F, safeProfile.DpiScale)
            Dim chromeMultiplier As Single =
                Math.Max(0.64F, densityScale * safeProfile.ChromeScale)
            Dim gapMultiplier As Single =
                Math.Max(0.64F, densityScale * safeProfile.GapScale)
            Dim contentMultiplier As Single =
                Math.Max(0.64F, densityScale * safeProfile.ContentScale)
            ' Compact hides the trend pill, sparkline and accent marker. Very compact additionally
            ' tightens the text inset and body gap and hides the subtitle.
            Dim compact As Boolean = isExplicitCompact OrElse safeProfile.IsCompactOrSmaller
            Dim veryCompact As Boolean = safeProfile.IsMinimalOrSmaller
            ' Whether the trend can be shown is decided by the policy from both the ShowTrend flag
            ' and the text.
            Dim normalizedTrendVisible As Boolean =
                DRAVOLIOMetricCardPolicy.NormalizeTrendVisible(showTrend, trendText)
            Dim hasSubtitle As Boolean = Not String.IsNullOrWhiteSpace(subtitle)
            ' Arguments must follow the private constructor's order exactly, since all the sizes
            ' are Single and all the flags Boolean, so a swap still compiles. The trend pill also
            ' needs at least 220 units of available width.
            Return New DRAVOLIOMetricCardLayoutPlan(
                safeProfile,
                MetricCardTokens.PaddingDip * gapMultiplier,
                If(veryCompact, 8.0F, 12.0F) * gapMultiplier,
                If(safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed, 0.0F,
                    MetricCardTokens.HeaderHeightDip * chromeMultiplier),
                If(veryCompact, 3.0F, 8.0F) * gapMultiplier,
                MetricCardTokens.ValueHeightDip * contentMultiplier,
                If(hasSubtitle AndAlso Not veryCompact,
                    MetricCardTokens.SubtitleHeightDip * contentMultiplier, 0.0F),
                If(
                    sparklineSampleCount >= 2 AndAlso Not compact,
                    MetricCardTokens.SparklineHeightDip * contentMultiplier,
                    0.0F),
                MetricCardTokens.AccentRailWidthDip * chromeMultiplier,
                MetricCardTokens.TrendPillHeightDip * chromeMultiplier,
                MetricCardTokens.TrendPillMinWidthDip * chromeMultiplier,
                MetricCardTokens.TrendPillRadiusDip * chromeMultiplier,
                Not (safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed),
                normalizedTrendVisible AndAlso Not compact AndAlso
                    safeProfile.AvailableSizeDip.Width >= 220.0F,
                hasSubtitle AndAlso Not veryCompact,
                sparklineSampleCount >= 2 AndAlso Not compact,
                Not compact)
        End Function

        ''' <summary>
        ''' Used where zero is not usable: NaN, infinity, zero and negative values all take the
        ''' fallback.
        ''' </summary>
        Private Shared Function PositiveOrDefault(value As Single,
                                                  fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse
                    value <= 0.0F Then
                Return fallback
            End If

            Return value
        End Function

        ''' <summary>
        ''' Keeps zero as a valid "off" size; only NaN, infinity and negative values become zero.
        ''' </summary>
        Private Shared Function PositiveOrZero(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse
                    value < 0.0F Then
                Return 0.0F
            End If

            Return value
        End Function
    End Class
End Namespace
