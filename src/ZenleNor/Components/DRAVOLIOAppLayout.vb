' Draws a non-interactive mock of an application shell: a header with a title and mode badge, a
' body split into navigation, content and detail sections, and an optional status bar. The
' property setters normalize input through DRAVOLIOAppLayoutPolicy and return early when nothing
' changed. Changes to the title or to a visibility flag also request a size layout refresh, while
' section and status text only repaint. Layout participants get a size built from fixed
' AppLayoutTokens values, not from the text. Render asks a layout plan for the mode, stores it for
' the header badge and LayoutModeText, then draws the header and the body in that order.
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components
    Public NotInheritable Class DRAVOLIOAppLayout
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type when the class is first initialized and shared by every
        ''' instance; Render passes it to the card surface painter.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOAppLayout))

        ''' <summary>
        ''' One painter per instance, used only for the outer card surface in Render.
        ''' </summary>
        Private ReadOnly _primitives As New Rendering.DRAVOLIOVisualPrimitivesPainter
        ''' <summary>
        ''' The six section fields start with the same strings their setters pass as fallbacks to
        ''' NormalizeSectionTitle and NormalizeSectionText.
        ''' </summary>
        Private _title As String = "App layout"
        Private _navigationTitle As String = "Navigation"
        Private _navigationText As String = "Primary sections and rail context"
        Private _contentTitle As String = "Workspace"
        Private _contentText As String = "Main product content and task surface"
        Private _detailTitle As String = "Details"
        Private _detailText As String = "Preview, inspector, or supporting context"
        Private _statusText As String = "Ready • responsive layout preview"
        Private _showNavigation As Boolean = True
        Private _showDetails As Boolean = True
        Private _showStatusBar As Boolean = True
        ''' <summary>
        ''' Written only by Render from the layout plan, so it holds "Wide" until the first render
        ''' that gets past the padding check, and after that the mode of the latest such render.
        ''' </summary>
        Private _lastMode As String = "Wide"

        ''' <summary>
        ''' The object initializer writes the field directly, so construction goes through title
        ''' normalization but skips the layout refresh and invalidation that the Title setter would
        ''' trigger.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIOAppLayout
            Return New DRAVOLIOAppLayout With {
                ._title = DRAVOLIOAppLayoutPolicy.NormalizeTitle(title)
            }
        End Function

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                Dim normalized = DRAVOLIOAppLayoutPolicy.NormalizeTitle(value)
                ' An ordinal comparison after normalization means a value that normalizes to the
                ' current title causes no refresh or repaint.
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
                _title = normalized
                ' The title is treated as size-affecting, so it asks for a layout pass before the
                ' repaint. The section text setters below only repaint.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAppLayout.Title")
                InvalidateVisual()
            End Set
        End Property

        Public Property NavigationTitle As String
            Get
                Return _navigationTitle
            End Get
            Set(value As String)
                ' Each section setter passes its own default string as the fallback, matching the
                ' field initializers above.
                Dim normalized = DRAVOLIOAppLayoutPolicy.NormalizeSectionTitle(value, "Navigation")
                If String.Equals(_navigationTitle, normalized, StringComparison.Ordinal) Then Return
                _navigationTitle = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property NavigationText As String
            Get
                Return _navigationText
            End Get
            Set(value As String)
                Dim normalized = DRAVOLIOAppLayoutPolicy.NormalizeSectionText(value, "Primary sections and rail context")
                If String.Equals(_navigationText, normalized, StringComparison.Ordinal) Then Return
                _navigationText = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property ContentTitle As String
            Get
                Return _contentTitle
            End Get
            Set(value As String)
                Dim normalized = DRAVOLIOAppLayoutPolicy.NormalizeSectionTitle(value, "Workspace")
                If String.Equals(_contentTitle, normalized, StringComparison.Ordinal) Then Return
                _contentTitle = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property ContentText As String
            Get
                Return _contentText
            End Get
            Set(value As String)
                Dim normalized = DRAVOLIOAppLayoutPolicy.NormalizeSectionText(value, "Main product content and task surface")
                If String.Equals(_contentText, normalized, StringComparison.Ordinal) Then Return
                _contentText = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property DetailTitle As String
            Get
                Return _detailTitle
            End Get
            Set(value As String)
                Dim normalized = DRAVOLIOAppLayoutPolicy.NormalizeSectionTitle(value, "Details")
                If String.Equals(_detailTitle, normalized, StringComparison.Ordinal) Then Return
                _detailTitle = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property DetailText As String
            Get
                Return _detailText
            End Get
            Set(value As String)
                Dim normalized = DRAVOLIOAppLayoutPolicy.NormalizeSectionText(value, "Preview, inspector, or supporting context")
                If String.Equals(_detailText, normalized, StringComparison.Ordinal) Then Return
                _detailText = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property StatusText As String
            Get
                Return _statusText
            End Get
            Set(value As String)
                ' Status text has its own normalizer with no fallback argument, unlike the section
                ' setters.
                Dim normalized = DRAVOLIOAppLayoutPolicy.NormalizeStatusText(value)
                If String.Equals(_statusText, normalized, StringComparison.Ordinal) Then Return
                _statusText = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property ShowNavigation As Boolean
            Get
                Return _showNavigation
            End Get
            Set(value As Boolean)
                If _showNavigation = value Then Return
                _showNavigation = value
                ' Visibility changes the layout, so a size refresh is requested as well as a
                ' repaint. The same pattern holds for ShowDetails and ShowStatusBar.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAppLayout.ShowNavigation")
                InvalidateVisual()
            End Set
        End Property

        Public Property ShowDetails As Boolean
            Get
                Return _showDetails
            End Get
            Set(value As Boolean)
                If _showDetails = value Then Return
                _showDetails = value
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAppLayout.ShowDetails")
                InvalidateVisual()
            End Set
        End Property

        Public Property ShowStatusBar As Boolean
            Get
                Return _showStatusBar
            End Get
            Set(value As Boolean)
                If _showStatusBar = value Then Return
                _showStatusBar = value
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAppLayout.ShowStatusBar")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Reports the mode chosen during the most recent render, not one computed for the current
        ''' bounds.
        ''' </summary>
        Public ReadOnly Property LayoutModeText As String
            Get
                Return _lastMode
            End Get
        End Property

        ''' <summary>
        ''' Built from the preferred-width token and the three visibility flags, so the summary does
        ''' not change with the size the control is actually rendered at.
        ''' </summary>
        Public ReadOnly Property SummaryText As String
            Get
                Return DRAVOLIOAppLayoutPolicy.BuildSummary(AppLayoutTokens.PreferredWidthDip, _showNavigation, _showDetails, _showStatusBar)
            End Get
        End Property

        ''' <summary>
        ''' Goes through both property setters, so normalization and change detection apply, and
        ''' returns Me so calls can be chained.
        ''' </summary>
        Public Function SetNavigation(title As String, text As String) As DRAVOLIOAppLayout
            NavigationTitle = title
            NavigationText = text
            Return Me
        End Function

        Public Function SetContent(title As String, text As String) As DRAVOLIOAppLayout
            ContentTitle = title
            ContentText = text
            Return Me
        End Function

        Public Function SetDetails(title As String, text As String) As DRAVOLIOAppLayout
            DetailTitle = title
            DetailText = text
            Return Me
        End Function

        Public Function WithTitle(value As String) As DRAVOLIOAppLayout
            Title = value
            Return Me
        End Function

        ''' <summary>
        ''' Stores the size intent through the base SetSize and returns Me for chaining.
        ''' MeasureIntrinsicSize and the layout plan read it back as SizeIntent.
        ''' </summary>
        Public Function WithSize(sizeIntent As Layout.DRAVOLIOSize) As DRAVOLIOAppLayout
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Measures with the current SizeIntent and keeps only the desired size from the shared
        ''' result.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        ''' <summary>
        ''' Runs the same measurement as GetPreferredLayoutSize but returns the minimum size, so
        ''' both stay consistent for a given intent.
        ''' </summary>
        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' A missing layout context is replaced by whatever EnsureContext builds from Nothing, so
        ''' measurement never receives a null size context.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            Return If(context Is Nothing, Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing), context.ToSizeContext())
        End Function

        ''' <summary>
        ''' The measured sizes are constants: preferred and minimum come from tokens, and the
        ''' maximum caps the width by a token while leaving the height unbounded. Uniform padding
        ''' from PaddingDip is applied on all four sides, so text and visibility flags never change
        ''' the measured result.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Return DRAVOLIOSizeResolver.FromMeasured(
                New SKSize(AppLayoutTokens.PreferredWidthDip, AppLayoutTokens.PreferredHeightDip),
                New SKSize(AppLayoutTokens.MinWidthDip, AppLayoutTokens.MinHeightDip),
                New SKSize(AppLayoutTokens.MaxWidthDip, Single.PositiveInfinity),
                intent,
                resolvedContext,
                True,
                True,
                New DRAVOLIOLayoutInset(AppLayoutTokens.PaddingDip, AppLayoutTokens.PaddingDip, AppLayoutTokens.PaddingDip, AppLayoutTokens.PaddingDip),
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        ''' <summary>
        ''' Each pass snaps the bounds, builds a plan from the size intent and visibility flags,
        ''' draws the card, insets by the plan padding, and then draws the header and body inside
        ''' that content rect.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' Bounds of one pixel or less in either direction draw nothing, not even the card
            ' surface.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            ' The context DPI is made safe before it is used. This value drives pixel snapping and
            ' the card surface, while dip-based measurements use the plan's MetricDpi.
            Dim dpi = General.PixelSnap.SafeDpi(ctx.Dpi)
            Dim snapped = General.PixelSnap.SnapRect(pixelBounds, dpi)
            ' The plan takes the visibility flags as well as the bounds, and DrawBody reads the
            ' flags back from the plan instead of the fields.
            Dim layoutPlan = DRAVOLIOAppLayoutLayoutPlan.Create(
                ctx,
                snapped,
                SizeIntent,
                _showNavigation,
                _showDetails,
                _showStatusBar)
            ' Every dip token in the header and body is multiplied by this value, not by the
            ' snapped dpi.
            Dim metricDpi = layoutPlan.MetricDpi

            ' The card surface is drawn before the content check, so a control too small for
            ' content still shows its background.
            _primitives.DrawCardSurface(canvas, ctx, snapped, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)

            ' The inset is not clamped, so padding wider than half the bounds gives a negative
            ' width, which the next check rejects.
            Dim content = General.PixelSnap.SnapRect(Inset(snapped, layoutPlan.PaddingPx), dpi)
            ' Returning here also leaves _lastMode unchanged, so LayoutModeText keeps the previous
            ' mode.
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Return

            Dim isRtl = DRAVOLIOAppLayoutPolicy.ResolveRightToLeft()
            Dim accent = DRAVOLIOAppLayoutPolicy.ResolveAccentColor(ctx)

            Dim mode = layoutPlan.ModeText
            ' This is stored before DrawHeader runs because the header badge reads _lastMode, not
            ' the local mode.
            _lastMode = mode

            ' The header is drawn first. DrawBody rebuilds its top edge from the same
            ' HeaderHeightDip token, so the two never overlap.
            DrawHeader(canvas, ctx, content, metricDpi, accent, isRtl)
            DrawBody(canvas, ctx, content, metricDpi, accent, isRtl, mode, layoutPlan)
        End Sub

        Private Sub DrawHeader(canvas As SKCanvas,
                               ctx As JalriRexContext,
                               content As SKRect,
                               dpi As Single,
                               accent As SKColor,
                               isRtl As Boolean)
            ' The header spans the full content width with a fixed token height at the top of the
            ' content rect.
            Dim headerRect = New SKRect(content.Left, content.Top, content.Right, content.Top + (AppLayoutTokens.HeaderHeightDip * dpi))
            Using pillPaint As New SKPaint With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(AppLayoutTokens.HeaderFillAlpha)
                }
                ' Fill and stroke use the same rect and 18 dip radius, so the outline follows the
                ' tinted pill exactly.
                canvas.DrawRoundRect(headerRect, 18.0F * dpi, 18.0F * dpi, pillPaint)
            End Using

            Using strokePaint As New SKPaint With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, dpi),
                    .Color = accent.WithAlpha(52)
                }
                canvas.DrawRoundRect(headerRect, 18.0F * dpi, 18.0F * dpi, strokePaint)
            End Using

            ' The badge width is the chip token, capped at 32% of the header. For a 500 px header
            ' at scale 1 the cap is 160, so a larger token is cut to 160.
            Dim badgeWidth = Math.Min(AppLayoutTokens.ModeChipWidthDip * dpi, headerRect.Width * 0.32F)
            Dim badgeHeight = 24.0F * dpi
            ' The badge is vertically centered, 12 dip in from the leading edge: on the left for
            ' right-to-left, on the right otherwise.
            Dim badgeRect = If(
                isRtl,
                New SKRect(headerRect.Left + (12.0F * dpi), headerRect.MidY - (badgeHeight / 2.0F), headerRect.Left + (12.0F * dpi) + badgeWidth, headerRect.MidY + (badgeHeight / 2.0F)),
                New SKRect(headerRect.Right - (12.0F * dpi) - badgeWidth, headerRect.MidY - (badgeHeight / 2.0F), headerRect.Right - (12.0F * dpi), headerRect.MidY + (badgeHeight / 2.0F)))

            Using badgePaint As New SKPaint With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(26)
                }
                ' The radius is far larger than the badge, so the corners become fully rounded
                ' ends.
                canvas.DrawRoundRect(badgeRect, 999.0F, 999.0F, badgePaint)
            End Using

            ' Shows the mode stored by Render a moment earlier, centered in the badge and muted.
            Values.TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                _lastMode,
                badgeRect,
                dpi,
                Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                DRAVOLIOAppLayoutPolicy.ResolveMutedTextColor(ctx),
                Values.TypographyTextPrimitives.TextAlign.Center,
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)

            ' The title takes the space between the badge and the far edge, with 12 dip next to
            ' the badge and 16 dip at the header edge, and mirrors with the badge in
            ' right-to-left.
            Dim titleRect = If(
                isRtl,
                New SKRect(badgeRect.Right + (12.0F * dpi), headerRect.Top, headerRect.Right - (16.0F * dpi), headerRect.Bottom),
                New SKRect(headerRect.Left + (16.0F * dpi), headerRect.Top, badgeRect.Left - (12.0F * dpi), headerRect.Bottom))

            Values.TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                _title,
                titleRect,
                dpi,
                Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Title,
                DRAVOLIOAppLayoutPolicy.ResolvePrimaryTextColor(ctx),
                If(isRtl, Values.TypographyTextPrimitives.TextAlign.Right, Values.TypographyTextPrimitives.TextAlign.Left),
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)
        End Sub

        ''' <summary>
        ''' Reserves the status bar strip at the bottom and then hands the remaining body rect to
        ''' one of three layouts chosen by the mode text.
        ''' </summary>
        Private Sub DrawBody(canvas As SKCanvas,
                             ctx As JalriRexContext,
                             content As SKRect,
                             dpi As Single,
                             accent As SKColor,
                             isRtl As Boolean,
                             mode As String,
                             plan As DRAVOLIOAppLayoutLayoutPlan)
            Dim gap = AppLayoutTokens.GapDip * dpi
            ' The body starts below the header, which DrawHeader draws with the same height. With
            ' dpi 1 and content from 0 to 400, the body starts at 64. The status bar takes 366 to
            ' 400, and the body ends at 354 after the 12 gap above the bar.
            Dim topY = content.Top + (AppLayoutTokens.HeaderHeightDip * dpi) + gap
            Dim bottomY = content.Bottom

            If plan.ShowStatusBar Then
                bottomY -= AppLayoutTokens.StatusHeightDip * dpi
            End If

            Dim bodyRect = New SKRect(content.Left, topY, content.Right, bottomY - If(plan.ShowStatusBar, gap, 0.0F))

            ' The mode is matched by exact string. Any value other than "Compact" or "Balanced",
            ' including an unexpected one, falls through to the wide layout.
            If mode = "Compact" Then
                DrawCompact(canvas, ctx, bodyRect, dpi, accent, isRtl, plan)
            ElseIf mode = "Balanced" Then
                DrawBalanced(canvas, ctx, bodyRect, dpi, accent, isRtl, plan)
            Else
                DrawWide(canvas, ctx, bodyRect, dpi, accent, isRtl, plan)
            End If

            If plan.ShowStatusBar Then
                ' This rectangle is rebuilt from content.Bottom with the same height that was
                ' reserved above.
                DrawStatusBar(canvas, ctx, New SKRect(content.Left, content.Bottom - (AppLayoutTokens.StatusHeightDip * dpi), content.Right, content.Bottom), dpi, accent, isRtl)
            End If
        End Sub

        ''' <summary>
        ''' Stacks the sections vertically: an optional navigation strip of fixed height, then
        ''' content filling the rest. The details section is not drawn in this mode.
        ''' </summary>
        Private Sub DrawCompact(canvas As SKCanvas,
                                ctx As JalriRexContext,
                                body As SKRect,
                                dpi As Single,
                                accent As SKColor,
                                isRtl As Boolean,
                                plan As DRAVOLIOAppLayoutLayoutPlan)
            Dim y = body.Top

            If plan.ShowNavigation Then
                Dim navRect = New SKRect(body.Left, y, body.Right, y + (AppLayoutTokens.CompactRailHeightDip * dpi))
                DrawSection(canvas, ctx, navRect, _navigationTitle, _navigationText, dpi, accent, isRtl, False)
                ' The content starts one gap below the navigation strip. Without navigation it
                ' starts at the body top.
                y = navRect.Bottom + (AppLayoutTokens.GapDip * dpi)
            End If

            ' If the body is shorter than the navigation strip plus the gap, this rect has no
            ' positive height and DrawSection skips it.
            Dim contentRect = New SKRect(body.Left, y, body.Right, body.Bottom)
            DrawSection(canvas, ctx, contentRect, _contentTitle, _contentText, dpi, accent, isRtl, False)
        End Sub

        ''' <summary>
        ''' Places the navigation rail beside the content. The details section is not drawn in this
        ''' mode, whatever ShowDetails says.
        ''' </summary>
        Private Sub DrawBalanced(canvas As SKCanvas,
                                 ctx As JalriRexContext,
                                 body As SKRect,
                                 dpi As Single,
                                 accent As SKColor,
                                 isRtl As Boolean,
                                 plan As DRAVOLIOAppLayoutLayoutPlan)
            ' Without navigation the content section takes the whole body and there is no gap.
            If Not plan.ShowNavigation Then
                DrawSection(canvas, ctx, body, _contentTitle, _contentText, dpi, accent, isRtl, False)
                Return
            End If

            Dim spacing = AppLayoutTokens.GapDip * dpi
            ' The rail width is the token, capped at 36% of the body. At scale 1 with a 600 px
            ' body the cap is 216.
            Dim navWidth = Math.Min(AppLayoutTokens.RailWidthDip * dpi, body.Width * 0.36F)
            Dim navRect = If(
                isRtl,
                New SKRect(body.Right - navWidth, body.Top, body.Right, body.Bottom),
                New SKRect(body.Left, body.Top, body.Left + navWidth, body.Bottom))

            ' The content takes everything on the other side of the rail, minus one gap, and
            ' mirrors for right-to-left.
            Dim contentRect = If(
                isRtl,
                New SKRect(body.Left, body.Top, navRect.Left - spacing, body.Bottom),
                New SKRect(navRect.Right + spacing, body.Top, body.Right, body.Bottom))

            DrawSection(canvas, ctx, navRect, _navigationTitle, _navigationText, dpi, accent, isRtl, False)
            DrawSection(canvas, ctx, contentRect, _contentTitle, _contentText, dpi, accent, isRtl, False)
        End Sub

        ''' <summary>
        ''' Up to three columns: navigation on the leading side, details on the trailing side, and
        ''' content in the middle. The middle column shrinks from both ends by each visible column
        ''' plus one gap.
        ''' </summary>
        Private Sub DrawWide(canvas As SKCanvas,
                             ctx As JalriRexContext,
                             body As SKRect,
                             dpi As Single,
                             accent As SKColor,
                             isRtl As Boolean,
                             plan As DRAVOLIOAppLayoutLayoutPlan)
            Dim spacing = AppLayoutTokens.GapDip * dpi
            ' Widths are zero when hidden. Navigation is capped at 24% of the body and details at
            ' 30%. With a 1000 px body at scale 1 the caps are 240 and 300.
            Dim navWidth = If(plan.ShowNavigation, Math.Min(AppLayoutTokens.RailWidthDip * dpi, body.Width * 0.24F), 0.0F)
            Dim detailWidth = If(plan.ShowDetails, Math.Min(AppLayoutTokens.DetailWidthDip * dpi, body.Width * 0.3F), 0.0F)
            Dim left = body.Left
            Dim right = body.Right
            Dim navRect = SKRect.Empty
            Dim detailRect = SKRect.Empty

            ' In right-to-left the navigation sits at the right edge, so it pulls in the content's
            ' right bound. Otherwise it pushes the left bound.
            If plan.ShowNavigation Then
                navRect = If(
                    isRtl,
                    New SKRect(body.Right - navWidth, body.Top, body.Right, body.Bottom),
                    New SKRect(body.Left, body.Top, body.Left + navWidth, body.Bottom))

                If isRtl Then
                    right = navRect.Left - spacing
                Else
                    left = navRect.Right + spacing
                End If
            End If

            ' Details go on the side opposite the navigation and move the other content bound in
            ' by their width plus a gap.
            If plan.ShowDetails Then
                detailRect = If(
                    isRtl,
                    New SKRect(body.Left, body.Top, body.Left + detailWidth, body.Bottom),
                    New SKRect(body.Right - detailWidth, body.Top, body.Right, body.Bottom))

                If isRtl Then
                    left = detailRect.Right + spacing
                Else
                    right = detailRect.Left - spacing
                End If
            End If

            ' With both side columns at their caps in the 1000 px example and a 12 px gap, the
            ' content runs from 252 to 688.
            Dim contentRect = New SKRect(left, body.Top, right, body.Bottom)

            ' The navigation is drawn before the content, and the details last.
            If plan.ShowNavigation Then
                DrawSection(canvas, ctx, navRect, _navigationTitle, _navigationText, dpi, accent, isRtl, False)
            End If

            DrawSection(canvas, ctx, contentRect, _contentTitle, _contentText, dpi, accent, isRtl, False)

            If plan.ShowDetails Then
                DrawSection(canvas, ctx, detailRect, _detailTitle, _detailText, dpi, accent, isRtl, False)
            End If
        End Sub

        ''' <summary>
        ''' Draws one tinted rounded panel with a title line, a muted caption line and, for
        ''' non-status panels, slot hint bars.
        ''' </summary>
        Private Sub DrawSection(canvas As SKCanvas,
                                ctx As JalriRexContext,
                                rect As SKRect,
                                title As String,
                                text As String,
                                dpi As Single,
                                accent As SKColor,
                                isRtl As Boolean,
                                isStatus As Boolean)
            ' Collapsed or inverted rects from the layout methods are skipped here, so callers do
            ' not need to check them.
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            ' The rect is snapped before painting, and the slot hints receive the snapped rect as
            ' well.
            Dim snapped = General.PixelSnap.SnapRect(rect, dpi)

            Using fillPaint As New SKPaint With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(If(isStatus, AppLayoutTokens.StatusFillAlpha, AppLayoutTokens.SectionFillAlpha))
                }
                canvas.DrawRoundRect(snapped, AppLayoutTokens.SectionRadiusDip * dpi, AppLayoutTokens.SectionRadiusDip * dpi, fillPaint)
            End Using

            Using strokePaint As New SKPaint With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, dpi),
                    .Color = accent.WithAlpha(AppLayoutTokens.SectionStrokeAlpha)
                }
                canvas.DrawRoundRect(snapped, AppLayoutTokens.SectionRadiusDip * dpi, AppLayoutTokens.SectionRadiusDip * dpi, strokePaint)
            End Using

            ' The text sits inside a uniform padding. The title gets a 26 dip strip, and the
            ' caption starts 30 dip below the padded top.
            Dim inner = Inset(snapped, AppLayoutTokens.SectionPaddingDip * dpi)
            Values.TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                title,
                New SKRect(inner.Left, inner.Top, inner.Right, inner.Top + (26.0F * dpi)),
                dpi,
                If(isStatus, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Caption, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body),
                DRAVOLIOAppLayoutPolicy.ResolvePrimaryTextColor(ctx),
                If(isRtl, Values.TypographyTextPrimitives.TextAlign.Right, Values.TypographyTextPrimitives.TextAlign.Left),
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)

            ' The caption fills from 30 dip down to the padded bottom. Status panels use a lower
            ' alpha on the muted color than normal sections.
            Values.TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                text,
                New SKRect(inner.Left, inner.Top + (30.0F * dpi), inner.Right, inner.Bottom),
                dpi,
                Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Caption,
                DRAVOLIOAppLayoutPolicy.ResolveMutedTextColor(ctx).WithAlpha(If(isStatus, CByte(140), CByte(172))),
                If(isRtl, Values.TypographyTextPrimitives.TextAlign.Right, Values.TypographyTextPrimitives.TextAlign.Left),
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)

            ' Slot hints are drawn last, so they paint over any caption text that reaches down to
            ' them.
            If Not isStatus Then
                DrawSlotHints(canvas, snapped, dpi, accent)
            End If
        End Sub

        ''' <summary>
        ''' Draws the bottom strip whose rect DrawBody builds from the same StatusHeightDip token it
        ''' reserved, with the status text on the leading side and a fixed boundary note on the
        ''' trailing side.
        ''' </summary>
        Private Sub DrawStatusBar(canvas As SKCanvas,
                                  ctx As JalriRexContext,
                                  rect As SKRect,
                                  dpi As Single,
                                  accent As SKColor,
                                  isRtl As Boolean)
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            Dim snapped = General.PixelSnap.SnapRect(rect, dpi)

            Using fillPaint As New SKPaint With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(AppLayoutTokens.StatusFillAlpha)
                }
                canvas.DrawRoundRect(snapped, AppLayoutTokens.StatusRadiusDip * dpi, AppLayoutTokens.StatusRadiusDip * dpi, fillPaint)
            End Using

            Using strokePaint As New SKPaint With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, dpi),
                    .Color = accent.WithAlpha(AppLayoutTokens.StatusStrokeAlpha)
                }
                canvas.DrawRoundRect(snapped, AppLayoutTokens.StatusRadiusDip * dpi, AppLayoutTokens.StatusRadiusDip * dpi, strokePaint)
            End Using

            ' Only horizontal padding is applied, so both labels use the full strip height.
            Dim inner = InsetHorizontal(snapped, 12.0F * dpi)
            ' The label width is 42% of the inner width, capped at 300 dip. With an 800 px inner
            ' width at scale 1, 336 is cut to 300, and the note runs from 312 to 800.
            Dim labelWidth = Math.Min(inner.Width * 0.42F, 300.0F * dpi)
            Dim labelRect = If(
                isRtl,
                New SKRect(inner.Right - labelWidth, inner.Top, inner.Right, inner.Bottom),
                New SKRect(inner.Left, inner.Top, inner.Left + labelWidth, inner.Bottom))
            ' The note takes the rest of the strip after a 12 dip gap and mirrors with the label.
            Dim valueRect = If(
                isRtl,
                New SKRect(inner.Left, inner.Top, labelRect.Left - (12.0F * dpi), inner.Bottom),
                New SKRect(labelRect.Right + (12.0F * dpi), inner.Top, inner.Right, inner.Bottom))

            Values.TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                _statusText,
                labelRect,
                dpi,
                Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Caption,
                DRAVOLIOAppLayoutPolicy.ResolvePrimaryTextColor(ctx),
                If(isRtl, Values.TypographyTextPrimitives.TextAlign.Right, Values.TypographyTextPrimitives.TextAlign.Left),
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)

            ' The note is aligned away from the label, to the right in left-to-right and to the
            ' left in right-to-left.
            Values.TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                "Visual app-layout surface only — routing, content hosting, persistence, and responsive shell ownership stay outside.",
                valueRect,
                dpi,
                Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Caption,
                DRAVOLIOAppLayoutPolicy.ResolveMutedTextColor(ctx).WithAlpha(AppLayoutTokens.BoundaryTextAlpha),
                If(isRtl, Values.TypographyTextPrimitives.TextAlign.Left, Values.TypographyTextPrimitives.TextAlign.Right),
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)
        End Sub

        ''' <summary>
        ''' Draws two placeholder bars near the bottom of a section, under the section text.
        ''' </summary>
        Private Sub DrawSlotHints(canvas As SKCanvas,
                                  rect As SKRect,
                                  dpi As Single,
                                  accent As SKColor)
            ' Sections smaller than 120 by 96 dip get no hints.
            If rect.Width < 120.0F * dpi OrElse rect.Height < 96.0F * dpi Then Return

            Dim baseLeft = rect.Left + (14.0F * dpi)
            Dim baseRight = rect.Right - (14.0F * dpi)
            Dim baseBottom = rect.Bottom - (42.0F * dpi)
            ' The bars start 42 dip above the bottom. They are skipped unless that point is more
            ' than 64 dip below the top, which leaves room for the title and caption.
            If baseBottom <= rect.Top + (64.0F * dpi) Then Return

            ' The first bar is 54% of the width between the 14 dip side margins, capped at 190
            ' dip. A 300 px section at scale 1 gives 272 × 0.54 ≈ 147.
            Dim primaryRect = New SKRect(baseLeft, baseBottom, baseLeft + Math.Min((baseRight - baseLeft) * 0.54F, 190.0F * dpi), baseBottom + (AppLayoutTokens.SlotHintHeightDip * dpi))
            ' The second bar starts 8 dip below the first and is 38% wide, capped at 140 dip. In
            ' the 300 px example that is about 103.
            Dim secondaryRect = New SKRect(baseLeft, primaryRect.Bottom + (8.0F * dpi), baseLeft + Math.Min((baseRight - baseLeft) * 0.38F, 140.0F * dpi), primaryRect.Bottom + (8.0F * dpi) + (AppLayoutTokens.SlotHintHeightDip * dpi))

            Using paint As New SKPaint With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(AppLayoutTokens.SlotHintStrongAlpha)
                }
                canvas.DrawRoundRect(primaryRect, 999.0F, 999.0F, paint)
            End Using

            Using softPaint As New SKPaint With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(AppLayoutTokens.SlotHintAlpha)
                }
                canvas.DrawRoundRect(secondaryRect, 999.0F, 999.0F, softPaint)
            End Using
        End Sub

        ''' <summary>
        ''' Shrinks all four sides by the same amount without clamping, so the result can have
        ''' negative width or height.
        ''' </summary>
        Private Shared Function Inset(rect As SKRect, amount As Single) As SKRect
            Return New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount)
        End Function

        ''' <summary>
        ''' Shrinks only the left and right sides, leaving the height unchanged.
        ''' </summary>
        Private Shared Function InsetHorizontal(rect As SKRect, amount As Single) As SKRect
            Return New SKRect(rect.Left + amount, rect.Top, rect.Right - amount, rect.Bottom)
        End Function

        ''' <summary>
        ''' The control is a visual surface only and does not take pointer focus.
        ''' </summary>
        Protected Overrides Function WantsPointerFocus() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Returns the default manifest every time, independent of this instance's properties or
        ''' last render.
        ''' </summary>
        Friend Function CreateAppLayoutReadinessManifest() As DRAVOLIOAppLayoutReadinessManifest
            Return DRAVOLIOAppLayoutReadinessManifest.CreateDefault()
        End Function

    End Class

End Namespace
