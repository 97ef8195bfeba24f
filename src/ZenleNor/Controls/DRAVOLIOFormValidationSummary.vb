' Renders a card that summarizes form validation: a title with a count line, three chips for
' total, error and warning counts, a scrollable list of field-and-message rows, and a footer.
' Messages come in through AddMessage or ApplyFormValidationSummaryInternal, which normalize text
' through the policy class and cap the list at MaxMessages; each real change requests a layout
' refresh, invalidates and raises FormValidationSummaryChanged. Scroll state is the pair
' _topMessageIndex and _selectedMessageIndex, reconciled by NormalizeScrollState: Navigable mode
' moves a selection the view follows, Passive mode moves only the top row. DrawMessages writes
' _visibleMessageCapacity from the rendered height, and the footer, wheel, keyboard-focus and
' scroll checks all read that stored value, so they reflect the last render.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Windows.Forms
Imports ZenleNor.Architecture
Imports ZenleNor.Controls.DRAVOLIOControlBase
Imports ZenleNor.Controls
Imports ZenleNor.Composition
Imports ZenleNor.Diagnostics
Imports ZenleNor.FormValidation
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.TextInput
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.Values.DRAVOLIOTypography
Imports SkiaSharp

Namespace ZenleNor.Controls
    Public NotInheritable Class DRAVOLIOFormValidationSummary
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and shared by every instance; Render passes it to the card
        ''' surface painter.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOFormValidationSummary))

        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Insertion-ordered rows; _topMessageIndex and _selectedMessageIndex are positions in this
        ''' list, so any change to it must be followed by NormalizeScrollState or an explicit reset.
        ''' </summary>
        Private ReadOnly _messages As New List(Of SummaryMessageState)()

        Private _title As String = "Validation summary"
        Private _interactionMode As DRAVOLIOFormValidationSummaryInteractionMode = DRAVOLIOFormValidationSummaryInteractionMode.Navigable
        ''' <summary>
        ''' Index of the first drawn row; Passive scrolling moves only this value.
        ''' </summary>
        Private _topMessageIndex As Integer
        ''' <summary>
        ''' Minus one means no selection; it holds that value whenever the list is empty or the mode
        ''' is Passive.
        ''' </summary>
        Private _selectedMessageIndex As Integer = -1
        ''' <summary>
        ''' Starts at the token maximum and is overwritten by DrawMessages with the number of rows
        ''' that fit. Before the first render, scroll and focus decisions use the token value.
        ''' </summary>
        Private _visibleMessageCapacity As Integer = FormValidationSummaryTokens.MaxVisibleMessages

        Public Event FormValidationSummaryChanged As EventHandler

        ''' <summary>
        ''' Keeps field defaults, so the title keeps its initial literal without passing through
        ''' NormalizeTitle.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Sets the backing field inside the initializer, so no layout refresh, invalidation or
        ''' change event happens, unlike assigning Title later.
        ''' </summary>
        Public Shared Function Create(Optional ByVal title As String = Nothing) As DRAVOLIOFormValidationSummary
            Return New DRAVOLIOFormValidationSummary() With {._title = DRAVOLIOFormValidationSummaryPolicy.NormalizeTitle(title)}
        End Function

        <Category("DRAVOLIO Summary")>
        <Description("Human-readable title shown by the form validation summary. Changing the title raises FormValidationSummaryChanged.")>
        Public Property Title As String
            Get
                Return _title
            End Get
            Set(ByVal value As String)
                ' Comparison is done on the normalized form, so assigning a value that normalizes
                ' to the current title is a no-op and raises no event.
                Dim normalized As String = DRAVOLIOFormValidationSummaryPolicy.NormalizeTitle(value)
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
                _title = normalized
                ' Layout is refreshed and the visual invalidated before the event is raised, so
                ' handlers observe the new title already applied.
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOFormValidationSummary) & ".Title")
                InvalidateVisual()
                RaiseFormValidationSummaryChangedSafe()
            End Set
        End Property

        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public ReadOnly Property MessageCount As Integer
            Get
                Return _messages.Count
            End Get
        End Property

        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public ReadOnly Property ErrorCount As Integer
            Get
                ' Counts by scanning the whole list on each read; the list length is bounded by
                ' MaxMessages.
                Dim count As Integer
                For Each item As SummaryMessageState In _messages
                    If item.State = DRAVOLIOTextValidationState.Error Then count += 1
                Next
                Return count
            End Get
        End Property

        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public ReadOnly Property WarningCount As Integer
            Get
                Dim count As Integer
                For Each item As SummaryMessageState In _messages
                    If item.State = DRAVOLIOTextValidationState.Warning Then count += 1
                Next
                Return count
            End Get
        End Property

        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public ReadOnly Property SummaryText As String
            Get
                ' Recomputes on every read: MessageCount is the list count, while ErrorCount and
                ' WarningCount each make a full pass. Render reads it once per frame through
                ' DrawHeader.
                Return DRAVOLIOFormValidationSummaryPolicy.BuildSummary(MessageCount, ErrorCount, WarningCount)
            End Get
        End Property

        <Category("DRAVOLIO Summary")>
        <Description("When Navigable, the user may select and scroll messages. When Passive, the summary is informational and scrollable but does not own focus or selected state.")>
        <TypeConverter(GetType(EnumConverter))>
        Public Property InteractionMode As DRAVOLIOFormValidationSummaryInteractionMode
            Get
                Return _interactionMode
            End Get
            Set(ByVal value As DRAVOLIOFormValidationSummaryInteractionMode)
                ' Any value other than Navigable, including an undefined enum value, becomes
                ' Passive.
                Dim normalized As DRAVOLIOFormValidationSummaryInteractionMode = NormalizeInteractionMode(value)
                If _interactionMode = normalized Then Return
                _interactionMode = normalized
                ' Leaving Navigable drops the selection. Returning to Navigable starts from minus
                ' one, and NormalizeScrollState then takes whatever ClampIndex makes of it.
                If _interactionMode = DRAVOLIOFormValidationSummaryInteractionMode.Passive Then
                    _selectedMessageIndex = -1
                End If
                NormalizeScrollState()
                InvalidateVisual()
                RaiseFormValidationSummaryChangedSafe()
            End Set
        End Property

        Friend ReadOnly Property SelectedMessageIndex As Integer
            Get
                ' Reading this property normalizes state as a side effect, so a getter call can
                ' move _topMessageIndex.
                NormalizeScrollState()
                Return _selectedMessageIndex
            End Get
        End Property

        Friend Function ScrollToMessage(ByVal index As Integer) As Boolean
            If _messages.Count = 0 Then Return False
            ' Out-of-range requests, such as a page step past either end, are settled by
            ' ClampIndex rather than refused here; only a negative result is treated as failure.
            Dim normalizedIndex As Integer = DRAVOLIOFormValidationSummaryPolicy.ClampIndex(index, _messages.Count)
            If normalizedIndex < 0 Then Return False
            ' The return value reports only whether the selection moved, which OnKeyDown passes
            ' back as its handled flag.
            Dim changed As Boolean = normalizedIndex <> _selectedMessageIndex
            _selectedMessageIndex = normalizedIndex
            ' Moves the top row only as far as needed to keep the selection within the visible
            ' window. This method invalidates but never raises FormValidationSummaryChanged.
            _topMessageIndex = DRAVOLIOFormValidationSummaryPolicy.EnsureVisibleIndex(_selectedMessageIndex, _topMessageIndex, _messages.Count, _visibleMessageCapacity)
            ' Nothing here checks the interaction mode; in Passive mode the selection set above is
            ' cleared again by the next NormalizeScrollState.
            InvalidateVisual()
            Return changed
        End Function

        Friend Function ScrollNext() As Boolean
            ' Normalizing first makes the plus one start from a clamped selection and a top that
            ' matches the current capacity.
            NormalizeScrollState()
            Return ScrollToMessage(_selectedMessageIndex + 1)
        End Function

        Friend Function ScrollPrevious() As Boolean
            ' Mirror of ScrollNext; from the first message the request is index minus one, left to
            ' ClampIndex.
            NormalizeScrollState()
            Return ScrollToMessage(_selectedMessageIndex - 1)
        End Function

        Public Function AddMessage(ByVal fieldLabel As String,
                                   ByVal message As String,
                                   Optional ByVal state As DRAVOLIOTextValidationState = DRAVOLIOTextValidationState.Error) As DRAVOLIOFormValidationSummary
            ' Once the cap is reached, further calls are dropped silently and still return Me for
            ' chaining, so callers cannot tell a message was lost.
            If _messages.Count >= FormValidationSummaryTokens.MaxMessages Then Return Me

            ' Label, text and state are normalized at entry, so every stored row already holds
            ' display-ready values.
            _messages.Add(New SummaryMessageState(
                DRAVOLIOFormValidationSummaryPolicy.NormalizeFieldLabel(fieldLabel),
                DRAVOLIOFormValidationSummaryPolicy.NormalizeMessage(message),
                DRAVOLIOFormValidationSummaryPolicy.NormalizeState(state)))

            ' The first added message becomes selected; in Passive mode the NormalizeScrollState
            ' call that follows clears it again.
            If _selectedMessageIndex < 0 Then _selectedMessageIndex = 0
            NormalizeScrollState()
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOFormValidationSummary) & ".AddMessage")
            InvalidateVisual()
            RaiseFormValidationSummaryChangedSafe()
            Return Me
        End Function

        Public Function ClearMessages() As DRAVOLIOFormValidationSummary
            ' Clearing an already empty list returns before any refresh or event.
            If _messages.Count = 0 Then Return Me
            _messages.Clear()
            ' Reset directly rather than through NormalizeScrollState, which would give the same
            ' top 0 and selection minus one for an empty list.
            _topMessageIndex = 0
            _selectedMessageIndex = -1
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOFormValidationSummary) & ".ClearMessages")
            InvalidateVisual()
            RaiseFormValidationSummaryChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Replaces the entire list. Unlike ClearMessages it always refreshes and raises the change
        ''' event, even when the incoming summary is null or equal to the current content.
        ''' </summary>
        Friend Function ApplyFormValidationSummaryInternal(ByVal summary As Global.ZenleNor.FormValidation.DRAVOLIOFormValidationSummary) As DRAVOLIOFormValidationSummary
            _messages.Clear()
            _topMessageIndex = 0
            _selectedMessageIndex = -1
            If summary IsNot Nothing Then
                For Each message As DRAVOLIOFormValidationMessage In summary.Messages
                    ' Null entries are skipped and do not count toward the MaxMessages cap.
                    If message Is Nothing Then Continue For
                    If _messages.Count >= FormValidationSummaryTokens.MaxMessages Then Exit For
                    ' IsError maps to Error and anything else to Warning, so applied messages
                    ' never carry another state, while AddMessage accepts whatever NormalizeState
                    ' returns.
                    _messages.Add(New SummaryMessageState(
                        DRAVOLIOFormValidationSummaryPolicy.NormalizeFieldLabel(message.FieldLabel),
                        DRAVOLIOFormValidationSummaryPolicy.NormalizeMessage(message.Message),
                        If(message.IsError, DRAVOLIOTextValidationState.Error, DRAVOLIOTextValidationState.Warning)))
                Next
            End If
            ' Selection starts at the first message; NormalizeScrollState clears it in Passive
            ' mode and sets top from the selection in Navigable mode.
            If _messages.Count > 0 Then _selectedMessageIndex = 0
            NormalizeScrollState()
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOFormValidationSummary) & ".ApplyFormValidationSummary")
            InvalidateVisual()
            RaiseFormValidationSummaryChangedSafe()
            Return Me
        End Function
        ''' <summary>
        ''' Goes through the Title property, so normalization, the unchanged check and the change
        ''' event all apply.
        ''' </summary>
        Public Function WithTitle(ByVal value As String) As DRAVOLIOFormValidationSummary
            Title = value
            Return Me
        End Function

        ''' <summary>
        ''' Goes through InteractionMode, so mode normalization and the selection reset for Passive
        ''' apply.
        ''' </summary>
        Public Function WithInteractionMode(ByVal mode As DRAVOLIOFormValidationSummaryInteractionMode) As DRAVOLIOFormValidationSummary
            InteractionMode = mode
            Return Me
        End Function

        Public Function AsPassiveInformation() As DRAVOLIOFormValidationSummary
            Return WithInteractionMode(DRAVOLIOFormValidationSummaryInteractionMode.Passive)
        End Function

        Public Function AsNavigableSummary() As DRAVOLIOFormValidationSummary
            Return WithInteractionMode(DRAVOLIOFormValidationSummaryInteractionMode.Navigable)
        End Function

        ''' <summary>
        ''' Stores the size intent that MeasureIntrinsicSize receives through SizeIntent.
        ''' </summary>
        Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOFormValidationSummary
            SetSize(sizeIntent)
            Return Me
        End Function

        Friend Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize
            ' Preferred and minimum sizes come from one measurement; this takes its desired size,
            ' GetMinLayoutSize its minimum.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Private Function IMASLayoutParticipant_GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return GetPreferredLayoutSize(context)
        End Function

        Friend Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Function IMASLayoutParticipant_GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return GetMinLayoutSize(context)
        End Function

        Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim controlContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Desired height grows with the message count through the token formula, but never
            ' drops below PreferredHeightDip.
            Dim messagesHeightDip As Single = FormValidationSummaryTokens.ResolveDesiredHeightDip(MessageCount)
            ' Minimum height is the larger of the zero-message and one-message heights, so the
            ' control can always show at least one row or the empty notice.
            Dim minHeightDip As Single = Math.Max(FormValidationSummaryTokens.ResolveDesiredHeightDip(0), FormValidationSummaryTokens.ResolveDesiredHeightDip(1))
            Dim desired As New SKSize(FormValidationSummaryTokens.DesiredWidthDip, Math.Max(FormValidationSummaryTokens.PreferredHeightDip, messagesHeightDip))
            Dim minimum As New SKSize(FormValidationSummaryTokens.MinimumWidthDip, minHeightDip)
            ' Width can grow up to MaximumWidthDip while height is fixed by the message count;
            ' padding is declared as content inset on every side, matching the inset Render
            ' applies.
            Return DRAVOLIOSizeResolver.FromMeasured(
                desired, minimum,
                New SKSize(FormValidationSummaryTokens.MaximumWidthDip, Single.PositiveInfinity),
                intent, controlContext,
                canGrowWidth:=True,
                canGrowHeight:=False,
                contentInset:=DRAVOLIOLayoutInset.All(FormValidationSummaryTokens.PaddingDip),
                visualOverflowInset:=DRAVOLIOLayoutInset.Empty,
                hitOverflowInset:=DRAVOLIOLayoutInset.Empty,
                isFallback:=False)
        End Function

        Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A null measure context falls back to the default size context instead of failing.
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub Render(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal pixelBounds As SKRect)
            ' Missing canvas or context, or bounds of one pixel or less, draw nothing.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1 OrElse pixelBounds.Height <= 1 Then Return
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim outer As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            ' Snapping can shrink the rectangle, so the size check is repeated on the snapped
            ' result.
            If outer.Width <= 1 OrElse outer.Height <= 1 Then Return

            _primitives.DrawCardSurface(canvas, ctx, outer, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)

            ' Padding is in DIP and is scaled to pixels before insetting, then snapped again so
            ' text rectangles start on pixel boundaries.
            Dim content As SKRect = PixelSnap.SnapRect(Inset(outer, FormValidationSummaryTokens.PaddingDip * dpi), dpi)
            If content.Width <= 1 OrElse content.Height <= 1 Then Return

            ' Direction comes from the policy without any argument from this control, so every
            ' instance mirrors the same way.
            Dim isRtl As Boolean = DRAVOLIOFormValidationSummaryPolicy.ResolveRightToLeft()
            DrawHeader(canvas, ctx, content, dpi, isRtl)
            DrawMetrics(canvas, ctx, content, dpi, isRtl)
            ' Order matters: DrawMessages stores the new visible capacity before DrawFooter reads
            ' it, so the footer range matches the rows drawn in this frame.
            DrawMessages(canvas, ctx, content, dpi, isRtl)
            DrawFooter(canvas, ctx, content, dpi, isRtl)
        End Sub

        Private Sub DrawHeader(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal content As SKRect, ByVal dpi As Single, ByVal isRtl As Boolean)
            Dim titleRect As New SKRect(content.Left, content.Top, content.Right, content.Top + FormValidationSummaryTokens.HeaderHeightDip * dpi)
            ' The title gets the full header width, with its alignment set by the reading
            ' direction.
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, titleRect, dpi, DRAVOLIOTextStyle.Title, DRAVOLIOFormValidationSummaryPolicy.ResolvePrimaryTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))
            ' Count text takes the trailing side, at most 230 DIP or 48 percent of the header. At
            ' dpi 1 with a 400 px header that is min(230, 192) = 192 px.
            Dim summaryWidth As Single = Math.Min(230.0F * dpi, titleRect.Width * 0.48F)
            Dim summaryRect As SKRect = If(isRtl,
                New SKRect(titleRect.Left, titleRect.Top, titleRect.Left + summaryWidth, titleRect.Bottom),
                New SKRect(titleRect.Right - summaryWidth, titleRect.Top, titleRect.Right, titleRect.Bottom))
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, SummaryText, summaryRect, dpi, DRAVOLIOTextStyle.Micro, DRAVOLIOFormValidationSummaryPolicy.ResolveMutedTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right))
        End Sub

        Private Sub DrawMetrics(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal content As SKRect, ByVal dpi As Single, ByVal isRtl As Boolean)
            Dim metricsTop As Single = content.Top + FormValidationSummaryTokens.HeaderHeightDip * dpi
            Dim metricsRect As New SKRect(content.Left, metricsTop, content.Right, metricsTop + FormValidationSummaryTokens.MetricsHeightDip * dpi)
            ' One third of the row minus a gap, held between 72 and 140 DIP. At dpi 1 and 600 px
            ' the third is 200, so chips are 140 px whenever the gap is under 60 DIP.
            Dim chipWidth As Single = Math.Min(140.0F * dpi, Math.Max(72.0F * dpi, metricsRect.Width / 3.0F - FormValidationSummaryTokens.ChipGapDip * dpi))
            ' Chips start at the leading edge: the left edge in left-to-right, the right edge in
            ' right-to-left, where each step below moves the next chip leftward.
            Dim firstLeft As Single = If(isRtl, metricsRect.Right - chipWidth, metricsRect.Left)
            ' Chips are inset 4 DIP from the top and bottom of the metrics band; each gets its own
            ' tint, accent for the total and the state colors for errors and warnings.
            DrawMetricChip(canvas, ctx, New SKRect(firstLeft, metricsRect.Top + 4.0F * dpi, firstLeft + chipWidth, metricsRect.Bottom - 4.0F * dpi), "Messages", MessageCount.ToString(CultureInfo.CurrentCulture), DRAVOLIOFormValidationSummaryPolicy.ResolveAccentColor(ctx), dpi, isRtl)
            firstLeft = If(isRtl, firstLeft - (chipWidth + FormValidationSummaryTokens.ChipGapDip * dpi), firstLeft + (chipWidth + FormValidationSummaryTokens.ChipGapDip * dpi))
            DrawMetricChip(canvas, ctx, New SKRect(firstLeft, metricsRect.Top + 4.0F * dpi, firstLeft + chipWidth, metricsRect.Bottom - 4.0F * dpi), "Errors", ErrorCount.ToString(CultureInfo.CurrentCulture), DRAVOLIOFormValidationSummaryPolicy.ResolveStateColor(ctx, DRAVOLIOTextValidationState.Error), dpi, isRtl)
            firstLeft = If(isRtl, firstLeft - (chipWidth + FormValidationSummaryTokens.ChipGapDip * dpi), firstLeft + (chipWidth + FormValidationSummaryTokens.ChipGapDip * dpi))
            DrawMetricChip(canvas, ctx, New SKRect(firstLeft, metricsRect.Top + 4.0F * dpi, firstLeft + chipWidth, metricsRect.Bottom - 4.0F * dpi), "Warnings", WarningCount.ToString(CultureInfo.CurrentCulture), DRAVOLIOFormValidationSummaryPolicy.ResolveStateColor(ctx, DRAVOLIOTextValidationState.Warning), dpi, isRtl)
        End Sub

        Private Sub DrawMetricChip(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal rect As SKRect, ByVal label As String, ByVal value As String, ByVal color As SKColor, ByVal dpi As Single, ByVal isRtl As Boolean)
            Dim chipRect As SKRect = PixelSnap.SnapRect(rect, dpi)
            ' The chip background is the tint at ChipFillAlpha; the value text below uses the same
            ' color at TextAlpha.
            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = color.WithAlpha(FormValidationSummaryTokens.ChipFillAlpha)}
                canvas.DrawRoundRect(chipRect, FormValidationSummaryTokens.ChipRadiusDip * dpi, FormValidationSummaryTokens.ChipRadiusDip * dpi, fill)
            End Using

            ' The value gets a fixed 34 DIP slot, from 8 to 42 DIP inside the trailing edge, and
            ' the label takes the rest of the chip from the leading 8 DIP inset.
            Dim valueRect As SKRect = If(isRtl,
                New SKRect(chipRect.Left + 8.0F * dpi, chipRect.Top, chipRect.Left + 42.0F * dpi, chipRect.Bottom),
                New SKRect(chipRect.Right - 42.0F * dpi, chipRect.Top, chipRect.Right - 8.0F * dpi, chipRect.Bottom))
            Dim labelRect As SKRect = If(isRtl,
                New SKRect(valueRect.Right, chipRect.Top, chipRect.Right - 8.0F * dpi, chipRect.Bottom),
                New SKRect(chipRect.Left + 8.0F * dpi, chipRect.Top, valueRect.Left, chipRect.Bottom))

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, label, labelRect, dpi, DRAVOLIOTextStyle.Micro, DRAVOLIOFormValidationSummaryPolicy.ResolveMutedTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, value, valueRect, dpi, DRAVOLIOTextStyle.Body, color.WithAlpha(FormValidationSummaryTokens.TextAlpha), If(isRtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right))
        End Sub

        Private Sub DrawMessages(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal content As SKRect, ByVal dpi As Single, ByVal isRtl As Boolean)
            ' The list band begins a fixed 66 DIP below the content top plus the gap; it is not
            ' derived from HeaderHeightDip or MetricsHeightDip, so changing those tokens does not
            ' move the list.
            Dim noticeTop As Single = content.Top + 66.0F * dpi + FormValidationSummaryTokens.MessagesTopGapDip * dpi
            ' The band ends above the footer and its gap, so the row count shrinks as the footer
            ' tokens grow.
            Dim noticeBottom As Single = content.Bottom - FormValidationSummaryTokens.FooterHeightDip * dpi - FormValidationSummaryTokens.MessagesFooterGapDip * dpi
            Dim messagesRect As SKRect = PixelSnap.SnapRect(New SKRect(content.Left, noticeTop, content.Right, noticeBottom), dpi)
            If messagesRect.Width <= 1 OrElse messagesRect.Height <= 1 Then Return

            If _messages.Count = 0 Then
                ' With an empty list the method returns before updating _visibleMessageCapacity,
                ' so that field keeps the value from the last non-empty render.
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "No validation messages", messagesRect, dpi, DRAVOLIOTextStyle.Small, DRAVOLIOFormValidationSummaryPolicy.ResolveMutedTextColor(ctx).WithAlpha(FormValidationSummaryTokens.EmptyTextAlpha), TypographyTextPrimitives.TextAlign.Center)
                Return
            End If

            ' First pass brings top and selection in range under the old capacity before the new
            ' one is measured.
            NormalizeScrollState()

            Dim rowHeight As Single = FormValidationSummaryTokens.RowHeightDip * dpi
            Dim rowGap As Single = FormValidationSummaryTokens.RowGapDip * dpi
            Dim visibleCapacity As Integer = ResolveVisibleMessageCapacity(messagesRect.Height, dpi)
            ' A band shorter than one row draws nothing and leaves the stored capacity unchanged.
            If visibleCapacity <= 0 Then Return
            _visibleMessageCapacity = visibleCapacity
            ' Second pass refits top and selection to the new capacity, for example after a resize
            ' that leaves fewer rows visible.
            NormalizeScrollState()
            ' Clamps the last window. With 10 messages, top 7 and capacity 4, only 3 rows are
            ' drawn.
            Dim visibleCount As Integer = Math.Min(visibleCapacity, _messages.Count - _topMessageIndex)
            For visibleOffset As Integer = 0 To visibleCount - 1
                Dim messageIndex As Integer = _topMessageIndex + visibleOffset
                ' Rows are stacked by a fixed stride of row height plus gap from the band top.
                Dim top As Single = messagesRect.Top + visibleOffset * (rowHeight + rowGap)
                Dim rowRect As SKRect = PixelSnap.SnapRect(New SKRect(messagesRect.Left, top, messagesRect.Right, top + rowHeight), dpi)
                Dim navigable As Boolean = _interactionMode = DRAVOLIOFormValidationSummaryInteractionMode.Navigable
                ' The selection highlight is drawn only in Navigable mode, even though the index
                ' is already minus one in Passive mode.
                Dim selected As Boolean = navigable AndAlso messageIndex = _selectedMessageIndex
                DrawMessageRow(canvas, ctx, rowRect, _messages(messageIndex), selected, navigable, dpi, isRtl)
            Next

            DrawScrollIndicator(canvas, messagesRect, dpi, DRAVOLIOFormValidationSummaryPolicy.ResolveAccentColor(ctx), isRtl, visibleCapacity)
        End Sub

        Private Shared Function ResolveVisibleMessageCapacity(ByVal messagesHeightPx As Single, ByVal dpi As Single) As Integer
            ' The scale is floored at 0.01 so a zero or negative dpi cannot give zero-height rows
            ' and a division by zero below.
            Dim scale As Single = Math.Max(0.01F, dpi)
            Dim rowHeight As Single = FormValidationSummaryTokens.RowHeightDip * scale
            Dim rowGap As Single = FormValidationSummaryTokens.RowGapDip * scale
            ' Shorter than a single row means no rows at all, which makes DrawMessages return
            ' without drawing.
            If messagesHeightPx < rowHeight Then Return 0
            ' n rows need n row heights and n minus one gaps, hence height plus one gap over the
            ' stride. With a row of 40, a gap of 8 and 136 px, (136 + 8) / 48 gives 3 rows.
            Dim fittedRows As Integer = CInt(Math.Floor((messagesHeightPx + rowGap) / (rowHeight + rowGap)))
            ' Capped at MaxVisibleMessages, so a tall band never shows more rows than the token
            ' allows.
            Return Math.Max(0, Math.Min(FormValidationSummaryTokens.MaxVisibleMessages, fittedRows))
        End Function

        Private Sub DrawMessageRow(ByVal canvas As SKCanvas,
                                   ByVal ctx As JalriRexContext,
                                   ByVal rect As SKRect,
                                   ByVal item As SummaryMessageState,
                                   ByVal selected As Boolean,
                                   ByVal navigable As Boolean,
                                   ByVal dpi As Single,
                                   ByVal isRtl As Boolean)
            Dim stateColor As SKColor = DRAVOLIOFormValidationSummaryPolicy.ResolveStateColor(ctx, item.State)
            ' Every row is tinted by its validation state, so errors and warnings differ even
            ' without a border.
            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = stateColor.WithAlpha(FormValidationSummaryTokens.RowFillAlpha)}
                canvas.DrawRoundRect(rect, FormValidationSummaryTokens.RowRadiusDip * dpi, FormValidationSummaryTokens.RowRadiusDip * dpi, fill)
            End Using

            ' Navigable rows get a thin outline in the state color, hinting they are selectable;
            ' Passive rows stay borderless.
            If navigable Then
                Using border As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = stateColor.WithAlpha(FormValidationSummaryTokens.RowStrokeAlpha)}
                    canvas.DrawRoundRect(rect, FormValidationSummaryTokens.RowRadiusDip * dpi, FormValidationSummaryTokens.RowRadiusDip * dpi, border)
                End Using
            End If

            If selected Then
                ' The selected row gets a second, thicker stroke at alpha 150 painted over the
                ' navigable outline.
                Using selectedBorder As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, 1.4F * dpi), .Color = stateColor.WithAlpha(150)}
                    canvas.DrawRoundRect(rect, FormValidationSummaryTokens.RowRadiusDip * dpi, FormValidationSummaryTokens.RowRadiusDip * dpi, selectedBorder)
                End Using
            End If

            Dim dotWidth As Single = FormValidationSummaryTokens.ToneRailWidthDip * dpi
            ' The tone rail sits 8 DIP inside the leading edge and 8 DIP from top and bottom, on
            ' the right in right-to-left layouts.
            Dim dotRect As SKRect = If(isRtl,
                New SKRect(rect.Right - dotWidth - 8.0F * dpi, rect.Top + 8.0F * dpi, rect.Right - 8.0F * dpi, rect.Bottom - 8.0F * dpi),
                New SKRect(rect.Left + 8.0F * dpi, rect.Top + 8.0F * dpi, rect.Left + 8.0F * dpi + dotWidth, rect.Bottom - 8.0F * dpi))
            Using dot As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = stateColor.WithAlpha(FormValidationSummaryTokens.ToneFillAlpha)}
                ' Using the rail width as the corner radius on both axes rounds the rail into a
                ' pill.
                canvas.DrawRoundRect(dotRect, dotWidth, dotWidth, dot)
            End Using

            ' The field label column is at most 150 DIP or 36 percent of the row, placed 18 DIP
            ' plus the rail width from the leading edge.
            Dim labelWidth As Single = Math.Min(150.0F * dpi, rect.Width * 0.36F)
            Dim labelRect As SKRect = If(isRtl,
                New SKRect(rect.Right - labelWidth - 18.0F * dpi, rect.Top, rect.Right - 18.0F * dpi - dotWidth, rect.Bottom),
                New SKRect(rect.Left + 18.0F * dpi + dotWidth, rect.Top, rect.Left + 18.0F * dpi + dotWidth + labelWidth, rect.Bottom))
            ' The message text fills the space between 8 DIP past the label and 12 DIP inside the
            ' trailing edge, mirrored in right-to-left layouts.
            Dim messageRect As SKRect = If(isRtl,
                New SKRect(rect.Left + 12.0F * dpi, rect.Top, labelRect.Left - 8.0F * dpi, rect.Bottom),
                New SKRect(labelRect.Right + 8.0F * dpi, rect.Top, rect.Right - 12.0F * dpi, rect.Bottom))
            ' The label is drawn in the state color, and the message text in the primary text
            ' color.
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.FieldLabel, labelRect, dpi, DRAVOLIOTextStyle.Micro, stateColor.WithAlpha(FormValidationSummaryTokens.TextAlpha), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Message, messageRect, dpi, DRAVOLIOTextStyle.Small, DRAVOLIOFormValidationSummaryPolicy.ResolvePrimaryTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))
        End Sub

        Private Sub DrawFooter(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal content As SKRect, ByVal dpi As Single, ByVal isRtl As Boolean)
            Dim footerRect As New SKRect(content.Left, content.Bottom - FormValidationSummaryTokens.FooterHeightDip * dpi, content.Right, content.Bottom)
            ' Default footer text, shown whenever every message fits within the stored capacity.
            Dim text As String = "Visual summary only • FormValidationSystem owns rules and submit state"
            ' Uses the capacity stored by the last DrawMessages pass, which in Render runs just
            ' before this method.
            If _messages.Count > _visibleMessageCapacity Then
                NormalizeScrollState()
                ' The range is 1-based and assumes a full visible window. With four rows, top 5
                ' and 10 messages it reads "Showing 6-9 of 10".
                Dim firstVisible As Integer = Math.Min(_messages.Count, _topMessageIndex + 1)
                Dim lastVisible As Integer = Math.Min(_messages.Count, _topMessageIndex + _visibleMessageCapacity)
                ' The hint follows the mode, because only Navigable mode moves a selection and
                ' handles keys.
                Dim gestureHint As String = If(_interactionMode = DRAVOLIOFormValidationSummaryInteractionMode.Navigable,
                    "Wheel / keyboard navigates messages",
                    "Wheel scrolls messages")
                text = "Showing " & firstVisible.ToString(CultureInfo.CurrentCulture) & "-" & lastVisible.ToString(CultureInfo.CurrentCulture) & " of " & _messages.Count.ToString(CultureInfo.CurrentCulture) & " • " & gestureHint
            End If
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, footerRect, dpi, DRAVOLIOTextStyle.Micro, DRAVOLIOFormValidationSummaryPolicy.ResolveMutedTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))
        End Sub

        Private Sub DrawScrollIndicator(ByVal canvas As SKCanvas,
                                        ByVal messagesRect As SKRect,
                                        ByVal dpi As Single,
                                        ByVal accent As SKColor,
                                        ByVal isRtl As Boolean,
                                        ByVal visibleRows As Integer)
            ' Visible rows are clamped to between 1 and the token maximum, so the ratio below
            ' never divides by zero.
            Dim maxVisibleRows As Integer = Math.Max(1, Math.Min(FormValidationSummaryTokens.MaxVisibleMessages, visibleRows))
            ' No track is drawn when every message fits.
            If _messages.Count <= maxVisibleRows Then Return
            Dim trackWidth As Single = FormValidationSummaryTokens.ScrollTrackWidthDip * dpi
            ' The track hugs the trailing edge, inset 1 DIP: right side in left-to-right layouts,
            ' left side in right-to-left ones.
            Dim trackLeft As Single = If(isRtl, messagesRect.Left + 1.0F * dpi, messagesRect.Right - trackWidth - 1.0F * dpi)
            Dim trackRect As SKRect = PixelSnap.SnapRect(New SKRect(trackLeft, messagesRect.Top, trackLeft + trackWidth, messagesRect.Bottom), dpi)
            Using trackPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(38)}
                canvas.DrawRoundRect(trackRect, trackWidth * 0.5F, trackWidth * 0.5F, trackPaint)
            End Using

            ' Thumb size is the visible share of the list, with a minimum height. With 4 of 10
            ' rows visible the thumb covers 0.4 of the track.
            Dim thumbFraction As Single = CSng(maxVisibleRows) / CSng(Math.Max(1, _messages.Count))
            Dim thumbHeight As Single = Math.Max(FormValidationSummaryTokens.ScrollThumbMinHeightDip * dpi, trackRect.Height * thumbFraction)
            ' The last valid top is Count minus visible rows, floored at 1 to keep the division
            ' defined.
            Dim maxTop As Integer = Math.Max(1, _messages.Count - maxVisibleRows)
            Dim position As Single = CSng(Math.Max(0, _topMessageIndex)) / CSng(maxTop)
            ' With 10 messages, 4 visible and top 3, position is 3 / 6 = 0.5, so the thumb starts
            ' halfway down the free part of the track.
            Dim thumbTop As Single = trackRect.Top + (trackRect.Height - thumbHeight) * position
            Dim thumbRect As SKRect = PixelSnap.SnapRect(New SKRect(trackRect.Left, thumbTop, trackRect.Right, thumbTop + thumbHeight), dpi)
            Using thumbPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(132)}
                canvas.DrawRoundRect(thumbRect, trackWidth * 0.5F, trackWidth * 0.5F, thumbPaint)
            End Using
        End Sub

        Friend Overrides Function WantsPointerWheel(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint) As Boolean
            ' The wheel is claimed only when the list overflows the visible rows. With fewer
            ' messages there is nothing to scroll.
            If Not Visible OrElse Not Enabled OrElse _messages.Count <= _visibleMessageCapacity Then Return False
            ' The point is tested against the control's pixel hit bounds, so a wheel over another
            ' control is not claimed.
            Return GetPixelHitBounds(ctx).Contains(ptPx.X, ptPx.Y)
        End Function

        Friend Overrides Function CanHandlePointerWheel(ByVal ctx As JalriRexContext, ByVal delta As Integer, ByVal ptPx As SKPoint) As Boolean
            ' A zero delta has no direction and is refused before the hit test.
            If delta = 0 OrElse Not WantsPointerWheel(ctx, ptPx) Then Return False
            ' Also refuses the wheel at the end of the list in the scroll direction, so the event
            ' can pass on instead of being absorbed.
            Return CanScrollMessages(delta)
        End Function

        Protected Overrides Sub OnMouseWheel(ByVal ctx As JalriRexContext, ByVal delta As Integer, ByVal ptPx As SKPoint)
            ' Repeats the check so a wheel at the end of the list neither moves anything nor
            ' invalidates.
            If Not CanScrollMessages(delta) Then Return
            ' Passive mode moves the top row. Navigable mode moves the selection by one, and the
            ' view follows through EnsureVisibleIndex; a negative delta goes toward later
            ' messages.
            If _interactionMode = DRAVOLIOFormValidationSummaryInteractionMode.Passive Then
                ScrollPassive(delta)
            ElseIf delta < 0 Then
                ScrollNext()
            ElseIf delta > 0 Then
                ScrollPrevious()
            End If
        End Sub

        Protected Overrides Function OnKeyDown(ByVal ctx As JalriRexContext, ByVal keyCode As Keys) As Boolean
            ' Keys are ignored in Passive mode, when disabled, or with no messages; returning
            ' False leaves the key to other handlers.
            If _interactionMode <> DRAVOLIOFormValidationSummaryInteractionMode.Navigable OrElse Not Enabled OrElse _messages.Count = 0 Then Return False
            NormalizeScrollState()

            ' Each case returns whether the selection moved, so a key that changes nothing, such
            ' as Home at the first message, reports unhandled.
            Select Case keyCode
                Case Keys.Up
                    Return ScrollPrevious()
                Case Keys.Down
                    Return ScrollNext()
                Case Keys.PageUp
                    ' Page keys step by a fixed 4 messages, not by the stored visible capacity.
                    Return ScrollToMessage(_selectedMessageIndex - 4)
                Case Keys.PageDown
                    Return ScrollToMessage(_selectedMessageIndex + 4)
                Case Keys.Home
                    Return ScrollToMessage(0)
                Case Keys.End
                    Return ScrollToMessage(_messages.Count - 1)
                Case Else
                    Return False
            End Select
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            ' Keyboard focus is requested only when there is something to navigate: Navigable
            ' mode, visible, enabled, and more messages than the visible rows.
            Return _interactionMode = DRAVOLIOFormValidationSummaryInteractionMode.Navigable AndAlso Visible AndAlso Enabled AndAlso _messages.Count > _visibleMessageCapacity
        End Function

        Private Function CanScrollMessages(ByVal delta As Integer) As Boolean
            NormalizeScrollState()
            ' When everything fits there is nothing to scroll in either mode, whatever the
            ' direction.
            If _messages.Count <= _visibleMessageCapacity Then Return False
            If _interactionMode = DRAVOLIOFormValidationSummaryInteractionMode.Passive Then
                ' Passive mode can scroll down until the window's last row is the last message,
                ' which means top equals Count minus the visible rows.
                If delta < 0 Then Return _topMessageIndex < Math.Max(0, _messages.Count - _visibleMessageCapacity)
                If delta > 0 Then Return _topMessageIndex > 0
                Return False
            End If

            ' In Navigable mode scrolling is possible while the selection can still move in the
            ' wheel's direction.
            If delta < 0 Then Return _selectedMessageIndex < _messages.Count - 1
            If delta > 0 Then Return _selectedMessageIndex > 0
            Return False
        End Function

        Private Sub ScrollPassive(ByVal delta As Integer)
            ' Each wheel event moves the window by at most one row, however large the delta is.
            If delta = 0 Then Return
            NormalizeScrollState()
            Dim maxTopIndex As Integer = Math.Max(0, _messages.Count - _visibleMessageCapacity)
            Dim nextTop As Integer = _topMessageIndex
            If delta < 0 Then
                nextTop += 1
            ElseIf delta > 0 Then
                nextTop -= 1
            End If
            ' Kept between 0 and Count minus the visible rows. With 10 messages and 4 rows the top
            ' stays in 0 to 6.
            nextTop = Math.Max(0, Math.Min(nextTop, maxTopIndex))
            ' Moving stops at either end without invalidating; like every scroll path it raises no
            ' change event.
            If nextTop = _topMessageIndex Then Return
            _topMessageIndex = nextTop
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Restores the scroll invariants. An empty list has top 0 and no selection. Passive mode
        ''' has no selection and keeps top within 0..Count minus the visible rows. Navigable mode
        ''' clamps the selection and keeps it inside the visible window, with top pinned to 0 when
        ''' every message fits. Many readers call this first, so it must stay free of events.
        ''' </summary>
        Private Sub NormalizeScrollState()
            ' Covers both clearing paths and lists emptied while the mode is Navigable.
            If _messages.Count <= 0 Then
                _topMessageIndex = 0
                _selectedMessageIndex = -1
                Return
            End If

            If _interactionMode = DRAVOLIOFormValidationSummaryInteractionMode.Passive Then
                _selectedMessageIndex = -1
                ' Clamps a stale top, for example 8 with 10 messages and 4 rows becomes 6.
                _topMessageIndex = Math.Max(0, Math.Min(_topMessageIndex, Math.Max(0, _messages.Count - _visibleMessageCapacity)))
                Return
            End If

            ' The selection is clamped before the window is placed, so EnsureVisibleIndex always
            ' receives an index inside the list.
            _selectedMessageIndex = DRAVOLIOFormValidationSummaryPolicy.ClampIndex(_selectedMessageIndex, _messages.Count)
            If _messages.Count <= _visibleMessageCapacity Then
                _topMessageIndex = 0
            Else
                _topMessageIndex = DRAVOLIOFormValidationSummaryPolicy.EnsureVisibleIndex(_selectedMessageIndex, _topMessageIndex, _messages.Count, _visibleMessageCapacity)
            End If
        End Sub

        Private Shared Function NormalizeInteractionMode(ByVal value As DRAVOLIOFormValidationSummaryInteractionMode) As DRAVOLIOFormValidationSummaryInteractionMode
            ' Any value other than Navigable resolves to Passive, so Passive is the fallback mode.
            Select Case value
                Case DRAVOLIOFormValidationSummaryInteractionMode.Navigable
                    Return DRAVOLIOFormValidationSummaryInteractionMode.Navigable
                Case Else
                    Return DRAVOLIOFormValidationSummaryInteractionMode.Passive
            End Select
        End Function

        ''' <summary>
        ''' Shrinks every side by the same amount without checking for inversion; Render checks the
        ''' snapped width and height right after.
        ''' </summary>
        Private Shared Function Inset(ByVal rect As SKRect, ByVal amount As Single) As SKRect
            Return New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount)
        End Function

        ''' <summary>
        ''' The control never takes focus from a pointer press; keyboard focus depends only on
        ''' WantsKeyboardFocus.
        ''' </summary>
        Protected Overrides Function WantsPointerFocus() As Boolean
            Return False
        End Function

        Private Sub RaiseFormValidationSummaryChangedSafe()
            ' Handler exceptions are caught here and handed to SwallowInputBoundary rather than
            ' rethrown, so a failing subscriber does not abort the setter or mutator that already
            ' changed state.
            Try
                RaiseEvent FormValidationSummaryChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOFormValidationSummary) & ".FormValidationSummaryChanged", NameOf(RaiseFormValidationSummaryChangedSafe))
            End Try
        End Sub

        Friend Function CreateFormValidationSummaryReadinessManifest() As DRAVOLIOFormValidationSummaryReadinessManifest
            ' Always returns the default manifest; nothing in it depends on this instance's
            ' messages or mode.
            Return DRAVOLIOFormValidationSummaryReadinessManifest.CreateDefault()
        End Function

        ''' <summary>
        ''' Immutable row record holding values already normalized by the policy; rows are replaced,
        ''' never edited.
        ''' </summary>
        Private NotInheritable Class SummaryMessageState
            Friend Sub New(ByVal fieldLabel As String,
                           ByVal message As String,
                           ByVal state As DRAVOLIOTextValidationState)
                Me.FieldLabel = fieldLabel
                Me.Message = message
                Me.State = state
            End Sub

            Friend ReadOnly Property FieldLabel As String
            Friend ReadOnly Property Message As String
            Friend ReadOnly Property State As DRAVOLIOTextValidationState
        End Class
    End Class
End Namespace
