' Draws a placeholder card for an empty view: a card surface, an accent wash, an optional circular
' illustration with an outlined icon, and a wrapped, centred title and description. Title,
' description and the illustration flag change through normalizing properties or the fluent With*
' methods, and each real change requests a layout refresh and a repaint. Layout hosts ask for
' preferred and minimum size, and both run the full MeasureIntrinsicSize pass. Painting runs
' Render, then DrawSubtleWash, then DrawContent, which hands wrapping, text direction and rect
' placement to DRAVOLIOEmptyStateContentPolicy before DrawIllustration and DrawLines paint.
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Icons
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.TextRendering
Imports ZenleNor.Theming
Imports ZenleNor.Values.DRAVOLIOTypography
Imports SkiaSharp

Namespace ZenleNor.Controls
    ''' <summary>
    ''' Sealed control that takes part in host layout through both the layout-participant and
    ''' intrinsic-size contracts, and paints itself in Render.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOEmptyState
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Owned by this instance and disposed in Dispose; it paints the card surface under the
        ''' wash and content.
        ''' </summary>
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Resolved once for the type and shared by every instance; it supplies the card style and
        ''' the corner radius that DrawSubtleWash reuses so the wash matches the card.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOEmptyState))

        Private _title As String = String.Empty
        Private _description As String = String.Empty
        Private _showIllustration As Boolean = True
        Private _disposedLocal As Boolean

        ''' <summary>
        ''' A plain construction keeps empty text and shows the illustration.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Writes the normalized text straight into the fields, so building an instance raises no
        ''' text-changed event and asks for no layout refresh.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing, Optional description As String = Nothing) As DRAVOLIOEmptyState
            Return New DRAVOLIOEmptyState() With {
                ._title = DRAVOLIOEmptyStateContentPolicy.NormalizeText(title),
                ._description = DRAVOLIOEmptyStateContentPolicy.NormalizeText(description)
            }
        End Function

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' Normalizes before comparing, so two inputs that normalize to the same text count
                ' as no change.
                Dim normalized As String = DRAVOLIOEmptyStateContentPolicy.NormalizeText(value)
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                _title = normalized
                ' The text-changed event fires before the layout and repaint requests, so
                ' listeners see the new value first.
                RaiseTextChanged()
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOEmptyState.Title")

                InvalidateVisual()
            End Set
        End Property

        Public Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                Dim normalized As String = DRAVOLIOEmptyStateContentPolicy.NormalizeText(value)
                If String.Equals(_description, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                _description = normalized
                RaiseTextChanged()
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOEmptyState.Description")

                InvalidateVisual()
            End Set
        End Property

        Public Property ShowIllustration As Boolean
            Get
                Return _showIllustration
            End Get
            Set(value As Boolean)
                If _showIllustration = value Then
                    Return
                End If

                _showIllustration = value
                ' Only height depends on this flag, but the full layout refresh is still
                ' requested; no text-changed event is raised because no text changed.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOEmptyState.ShowIllustration")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' The fluent setters go through the properties, so they normalize and notify exactly as
        ''' direct assignment does.
        ''' </summary>
        Public Function WithTitle(value As String) As DRAVOLIOEmptyState
            Title = value
            Return Me
        End Function

        Public Function WithDescription(value As String) As DRAVOLIOEmptyState
            Description = value
            Return Me
        End Function

        Public Function WithIllustration(value As Boolean) As DRAVOLIOEmptyState
            ShowIllustration = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOEmptyState
            SetSize(sizeIntent)
            Return Me
        End Function

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            ' Preferred and minimum size each run a complete measurement and keep one field of the
            ' result.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            ' Later steps rely on a usable context even when the caller passes none.
            Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim titleSize As SKSize = MeasureText(sizeContext, ResolveTitleText(), DRAVOLIOTextStyle.Title)
            Dim descriptionSize As SKSize = MeasureText(sizeContext, ResolveDescriptionText(), DRAVOLIOTextStyle.Body)
            Dim illustrationHeight As Single = ResolveIllustrationSlotHeight()

            ' Only measured widths feed the size, and width takes the wider of the two texts.
            Dim contentWidth As Single = Math.Max(titleSize.Width, descriptionSize.Width)
            ' The text width is capped at MaxTextWidthDip, then 56 is added and the result is
            ' raised to MinWidthDip. For example, with a 280 cap, 300 wide text gives 56 + 280 =
            ' 336 before the minimum applies.
            Dim desiredWidth As Single = Math.Max(Values.EmptyStateTokens.MinWidthDip, 56.0F + Math.Min(contentWidth, Values.EmptyStateTokens.MaxTextWidthDip))
            ' The two text bands in the height are fixed amounts rather than the measured text
            ' heights. The illustration slot and its gap add height only while the illustration is
            ' shown.
            Dim desiredHeight As Single = Math.Max(Values.EmptyStateTokens.MinHeightDip,
                Values.EmptyStateTokens.PaddingTopDip +
                illustrationHeight +
                (If(_showIllustration, Values.EmptyStateTokens.IllustrationTextGapDip, 0.0F)) +
                56.0F +
                Values.EmptyStateTokens.TitleDescriptionGapDip +
                66.0F +
                Values.EmptyStateTokens.PaddingBottomDip)

            Dim minSize As New SKSize(Values.EmptyStateTokens.MinWidthDip, Values.EmptyStateTokens.MinHeightDip)
            ' Top and bottom padding come from separate tokens, and one horizontal token serves
            ' both sides, matching the insets DrawContent applies.
            Dim padding As New DRAVOLIOLayoutInset(Values.EmptyStateTokens.PaddingHorizontalDip, Values.EmptyStateTokens.PaddingTopDip, Values.EmptyStateTokens.PaddingHorizontalDip, Values.EmptyStateTokens.PaddingBottomDip)

            Return DRAVOLIOSizeResolver.FromMeasured(
                New SKSize(desiredWidth, desiredHeight),
                minSize,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                sizeContext,
                True,
                False,
                padding,
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Private Function MeasureText(context As DRAVOLIOSizeContext, text As String, style As DRAVOLIOTextStyle) As SKSize
            ' Empty or null text is measured as a single space rather than as empty. Wrapping
            ' width is capped at the same MaxTextWidthDip used for the width formula.
            Return DRAVOLIOLayoutTextMeasureGateway.Measure(If(context Is Nothing, Nothing, context.IntegrationContext), If(String.IsNullOrEmpty(text), " ", text), style, Values.EmptyStateTokens.MaxTextWidthDip, True).Size
        End Function

        Private Function ResolveIllustrationSlotHeight() As Single
            If Not _showIllustration Then Return 0.0F
            Return Values.EmptyStateTokens.IllustrationDiameterDip
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' With no layout context, the same default context as MeasureIntrinsicSize's fallback
            ' is used.
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' Null inputs and bounds of 1px or less draw nothing, and the check is repeated after
            ' snapping because snapping can shrink the rect.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1F OrElse pixelBounds.Height <= 1F Then Return

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)

            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1F OrElse bounds.Height <= 1F Then Return

            ' Paint order matters: the card surface first, then the translucent wash over it, then
            ' illustration and text on top.
            _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)
            DrawSubtleWash(canvas, ctx, bounds, dpi)
            DrawContent(canvas, ctx, bounds, dpi)
        End Sub

        Private Sub DrawSubtleWash(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, dpi As Single)
            Dim accent As SKColor = DRAVOLIOEmptyStateContentPolicy.ResolveAccentColor(ctx)
            ' Uses the contract's surface radius for these bounds so the wash corners line up with
            ' the card drawn just before.
            Dim radius As Single = DRAVOLIOVisualPrimitivesPainter.ResolveSurfaceRadiusPx(_contract, bounds, dpi)
            radius = PixelSnap.SafeRadius(radius)

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(Values.EmptyStateTokens.WashAlpha)
            }
                canvas.DrawRoundRect(bounds, radius, radius, paint)
            End Using
        End Sub

        Private Sub DrawContent(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, dpi As Single)
            Select Case True
                ' Without typography there are no paints to measure or draw text with, so no
                ' content is drawn, although the card and wash already are.
                Case ctx.Typography Is Nothing
                    Return
            End Select

            ' Padding tokens are in DIPs and are scaled by dpi into pixels; at dpi 2, a 24 DIP pad
            ' insets 48px.
            Dim contentRect As New SKRect(
                bounds.Left + Values.EmptyStateTokens.PaddingHorizontalDip * dpi,
                bounds.Top + Values.EmptyStateTokens.PaddingTopDip * dpi,
                bounds.Right - Values.EmptyStateTokens.PaddingHorizontalDip * dpi,
                bounds.Bottom - Values.EmptyStateTokens.PaddingBottomDip * dpi)
            Dim title As String = ResolveTitleText()
            Dim description As String = ResolveDescriptionText()

            Select Case True
                Case contentRect.Width <= 1F, contentRect.Height <= 1F
                    Return
            End Select

            Dim titlePaint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTextStyle.Title, DRAVOLIOEmptyStateContentPolicy.ResolveTitleColor(ctx))
            Dim descriptionPaint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTextStyle.Body, DRAVOLIOEmptyStateContentPolicy.ResolveDescriptionColor(ctx))
            Select Case True
                Case titlePaint Is Nothing, descriptionPaint Is Nothing
                    Return
            End Select

            ' Wraps to the narrower of the content width and the DIP text cap in pixels. For
            ' example, a 280 DIP cap at dpi 2 limits lines to 560px even in a wider card.
            Dim wrapWidth As Single = Math.Min(contentRect.Width, Values.EmptyStateTokens.MaxTextWidthDip * dpi)
            Dim titleLines As List(Of String) = DRAVOLIOEmptyStateContentPolicy.BuildWrappedLines(title, titlePaint, wrapWidth, DRAVOLIOEmptyStateContentPolicy.MaxTitleLines)
            Dim descriptionLines As List(Of String) = DRAVOLIOEmptyStateContentPolicy.BuildWrappedLines(description, descriptionPaint, wrapWidth, DRAVOLIOEmptyStateContentPolicy.MaxDescriptionLines)
            ' One direction decision covers both texts, so title and description always align the
            ' same way.
            Dim isRtl As Boolean = DRAVOLIOEmptyStateContentPolicy.ResolveTextIsRtl(title, description)
            ' Line counts come after wrapping, so the plan sizes the title and description rects
            ' from the real number of lines.
            Dim contentPlan As DRAVOLIOEmptyStateContentPlan = DRAVOLIOEmptyStateContentPolicy.BuildContentPlan(
                    contentRect,
                    dpi,
                    Me._showIllustration,
                    titleLines.Count,
                    descriptionLines.Count)

            If contentPlan.HasIllustration Then DrawIllustration(canvas, ctx, contentPlan.IllustrationRect, dpi)
            DrawLines(canvas, titleLines, titlePaint, contentPlan.TitleRect, contentPlan.TitleLineHeightPx, isRtl)
            DrawLines(canvas, descriptionLines, descriptionPaint, contentPlan.DescriptionRect, contentPlan.DescriptionLineHeightPx, isRtl)
        End Sub

        ''' <summary>
        ''' Shared and stateless: everything it draws is scaled from the given bounds and dpi.
        ''' </summary>
        Private Shared Sub DrawIllustration(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, dpi As Single)
            Select Case True
                Case canvas Is Nothing, bounds.Width <= 1F, bounds.Height <= 1F
                    Return
            End Select

            Dim accent As SKColor = DRAVOLIOEmptyStateContentPolicy.ResolveAccentColor(ctx)
            Dim textMuted As SKColor = DRAVOLIOEmptyStateContentPolicy.ResolveDescriptionColor(ctx)
            ' The corner radius scales with the slot width and never drops below 1px.
            Dim baseRadius As Single = Math.Max(1.0F, bounds.Width * Values.EmptyStateTokens.IllustrationCornerRatio)

            Using halo As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(Values.EmptyStateTokens.IllustrationHaloAlpha)}
                ' The halo's diameter equals the slot width, centred on the slot.
                canvas.DrawCircle(bounds.MidX, bounds.MidY, bounds.Width * 0.5F, halo)
            End Using

            ' Insets 21% from the sides and bottom and 25% from the top; a 100px slot gives a card
            ' from 21 to 79 across and 25 to 79 down.
            Dim cardRect As New SKRect(
                bounds.Left + bounds.Width * 0.21F,
                bounds.Top + bounds.Height * 0.25F,
                bounds.Right - bounds.Width * 0.21F,
                bounds.Bottom - bounds.Height * 0.21F)

            Using cardPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = SKColors.White.WithAlpha(Values.EmptyStateTokens.IllustrationCardAlpha)
            }
                canvas.DrawRoundRect(cardRect, baseRadius, baseRadius, cardPaint)
            End Using

            Using borderPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, Values.EmptyStateTokens.IllustrationStrokeDip * dpi),
                .Color = accent.WithAlpha(Values.EmptyStateTokens.IllustrationStrokeAlpha)
            }
                canvas.DrawRoundRect(cardRect, baseRadius, baseRadius, borderPaint)
            End Using

            ' Insets the icon 27% across and 18% down inside the card; the 58 by 54 card above
            ' gives an icon about 26.7 by 34.6px.
            Dim iconRect As New SKRect(
                cardRect.Left + cardRect.Width * 0.27F,
                cardRect.Top + cardRect.Height * 0.18F,
                cardRect.Right - cardRect.Width * 0.27F,
                cardRect.Bottom - cardRect.Height * 0.18F)

            DRAVOLIOIconPainter.Draw(
                canvas,
                iconRect,
                dpi,
                DRAVOLIOEmptyStateContentPolicy.ResolveIllustrationKind(),
                textMuted.WithAlpha(Values.EmptyStateTokens.IllustrationLineAlpha),
                DRAVOLIOIconStyle.Outline,
                Nothing)
        End Sub

        Private Shared Sub DrawLines(canvas As SKCanvas, lines As List(Of String), paint As SKPaint, bounds As SKRect, lineHeight As Single, isRtl As Boolean)
            Select Case True
                Case canvas Is Nothing, lines Is Nothing, paint Is Nothing, bounds.Width <= 1F, bounds.Height <= 1F
                    Return
            End Select

            ' Skia's ascent is negative, so subtracting it puts the first baseline one ascent
            ' below the top edge.
            Dim y As Single = bounds.Top - paint.FontMetrics.Ascent

            For Each line As String In lines
                ' Drawing stops only once the baseline passes one line height below the bounds, so
                ' a line slightly beyond the bottom can still be drawn.
                If y > bounds.Bottom + lineHeight Then Exit For

                ' Empty lines are not drawn but still advance y, keeping the spacing of later
                ' lines.
                If Not String.IsNullOrEmpty(line) Then
                    Dim width As Single = DRAVOLIOShapedText.MeasureWidth(line, paint)
                    ' Right-to-left text is right-aligned, and other text is centred; a 120px line
                    ' in a 200px box starts 40px in from the left.
                    Dim x As Single = If(isRtl,
                                            bounds.Right - width,
                                            bounds.Left + (bounds.Width - width) / 2.0F)
                    DRAVOLIOShapedText.Draw(canvas, line, x, y, paint)
                End If

                y += lineHeight
            Next
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The local flag makes repeat calls return at once, so the painter is disposed only
            ' once.
            Select Case True
                Case _disposedLocal
                    Return
            End Select

            _disposedLocal = True

            ' Managed cleanup runs only on an explicit dispose, and a failure there is passed to
            ' the silencer so base disposal still runs.
            If disposing Then
                Try
                    _primitives.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Feedback\EmptyState\DRAVOLIOEmptyState.vb", 358)
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

        Private Function ResolveTitleText() As String
            ' The policy may substitute text for an empty title, so measuring and drawing both
            ' read through this method rather than the raw field.
            Return DRAVOLIOEmptyStateContentPolicy.ResolveTitleText(_title)
        End Function

        Private Function ResolveDescriptionText() As String
            Return DRAVOLIOEmptyStateContentPolicy.ResolveDescriptionText(_description)
        End Function

        ''' <summary>
        ''' Returns the policy's current manifest and reads nothing from this instance.
        ''' </summary>
        Friend Function CreateEmptyStateReadinessManifest() As DRAVOLIOEmptyStateReadinessManifest
            Return DRAVOLIOEmptyStateReadinessManifest.CreateCurrent()
        End Function
    End Class
End Namespace
