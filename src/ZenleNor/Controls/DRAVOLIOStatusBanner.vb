' Draws a status banner that shows a title, a message, a tone colour and an optional icon badge,
' and reports its size to the layout system. The property setters normalize values through
' DRAVOLIOStatusBannerVisualPolicy and return early when nothing changes. Text and icon changes
' request a layout refresh before repainting, while a tone change only repaints. Measurement adds
' the widest single-line text to a leading reserve that depends on the icon and keeps the result
' at or above the minimum tokens. Render snaps the bounds and draws the card surface, then
' resolves the surface geometry and a chrome layout that is mirrored for right-to-left text, and
' paints the wash, accent panel, content plate, frame, badge and text in that order.
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Icons
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.TextInput
Imports ZenleNor.TextRendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.Values.DRAVOLIOTypography
Imports SkiaSharp

Namespace ZenleNor.Controls

    ''' <summary>
    ''' ========================================================================
    '''                              PUBLIC CLASS: DRAVOLIOStatusBanner
    ''' ========================================================================
    '''
    ''' PURPOSE:
    ''' - Provide a document-level status surface for forms and settings pages.
    ''' - Communicate tone, action framing, and detail without asking users to
    '''   choose an icon first and interpret the semantics later.
    '''
    ''' DESIGN INTENT:
    ''' - Make severity visually legible through an integrated accent panel and a
    '''   tone-bearing severity marker instead of relying solely on tint.
    ''' - Keep banner shape, stroke, fill, and content plate on the same
    '''   semantic family so the component reads as one composed object.
    '''
    ''' RESPONSIBILITIES:
    ''' - Own tone mapping and status messaging.
    ''' - Render an integrated accent panel, content plate, icon badge, and
    '''   readable message block as one semantic status object.
    ''' - Provide stable layout, measurement, and public style helpers for
    '''   inline document-level feedback use cases.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOStatusBanner

        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Per-instance painter used for the card surface under the banner. The shared ring and
        ''' radius helpers are called on its type, not on this instance. Dispose releases it.
        ''' </summary>
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Draws the outer frame from a dpi-scaled border spec in DrawStatusBannerFrame. Dispose
        ''' releases it.
        ''' </summary>
        Private ReadOnly _frameBorder As New DRAVOLIOSurfaceFrameBorderPainter()

        ''' <summary>
        ''' Resolved once for the type and shared by every instance. It feeds DrawCardSurface and
        ''' the surface radius. Because it sits in a shared initializer, an exception thrown while
        ''' resolving it appears as a TypeInitializationException the first time the class is used.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOStatusBanner))

        Private _title As String = String.Empty
        Private _message As String = String.Empty
        ''' <summary>
        ''' Info matches the default tone of Create, so both construction paths start from the same
        ''' tone.
        ''' </summary>
        Private _tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Info
        Private _showIcon As Boolean = True
        ''' <summary>
        ''' Guards Dispose so the painters are released once, however many times Dispose runs.
        ''' </summary>
        Private _disposedLocal As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Writes the backing fields directly instead of going through the property setters.
        ''' Building a banner this way therefore raises no TextChanged, requests no layout refresh
        ''' and invalidates nothing. The values still pass through the same normalizers the setters
        ''' use, and ShowIcon keeps its default of True.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing,
                                      Optional message As String = Nothing,
                                      Optional tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Info) As DRAVOLIOStatusBanner
            Return New DRAVOLIOStatusBanner() With {
                ._title = DRAVOLIOStatusBannerVisualPolicy.NormalizeTitle(title),
                ._message = DRAVOLIOStatusBannerVisualPolicy.NormalizeMessage(message),
                ._tone = DRAVOLIOStatusBannerVisualPolicy.NormalizeTone(tone)
           }
        End Function

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' The comparison below uses the normalized value, so two inputs that the policy
                ' maps to the same string count as no change and raise nothing.
                Dim normalized = DRAVOLIOStatusBannerVisualPolicy.NormalizeTitle(value)
                ' The comparison is ordinal, so a change of case alone still counts as a new
                ' title.
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                _title = normalized
                ' The text event fires before the layout refresh because the title's measured
                ' width and height feed MeasureIntrinsicSize. The repaint is requested after both.
                RaiseTextChanged()
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOStatusBanner.Title")
                InvalidateVisual()
            End Set
        End Property

        Public Property Message As String
            Get
                Return _message
            End Get
            Set(value As String)
                ' Normalized before the comparison for the same reason as Title, so an equivalent
                ' input is treated as unchanged.
                Dim normalized = DRAVOLIOStatusBannerVisualPolicy.NormalizeMessage(value)
                If String.Equals(_message, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                _message = normalized
                ' The message height and width feed the intrinsic size, so a changed message
                ' raises the text event and requests a layout refresh before it repaints.
                RaiseTextChanged()
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOStatusBanner.Message")
                InvalidateVisual()
            End Set
        End Property

        Public Property Tone As DRAVOLIOToastTone
            Get
                Return _tone
            End Get
            Set(value As DRAVOLIOToastTone)
                ' A tone change only invalidates the visual. It raises no text event and requests
                ' no layout refresh, unlike Title and Message.
                Dim normalized = DRAVOLIOStatusBannerVisualPolicy.NormalizeTone(value)
                If _tone = normalized Then
                    Return
                End If

                _tone = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property ShowIcon As Boolean
            Get
                Return _showIcon
            End Get
            Set(value As Boolean)
                ' The flag decides whether ResolveLeadingContentReserve returns the icon reserve
                ' or 30 DIP, so toggling it changes the measured width and requests a layout
                ' refresh.
                If _showIcon = value Then
                    Return
                End If

                _showIcon = value
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOStatusBanner.ShowIcon")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' The fluent helpers assign through the public properties, so unlike Create they do raise
        ''' events and request layout, and they return the same instance for chaining.
        ''' </summary>
        Public Function WithTitle(value As String) As DRAVOLIOStatusBanner
            Title = value
            Return Me
        End Function

        Public Function WithMessage(value As String) As DRAVOLIOStatusBanner
            Message = value
            Return Me
        End Function

        Public Function WithTone(value As DRAVOLIOToastTone) As DRAVOLIOStatusBanner
            Tone = value
            Return Me
        End Function

        Public Function WithIcon(value As Boolean) As DRAVOLIOStatusBanner
            ShowIcon = value
            Return Me
        End Function

        ''' <summary>
        ''' Forwards to the base SetSize. The stored SizeIntent is what the measurement and the
        ''' render layout plan read later.
        ''' </summary>
        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOStatusBanner
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Runs the full intrinsic measurement against the current SizeIntent and keeps only the
        ''' desired size. A null context is turned into a default context by CreateSizeContext.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize _
            Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        ''' <summary>
        ''' Repeats the same measurement as GetPreferredLayoutSize but keeps the minimum size. With
        ''' a default context this comes from the MinWidthDip and MinHeightDip tokens, before the
        ''' resolver applies the intent.
        ''' </summary>
        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize _
            Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext,
                                             intent As DRAVOLIOSize) As DRAVOLIOSizeResult _
            Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize

            ' Every later measurement uses the context returned here rather than the argument.
            Dim resolvedContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' The title is measured in the Small style and the message in the Body style, the same
            ' styles DrawTextBlock paints with. Both are measured as one unbounded line, while
            ' drawing later wraps the message to several lines.
            Dim titleSize = MeasureText(resolvedContext, ResolveTitleText(), DRAVOLIOTextStyle.Small)
            Dim messageSize = MeasureText(resolvedContext, ResolveMessageText(), DRAVOLIOTextStyle.Body)
            Dim leadingReserve = ResolveLeadingContentReserve()
            Dim textWidth = Math.Max(titleSize.Width, messageSize.Width)
            ' The message part is never shorter than MessageLineHeightDip, so a short or empty
            ' message still reserves a full line. For example, a 16 title height, a 4 gap and a 14
            ' message height against a 20 line token give 16 + 4 + 20 = 40.
            Dim textHeight = titleSize.Height + StatusBannerTokens.TitleMessageGapDip + Math.Max(messageSize.Height, StatusBannerTokens.MessageLineHeightDip)

            ' For example, an 85 reserve, a 200 widest text and 16 right padding give 301, unless
            ' MinWidthDip is larger.
            Dim idealWidth = Math.Max(StatusBannerTokens.MinWidthDip, leadingReserve + textWidth + StatusBannerTokens.PaddingRightDip)
            Dim idealHeight = Math.Max(StatusBannerTokens.MinHeightDip, StatusBannerTokens.PaddingTopDip + textHeight + StatusBannerTokens.PaddingBottomDip)
            ' The minimum size is the token floor alone and does not depend on the text.
            Dim minSize = New SKSize(StatusBannerTokens.MinWidthDip, StatusBannerTokens.MinHeightDip)
            ' The left inset equals the leading reserve, so the resolver sees the text start after
            ' the accent and icon area, not at the edge.
            Dim defaultPadding = New DRAVOLIOLayoutInset(ResolveLeadingContentReserve(), StatusBannerTokens.PaddingTopDip, StatusBannerTokens.PaddingRightDip, StatusBannerTokens.PaddingBottomDip)

            ' The maximum size is unbounded in both directions, so the banner can grow with its
            ' container and text.
            Return DRAVOLIOSizeResolver.FromMeasured(
                New SKSize(idealWidth, idealHeight),
                minSize,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                resolvedContext,
                True,
                False,
                defaultPadding,
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        ''' <summary>
        ''' Measures one line with no wrapping. A null or empty string is measured as a single
        ''' space, so the result keeps a line's height instead of collapsing to zero. A null context
        ''' passes Nothing through the null-conditional access.
        ''' </summary>
        Private Function MeasureText(context As DRAVOLIOSizeContext,
                                     text As String,
                                     style As DRAVOLIOTextStyle) As SKSize

            Return DRAVOLIOLayoutTextMeasureGateway.Measure(
                context?.IntegrationContext,
                If(String.IsNullOrEmpty(text), " ", text),
                style,
                Single.PositiveInfinity,
                False).Size
        End Function

        ''' <summary>
        ''' The value is in DIPs. With the icon it is 52 + IconGapDip + 25, so a gap of 8 gives 85;
        ''' without the icon it is 30. ResolveTextRect places the text from other tokens
        ''' (ContentTextInsetDip, or AccentSegmentWithoutIconWidthDip plus 20), so changing one side
        ''' does not move the other.
        ''' </summary>
        Private Function ResolveLeadingContentReserve() As Single
            If _showIcon Then
                Dim iconSlot = 52.0F
                Dim iconGap = StatusBannerTokens.IconGapDip
                Dim textInset = 25.0F
                Return iconSlot + iconGap + textInset
            End If

            Return 30.0F
        End Function

        ''' <summary>
        ''' Without a layout context, the same default that EnsureContext supplies is used.
        ''' Otherwise the layout context is converted into a size context.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' A missing canvas or context, or an area of one pixel or less, draws nothing.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            ' Snapping can shrink the rectangle, so the size is checked again right after.
            Dim snappedBounds = PixelSnap.SnapRect(pixelBounds, dpi)

            If snappedBounds.Width <= 1.0F OrElse snappedBounds.Height <= 1.0F Then Return

            ' Only MetricDpi and ShowIcon are read from the plan. The chrome layout takes the icon
            ' flag from the plan rather than from _showIcon.
            Dim layoutPlan = DRAVOLIOStatusBannerLayoutPlan.Create(ctx, snappedBounds, SizeIntent, _showIcon)
            Dim dpiMetrics = layoutPlan.MetricDpi

            ' The card surface is drawn first and underneath everything, even when the status
            ' surface below turns out unusable.
            _primitives.DrawCardSurface(canvas, ctx, snappedBounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)

            ' The geometry uses the plan's metric dpi, not the dpi used to snap the bounds above.
            Dim statusSurface = ResolveStatusBannerSurfaceGeometry(snappedBounds, dpiMetrics)

            If statusSurface.HasValue Then
                Dim resolvedToneColor = DRAVOLIOStatusBannerVisualPolicy.ResolveToneColor(ctx, _tone)

                If Not Enabled Then
                    resolvedToneColor = resolvedToneColor.WithAlpha(StatusBannerTokens.DisabledAccentAlpha)
                End If

                Dim resolvedTitleText As String = ResolveTitleText()
                Dim resolvedMessageText As String = ResolveMessageText()
                ' Direction is derived from the resolved title and message, so the mirroring
                ' follows the content that is shown.
                Dim renderIsRtl As Boolean = DRAVOLIOStatusBannerVisualPolicy.ResolveTextIsRtl(
                    resolvedTitleText,
                    resolvedMessageText)

                Dim renderChromeLayout = ResolveChromeLayout(
                    statusSurface.Bounds,
                    layoutPlan.ShowIcon,
                    renderIsRtl,
                    statusSurface.Dpi)

                ' The order matters. The wash tints the whole card, the accent sits over the wash,
                ' the plate is drawn over the accent's inner edge, the frame is stroked above the
                ' fills, and the badge and text come last so they sit on top.
                DrawSemanticWash(canvas, statusSurface, resolvedToneColor)
                DrawIntegratedAccentPanel(canvas, statusSurface, renderChromeLayout.AccentRect, resolvedToneColor, renderIsRtl)
                DrawContentPlate(canvas, ctx, statusSurface, renderChromeLayout, resolvedToneColor)
                DrawStatusBannerFrame(canvas, ctx, statusSurface)
                DrawContent(canvas, ctx, renderChromeLayout, resolvedToneColor, resolvedTitleText, resolvedMessageText, renderIsRtl, statusSurface.Dpi)
            End If
        End Sub

        ''' <summary>
        ''' Pixel rectangles for one render pass. HasBadge is set from HasContentPlate, so a badge
        ''' appears only when a plate exists.
        ''' </summary>
        Private Structure StatusBannerChromeLayout
            Friend AccentRect As SKRect
            Friend ContentPlateRect As SKRect
            Friend IconBadgeRect As SKRect
            Friend TextRect As SKRect
            Friend HasContentPlate As Boolean
            Friend HasBadge As Boolean
            Friend IsRtl As Boolean
        End Structure

        ''' <summary>
        ''' Snapped pixel bounds with a corner radius and dpi. When HasValue is False, every paint
        ''' step that checks it returns without drawing.
        ''' </summary>
        Private Structure StatusBannerSurfaceGeometry
            Friend Bounds As SKRect
            Friend Radius As Single
            Friend Dpi As Single
            Friend HasValue As Boolean
        End Structure

        ''' <summary>
        ''' The accent width is the policy's DIP width times the dpi, never wider than the bounds.
        ''' For example, 40 DIP at dpi 1.5 gives 60 px, but in 50 px bounds it becomes 50.
        ''' </summary>
        Private Shared Function ResolveChromeLayout(bounds As SKRect,
                                                    showIcon As Boolean,
                                                    isRtl As Boolean,
                                                    dpi As Single) As StatusBannerChromeLayout
            Dim layout As New StatusBannerChromeLayout()
            layout.IsRtl = isRtl

            Dim safeDpi = PixelSnap.SafeDpi(dpi)
            Dim accentWidth = Math.Min(
                DRAVOLIOStatusBannerVisualPolicy.ResolveAccentSegmentWidth(showIcon) * safeDpi,
                Math.Max(0.0F, bounds.Width))
            Dim contentInset = StatusBannerTokens.ContentSurfaceInsetDip * safeDpi

            ' Right-to-left text puts the accent on the right edge, and the plate, badge and text
            ' are mirrored to match.
            If isRtl Then
                layout.AccentRect = New SKRect(
                    Math.Max(bounds.Left, bounds.Right - accentWidth),
                    bounds.Top,
                    bounds.Right,
                    bounds.Bottom)
            Else
                layout.AccentRect = New SKRect(
                    bounds.Left,
                    bounds.Top,
                    Math.Min(bounds.Right, bounds.Left + accentWidth),
                    bounds.Bottom)
            End If

            If showIcon Then
                ' The plate overlaps the accent by at most half the accent width. For example, a
                ' 12 DIP token at dpi 1 with a 20 px accent gives min(12, 10) = 10.
                Dim plateOverlap = Math.Min(StatusBannerTokens.AccentContentOverlapDip * safeDpi, Math.Max(0.0F, accentWidth * 0.5F))
                ' The plate keeps at least 80 DIP or 36% of the width, capped at the full width.
                ' In 400 px bounds at dpi 1 that is max(80, 144) = 144.
                Dim contentMinWidth = Math.Min(bounds.Width, Math.Max(80.0F * safeDpi, bounds.Width * 0.36F))

                If isRtl Then
                    ' This mirrors the left-to-right case: the plate's right edge starts at the
                    ' accent's inner edge plus the overlap, stays far enough right to keep
                    ' contentMinWidth, and ends at least contentInset inside the right edge.
                    Dim plateLeft = Math.Max(bounds.Left + contentMinWidth, bounds.Right - accentWidth + plateOverlap)
                    plateLeft = Math.Min(bounds.Right - contentInset, plateLeft)
                    layout.ContentPlateRect = New SKRect(
                        bounds.Left + contentInset,
                        bounds.Top + contentInset,
                        plateLeft,
                        bounds.Bottom - contentInset)
                Else
                    ' The plate starts at the accent's inner edge minus the overlap, but is pulled
                    ' left when needed to keep contentMinWidth, and never starts closer than
                    ' contentInset to the left edge. For bounds 0..400, a 60 accent and a 10
                    ' overlap this gives min(256, 50) = 50, and then max(inset, 50) = 50.
                    Dim plateLeft = Math.Min(bounds.Right - contentMinWidth, bounds.Left + accentWidth - plateOverlap)
                    plateLeft = Math.Max(bounds.Left + contentInset, plateLeft)
                    layout.ContentPlateRect = New SKRect(
                        plateLeft,
                        bounds.Top + contentInset,
                        bounds.Right - contentInset,
                        bounds.Bottom - contentInset)
                End If

                ' A plate of 2 px or less in either direction is treated as absent, which also
                ' removes the badge.
                layout.HasContentPlate = layout.ContentPlateRect.Width > 2.0F AndAlso
                                         layout.ContentPlateRect.Height > 2.0F
                layout.HasBadge = layout.HasContentPlate
                If layout.HasBadge Then
                    ' The diameter is the token, but on short banners it follows the height minus
                    ' 16 DIP, with an 18 DIP floor. At dpi 1 with a 36 token, a height of 40 gives
                    ' 24 and a height of 30 gives 18.
                    Dim badgeSize = Math.Min(StatusBannerTokens.IconBadgeDiameterDip * safeDpi, Math.Max(18.0F * safeDpi, bounds.Height - 16.0F * safeDpi))
                    ' The badge is centred on the plate's leading edge, so it straddles the seam
                    ' between the accent and the plate, and it is vertically centred in the
                    ' bounds.
                    Dim badgeCenterX As Single = If(isRtl, layout.ContentPlateRect.Right, layout.ContentPlateRect.Left)
                    Dim badgeCenterY = bounds.MidY

                    layout.IconBadgeRect = New SKRect(
                        badgeCenterX - badgeSize / 2.0F,
                        badgeCenterY - badgeSize / 2.0F,
                        badgeCenterX + badgeSize / 2.0F,
                        badgeCenterY + badgeSize / 2.0F)
                End If

                layout.TextRect = ResolveTextRect(
                    bounds,
                    layout.ContentPlateRect,
                    layout.IconBadgeRect,
                    showIcon,
                    isRtl,
                    safeDpi)
            Else
                ' Without an icon the plate rectangle spans the whole bounds, but HasContentPlate
                ' stays False, so DrawContentPlate paints nothing and no badge is placed.
                layout.ContentPlateRect = bounds
                layout.HasContentPlate = False
                layout.HasBadge = False
                layout.IconBadgeRect = SKRect.Empty
                layout.TextRect = ResolveTextRect(
                    bounds,
                    bounds,
                    layout.IconBadgeRect,
                    showIcon,
                    isRtl,
                    safeDpi)
            End If

            Return layout
        End Function

        ''' <summary>
        ''' The text spans from the top padding to the bottom padding of the bounds, not of the
        ''' plate. With an icon, the text is inset from the plate by ContentTextInsetDip on both
        ''' sides and pushed past the badge plus IconGapDip on its leading side.
        ''' </summary>
        Private Shared Function ResolveTextRect(bounds As SKRect,
                                                contentPlateRect As SKRect,
                                                iconBadgeRect As SKRect,
                                                showIcon As Boolean,
                                                isRtl As Boolean,
                                                dpi As Single) As SKRect
            Dim textTop = bounds.Top + StatusBannerTokens.PaddingTopDip * dpi
            Dim textBottom = bounds.Bottom - StatusBannerTokens.PaddingBottomDip * dpi

            If showIcon Then
                Dim badgeInset = StatusBannerTokens.ContentTextInsetDip * dpi
                Dim textLeft = contentPlateRect.Left + badgeInset
                Dim textRight = contentPlateRect.Right - badgeInset

                If isRtl Then
                    textRight = Math.Min(textRight, iconBadgeRect.Left - StatusBannerTokens.IconGapDip * dpi)
                Else
                    ' For example, with a plate left of 50 and an inset of 12 the text would start
                    ' at 62, but a badge ending at 62 plus an 8 gap moves the start to 70.
                    textLeft = Math.Max(textLeft, iconBadgeRect.Right + StatusBannerTokens.IconGapDip * dpi)
                End If

                Return New SKRect(textLeft, textTop, textRight, textBottom)
            Else
                ' Without an icon, the leading side reserves the accent width plus 20 DIP and the
                ' trailing side 20 DIP. At dpi 2 with a 6 DIP token, that is 52 px leading and 40
                ' px trailing.
                Dim emphasisWidth = StatusBannerTokens.AccentSegmentWithoutIconWidthDip * dpi
                Dim emphasisGap = 20.0F * dpi

                If isRtl Then
                    Return New SKRect(
                        bounds.Left + 20.0F * dpi,
                        textTop,
                        bounds.Right - (emphasisWidth + emphasisGap),
                        textBottom)
                Else
                    Return New SKRect(
                        bounds.Left + (emphasisWidth + emphasisGap),
                        textTop,
                        bounds.Right - 20.0F * dpi,
                        textBottom)
                End If
            End If
        End Function

        ''' <summary>
        ''' Starts as an empty result with HasValue False and fills it only when the bounds, after
        ''' snapping to the ring base, are still wider and taller than one pixel.
        ''' </summary>
        Private Shared Function ResolveStatusBannerSurfaceGeometry(bounds As SKRect,
                                                                   dpi As Single) As StatusBannerSurfaceGeometry
            Dim surface As New StatusBannerSurfaceGeometry()
            surface.Bounds = SKRect.Empty
            surface.Radius = 0.0F
            surface.Dpi = PixelSnap.SafeDpi(dpi)
            surface.HasValue = False

            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return surface

            ' The bounds are snapped with the ring metrics the primitives painter derives for this
            ' dpi, and the radius comes from the shared contract for the snapped size.
            Dim ringMetrics = DRAVOLIOVisualPrimitivesPainter.ComputeRingMetrics(surface.Dpi)
            Dim snappedBounds = DRAVOLIOVisualPrimitivesPainter.SnapRectToRingBase(bounds, ringMetrics)

            If snappedBounds.Width <= 1.0F OrElse snappedBounds.Height <= 1.0F Then Return surface

            surface.Bounds = snappedBounds
            surface.Radius = PixelSnap.SafeRadius(DRAVOLIOVisualPrimitivesPainter.ResolveSurfaceRadiusPx(_contract, snappedBounds, surface.Dpi))
            ' HasValue is true once the snapped bounds are usable. When the radius resolves to
            ' zero, the banner is drawn with square corners.
            surface.HasValue = True

            Return surface
        End Function

        ''' <summary>
        ''' Clips to the rounded card outline and fills the whole rectangle with the tone at
        ''' WashAlpha, so the tint follows the rounded corners. RestoreToCount in Finally removes
        ''' the clip even when drawing throws.
        ''' </summary>
        Private Sub DrawSemanticWash(canvas As SKCanvas,
                                     surface As StatusBannerSurfaceGeometry,
                                     toneColor As SKColor)
            If canvas Is Nothing OrElse Not surface.HasValue Then Return
            If surface.Bounds.Width <= 2.0F OrElse surface.Bounds.Height <= 2.0F Then Return

            Dim revealCount = canvas.Save()
            Try
                Using outerPath = BuildOuterCardPath(surface.Bounds, surface.Radius)
                    canvas.ClipPath(outerPath, SKClipOperation.Intersect, True)
                End Using

                Using washPaint As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                    washPaint.Color = toneColor.WithAlpha(StatusBannerTokens.WashAlpha)
                    canvas.DrawRect(surface.Bounds, washPaint)
                End Using
            Finally
                canvas.RestoreToCount(revealCount)
            End Try
        End Sub

        ''' <summary>
        ''' Only the accent rectangle's width is used. The painted rectangle is rebuilt against the
        ''' full surface bounds on the leading side, snapped again, and clipped to the card outline
        ''' so its outer corners follow the card radius.
        ''' </summary>
        Private Sub DrawIntegratedAccentPanel(canvas As SKCanvas,
                                              surface As StatusBannerSurfaceGeometry,
                                              accentRect As SKRect,
                                              toneColor As SKColor,
                                              isRtl As Boolean)
            If canvas Is Nothing OrElse Not surface.HasValue Then Return
            If accentRect.Width <= 0.5F OrElse accentRect.Height <= 0.5F Then Return

            Dim accentWidth = Math.Min(accentRect.Width, surface.Bounds.Width)
            Dim painted As SKRect

            If isRtl Then
                painted = New SKRect(
                    Math.Max(surface.Bounds.Left, surface.Bounds.Right - accentWidth),
                    surface.Bounds.Top,
                    surface.Bounds.Right,
                    surface.Bounds.Bottom)
            Else
                painted = New SKRect(
                    surface.Bounds.Left,
                    surface.Bounds.Top,
                    Math.Min(surface.Bounds.Right, surface.Bounds.Left + accentWidth),
                    surface.Bounds.Bottom)
            End If

            painted = PixelSnap.SnapRect(painted, surface.Dpi)
            If painted.Width <= 0.5F OrElse painted.Height <= 0.5F Then Return

            Dim revealCount = canvas.Save()
            Try
                Using outerPath = BuildOuterCardPath(surface.Bounds, surface.Radius)
                    canvas.ClipPath(outerPath, SKClipOperation.Intersect, True)
                End Using

                ' The gradient runs from the outer edge toward the content. It starts at a 10%
                ' white-lightened tone with AccentPanelFillAlpha and ends at the plain tone with
                ' AccentPanelFillEndAlpha. Right-to-left text reverses both ends.
                Dim gradientStart = If(isRtl,
                                       New SKPoint(painted.Right, painted.MidY),
                                       New SKPoint(painted.Left, painted.MidY))
                Dim gradientEnd = If(isRtl,
                                     New SKPoint(painted.Left, painted.MidY),
                                     New SKPoint(painted.Right, painted.MidY))

                Using accentGradient = SKShader.CreateLinearGradient(
                    gradientStart,
                    gradientEnd,
                    New SKColor() {
                        ColorMath.Mix(toneColor, SKColors.White, 0.1F).WithAlpha(StatusBannerTokens.AccentPanelFillAlpha),
                        toneColor.WithAlpha(StatusBannerTokens.AccentPanelFillEndAlpha)
                    },
                    Nothing,
                    SKShaderTileMode.Clamp)
                    Using accentPaint As New SKPaint With {
                        .IsAntialias = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = accentGradient
                    }
                        canvas.DrawRect(painted, accentPaint)
                    End Using
                End Using
            Finally
                canvas.RestoreToCount(revealCount)
            End Try
        End Sub

        ''' <summary>
        ''' Fills from the plate's snapped leading edge to the trailing edge of the surface, over
        ''' the full height. The plate rectangle's top, bottom and trailing insets therefore do not
        ''' limit the fill; the card clip shapes the trailing corners.
        ''' </summary>
        Private Sub DrawContentPlate(canvas As SKCanvas,
                                     ctx As JalriRexContext,
                                     surface As StatusBannerSurfaceGeometry,
                                     layout As StatusBannerChromeLayout,
                                     toneColor As SKColor)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse Not surface.HasValue Then Return
            If Not layout.HasContentPlate OrElse
               layout.ContentPlateRect.Width <= 2.0F OrElse
               layout.ContentPlateRect.Height <= 2.0F Then
                Return
            End If

            Dim boundary = If(layout.IsRtl, layout.ContentPlateRect.Right, layout.ContentPlateRect.Left)
            boundary = PixelSnap.Snap(boundary, surface.Dpi)

            Dim painted As SKRect
            If layout.IsRtl Then
                painted = New SKRect(
                    surface.Bounds.Left,
                    surface.Bounds.Top,
                    Math.Min(surface.Bounds.Right, Math.Max(surface.Bounds.Left, boundary)),
                    surface.Bounds.Bottom)
            Else
                painted = New SKRect(
                    Math.Max(surface.Bounds.Left, Math.Min(surface.Bounds.Right, boundary)),
                    surface.Bounds.Top,
                    surface.Bounds.Right,
                    surface.Bounds.Bottom)
            End If

            painted = PixelSnap.SnapRect(painted, surface.Dpi)
            If painted.Width <= 2.0F OrElse painted.Height <= 2.0F Then Return

            ' When the context has no surface theme, white and a light grey are used for the top
            ' and bottom of the vertical gradient. Both are then lightened toward white, by 28%
            ' and 12%, and given the same fill alpha.
            Dim surfaceTop = If(ctx.SurfaceTheme IsNot Nothing, ctx.SurfaceTheme.SurfaceTop, SKColors.White)
            Dim surfaceBottom = If(ctx.SurfaceTheme IsNot Nothing,
                                   ctx.SurfaceTheme.SurfaceBot,
                                   New SKColor(245, 248, 250, 255))
            surfaceTop = ColorMath.Mix(surfaceTop, SKColors.White, 0.28F).WithAlpha(StatusBannerTokens.ContentSurfaceFillAlpha)
            surfaceBottom = ColorMath.Mix(surfaceBottom, SKColors.White, 0.12F).WithAlpha(StatusBannerTokens.ContentSurfaceFillAlpha)

            Dim revealCount = canvas.Save()
            Try
                Using outerPath = BuildOuterCardPath(surface.Bounds, surface.Radius)
                    canvas.ClipPath(outerPath, SKClipOperation.Intersect, True)
                End Using

                ' The path rounds only the corners on the boundary side, facing the accent. The
                ' other corners stay square and take their rounding from the outer card clip.
                Using contentPath = BuildContentMaterialPath(painted, surface.Radius, layout.IsRtl)
                    Using contentGradient = SKShader.CreateLinearGradient(
                        New SKPoint(painted.Left, painted.Top),
                        New SKPoint(painted.Left, painted.Bottom),
                        New SKColor() {surfaceTop, surfaceBottom},
                        Nothing,
                        SKShaderTileMode.Clamp)
                        Using contentPaint As New SKPaint With {
                            .IsAntialias = True,
                            .Style = SKPaintStyle.Fill,
                            .Shader = contentGradient
                        }
                            canvas.DrawPath(contentPath, contentPaint)
                        End Using
                    End Using
                End Using
            Finally
                canvas.RestoreToCount(revealCount)
            End Try
        End Sub

        ''' <summary>
        ''' Uses the level 6 secondary card frame spec, scales it by dpi and strokes it around the
        ''' snapped surface with the surface radius.
        ''' </summary>
        Private Sub DrawStatusBannerFrame(canvas As SKCanvas,
                                          ctx As JalriRexContext,
                                          surface As StatusBannerSurfaceGeometry)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse Not surface.HasValue Then Return

            Dim frameSpec = DRAVOLIOCardSecondaryFrameBorderResolver.Resolve(ctx, DRAVOLIOSurfaceFrameStrength.Level6)
            frameSpec = ScaleStatusBannerBorderSpec(frameSpec, surface.Dpi)
            _frameBorder.Draw(canvas, surface.Bounds, surface.Radius, surface.Dpi, frameSpec)
        End Sub

        ''' <summary>
        ''' Each width is multiplied by the dpi and kept above a small floor so the lines stay
        ''' visible at low dpi. For example, a 0.5 outer stroke at dpi 1 becomes 0.55. The blur
        ''' sigma may fall to zero.
        ''' </summary>
        Private Shared Function ScaleStatusBannerBorderSpec(spec As DRAVOLIOSurfaceFrameBorderSpec,
                                                            dpi As Single) As DRAVOLIOSurfaceFrameBorderSpec
            Dim safeDpi = PixelSnap.SafeDpi(dpi)
            spec.OuterStrokePx = Math.Max(0.55F, spec.OuterStrokePx * safeDpi)
            spec.InnerStrokePx = Math.Max(0.5F, spec.InnerStrokePx * safeDpi)
            spec.HairlineStrokePx = Math.Max(0.6F, spec.HairlineStrokePx * safeDpi)
            spec.GlowStrokePx = Math.Max(0.55F, spec.GlowStrokePx * safeDpi)
            spec.InnerInsetPx = Math.Max(0.5F, spec.InnerInsetPx * safeDpi)
            spec.GlowBlurSigmaPx = Math.Max(0.0F, spec.GlowBlurSigmaPx * safeDpi)
            Return spec
        End Function

        ''' <summary>
        ''' The radius is capped at half the rectangle height. The four radii follow Skia's order of
        ''' upper-left, upper-right, lower-right and lower-left, so left-to-right text rounds the
        ''' left corners and right-to-left text rounds the right ones. The caller owns the returned
        ''' path and disposes it.
        ''' </summary>
        Private Shared Function BuildContentMaterialPath(materialRect As SKRect,
                                                         radius As Single,
                                                         isRtl As Boolean) As SKPath
            Dim path As New SKPath()
            Dim selectedRadius = PixelSnap.SafeRadius(Math.Min(radius, materialRect.Height / 2.0F))
            Dim roundRect As New SKRoundRect()

            If isRtl Then
                roundRect.SetRectRadii(materialRect, New SKPoint() {
                    New SKPoint(0.0F, 0.0F),
                    New SKPoint(selectedRadius, selectedRadius),
                    New SKPoint(selectedRadius, selectedRadius),
                    New SKPoint(0.0F, 0.0F)
                })
            Else
                roundRect.SetRectRadii(materialRect, New SKPoint() {
                    New SKPoint(selectedRadius, selectedRadius),
                    New SKPoint(0.0F, 0.0F),
                    New SKPoint(0.0F, 0.0F),
                    New SKPoint(selectedRadius, selectedRadius)
                })
            End If

            path.AddRoundRect(roundRect, SKPathDirection.Clockwise)
            Return path
        End Function

        ''' <summary>
        ''' Builds the rounded outline used as the clip by the wash, accent and plate steps. Each
        ''' caller disposes it once the clip is set.
        ''' </summary>
        Private Shared Function BuildOuterCardPath(bounds As SKRect, radius As Single) As SKPath
            Dim path As New SKPath()
            path.AddRoundRect(bounds, radius, radius, SKPathDirection.Clockwise)
            Return path
        End Function

        ''' <summary>
        ''' The badge is drawn before the text and only when the layout placed one. Text is skipped
        ''' for a rectangle of one pixel or less.
        ''' </summary>
        Private Sub DrawContent(canvas As SKCanvas,
                                ctx As JalriRexContext,
                                layout As StatusBannerChromeLayout,
                                toneColor As SKColor,
                                titleText As String,
                                messageText As String,
                                isRtl As Boolean,
                                dpi As Single)
            If layout.HasBadge Then
                DrawIcon(canvas, layout.IconBadgeRect, toneColor, _tone, dpi)
            End If

            If layout.TextRect.Width <= 1.0F OrElse layout.TextRect.Height <= 1.0F Then Return
            DrawTextBlock(canvas, ctx, titleText, messageText, layout.TextRect, toneColor, isRtl, dpi)
        End Sub

        Private Sub DrawTextBlock(canvas As SKCanvas,
                                  ctx As JalriRexContext,
                                  titleText As String,
                                  messageText As String,
                                  bounds As SKRect,
                                  toneColor As SKColor,
                                  isRtl As Boolean,
                                  dpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse ctx.Typography Is Nothing OrElse
               bounds.Width <= 2.0F OrElse bounds.Height <= 2.0F Then
                Return
            End If

            ' The title colour is the policy title colour mixed 36% toward the tone, with
            ' TitleTextAlpha. The message keeps the policy message colour with no tone mixed in.
            Dim titleColor = ColorMath.Mix(DRAVOLIOStatusBannerVisualPolicy.ResolveTitleColor(ctx), toneColor, 0.36F).WithAlpha(StatusBannerTokens.TitleTextAlpha)
            Dim titlePaint = ctx.Typography.GetPaint(DRAVOLIOTextStyle.Small, titleColor)
            Dim messagePaint = ctx.Typography.GetPaint(DRAVOLIOTextStyle.Body, DRAVOLIOStatusBannerVisualPolicy.ResolveMessageColor(ctx))

            If titlePaint Is Nothing OrElse messagePaint Is Nothing Then Return

            ' The title wraps to at most one line and the message to at most MaxMessageLines. When
            ' wrapping returns nothing, the raw text is used as the single line, so each block
            ' always has a line to lay out.
            Dim titleLines = DRAVOLIOStatusBannerVisualPolicy.BuildWrappedLines(titleText, titlePaint, bounds.Width, 1)
            Dim messageLines = DRAVOLIOStatusBannerVisualPolicy.BuildWrappedLines(messageText, messagePaint, bounds.Width, DRAVOLIOStatusBannerVisualPolicy.MaxMessageLines)

            If titleLines.Count = 0 Then
                titleLines.Add(titleText)
            End If
            If messageLines.Count = 0 Then
                messageLines.Add(messageText)
            End If

            ' Each line height is at least its DIP token times dpi, or 1.25 times the font size,
            ' whichever is larger; a 14 px body font gives 17.5.
            Dim titleLineHeight = Math.Max(StatusBannerTokens.TitleLineHeightDip * dpi, titlePaint.TextSize * 1.25F)
            Dim messageLineHeight = Math.Max(StatusBannerTokens.MessageLineHeightDip * dpi, messagePaint.TextSize * 1.25F)
            Dim titleSpacing = StatusBannerTokens.TitleMessageGapDip * dpi
            Dim totalHeight = titleLineHeight + titleSpacing + messageLineHeight * Math.Max(1, messageLines.Count)
            ' The block is vertically centred on the text rectangle from its computed height, so a
            ' tall block can extend past the top and bottom padding.
            Dim textTop = bounds.MidY - totalHeight / 2.0F

            DrawLines(canvas, titleLines, titlePaint, bounds, textTop, titleLineHeight, isRtl)
            textTop += titleLineHeight + titleSpacing
            DrawLines(canvas, messageLines, messagePaint, bounds, textTop, messageLineHeight, isRtl)
        End Sub

        ''' <summary>
        ''' The first baseline is top minus the font ascent, which is negative in Skia, so the glyph
        ''' tops start at top. Each line, including an empty one, moves the baseline down by
        ''' lineHeight, and drawing stops once a baseline is more than one line below the bottom.
        ''' </summary>
        Private Shared Sub DrawLines(canvas As SKCanvas,
                                     lines As List(Of String),
                                     paint As SKPaint,
                                     bounds As SKRect,
                                     top As Single,
                                     lineHeight As Single,
                                     isRtl As Boolean)
            If canvas Is Nothing OrElse lines Is Nothing OrElse paint Is Nothing Then Return

            Dim baseline = top - paint.FontMetrics.Ascent
            For Each lineText In lines
                If baseline > bounds.Bottom + lineHeight Then Exit For
                If Not String.IsNullOrEmpty(lineText) Then
                    Dim drawX = bounds.Left
                    If isRtl Then
                        ' Right-to-left lines are right-aligned by subtracting the shaped width
                        ' from the right edge. Both x and the baseline are snapped before drawing.
                        drawX = bounds.Right - DRAVOLIOShapedText.MeasureWidth(lineText, paint)
                    End If

                    DRAVOLIOShapedText.Draw(canvas, lineText, DRAVOLIOTextCrispRendering.SnapTextX(drawX), DRAVOLIOTextCrispRendering.SnapBaseline(baseline), paint)
                End If

                baseline += lineHeight
            Next
        End Sub

        ''' <summary>
        ''' Draws a shadow offset downward by at least 1 px (1.5 px per dpi), a translucent white
        ''' disc, and a tone-coloured outline at least 1 px wide. Inside it goes a tone disc at 58%
        ''' of the badge with a white outline glyph inset 20% on each side. For a 30 px badge, the
        ''' disc is 17.4 px and the glyph area 10.44 px.
        ''' </summary>
        Private Shared Sub DrawIcon(canvas As SKCanvas,
                                    bounds As SKRect,
                                    color As SKColor,
                                    tone As DRAVOLIOToastTone,
                                    dpi As Single)
            If canvas Is Nothing OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            Dim shadowBounds = bounds
            shadowBounds.Offset(0.0F, Math.Max(1.0F, 1.5F * dpi))
            DRAVOLIOShadowPainter.DrawFlatOvalShadow(canvas, shadowBounds, SKColors.Black.WithAlpha(StatusBannerTokens.IconBadgeShadowAlpha))

            Using basePaint As New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = SKColors.White.WithAlpha(StatusBannerTokens.IconBadgeFillAlpha)
            }
                canvas.DrawOval(bounds, basePaint)
            End Using

            Using strokePaint As New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, dpi),
                .Color = color.WithAlpha(StatusBannerTokens.IconBadgeBorderAlpha)
            }
                canvas.DrawOval(bounds, strokePaint)
            End Using

            Dim symbolSize = Math.Min(bounds.Width, bounds.Height) * 0.58F
            Dim symbolRect As New SKRect(
                bounds.MidX - symbolSize / 2.0F,
                bounds.MidY - symbolSize / 2.0F,
                bounds.MidX + symbolSize / 2.0F,
                bounds.MidY + symbolSize / 2.0F)

            Using bulbPaint As New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = color.WithAlpha(StatusBannerTokens.IconFillAlpha)
            }
                canvas.DrawOval(symbolRect, bulbPaint)
            End Using

            Dim iconRect As New SKRect(
                symbolRect.Left + symbolRect.Width * 0.2F,
                symbolRect.Top + symbolRect.Height * 0.2F,
                symbolRect.Right - symbolRect.Width * 0.2F,
                symbolRect.Bottom - symbolRect.Height * 0.2F)

            ' The glyph kind comes from the tone through the policy, so each tone maps to its icon
            ' without a separate icon property.
            DRAVOLIOIconPainter.Draw(canvas, iconRect, PixelSnap.SafeDpi(dpi), DRAVOLIOStatusBannerVisualPolicy.ResolveIconKind(tone), SKColors.White.WithAlpha(StatusBannerTokens.IconGlyphAlpha), DRAVOLIOIconStyle.Outline, Nothing)
        End Sub

        ''' <summary>
        ''' Used by both measuring and drawing, so the text that is measured is the text that is
        ''' drawn. Title resolution also receives the current tone.
        ''' </summary>
        Private Function ResolveTitleText() As String
            Return DRAVOLIOStatusBannerVisualPolicy.ResolveTitleText(_title, _tone)
        End Function

        Private Function ResolveMessageText() As String
            Return DRAVOLIOStatusBannerVisualPolicy.ResolveMessageText(_message)
        End Function

        ''' <summary>
        ''' The flag is set before any cleanup, so a second or re-entrant call returns at once. Each
        ''' painter is released in its own Try, so a failure in one does not skip the other or the
        ''' base Dispose.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If _disposedLocal Then
                Return
            End If

            _disposedLocal = True

            If disposing Then
                Try
                    _primitives.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    _frameBorder.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Returns the manifest from CreateCurrent and reads no state from this instance.
        ''' </summary>
        Friend Function CreateStatusBannerReadinessManifest() As DRAVOLIOStatusBannerReadinessManifest
            Return DRAVOLIOStatusBannerReadinessManifest.CreateCurrent()
        End Function
    End Class
End Namespace
