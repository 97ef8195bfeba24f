' Holds the data form's field list, header text and compact flag, and turns them into measurement,
' drawing and focus behavior. Fields arrive through SetFields, which takes a builder snapshot
' capped at DataFormTokens.MaxFields, or through AddField. Every effective change clamps the
' focused index, requests a size layout refresh, raises FieldsChanged and repaints. Measurement
' derives a desired height in DIP from the same state. Render builds a responsive layout plan,
' draws the surface, header and rows, and records the drawn row rectangles in _lastFieldRects.
' Mouse hit testing reads those rectangles, so a click resolves against the last painted layout,
' while keyboard keys move _focusedFieldIndex.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Forms
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Localization
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Components

    Partial Public NotInheritable Class DRAVOLIODataForm

        ''' <summary>
        ''' Ordered rows. A position in this list is the index used by _focusedFieldIndex,
        ''' GetFieldLabel, GetFieldValue, HitFieldIndex and the even/odd row shading in
        ''' DrawFieldRow.
        ''' </summary>
        Private ReadOnly _fields As New List(Of FieldEntry)()

        ''' <summary>
        ''' Matches the fallback that the Title setter passes to NormalizeText, so the default and a
        ''' normalized-away title display the same text.
        ''' </summary>
        Private _title As String = "Data form"
        ''' <summary>
        ''' Because the default is non-empty, a new form reserves the 25 DIP description band in
        ''' CalculateDesiredHeightDip and draws a description line unless the layout plan hides it.
        ''' </summary>
        Private _description As String = "Application-owned fields shown through a ZenleNor visual form surface."
        Private _compact As Boolean
        ''' <summary>
        ''' -1 means no field is focused. Any other value is kept within 0..FieldCount-1 by
        ''' NormalizeFieldIndex.
        ''' </summary>
        Private _focusedFieldIndex As Integer = -1
        ''' <summary>
        ''' Rectangles of the rows drawn by the last completed DrawRows, in field order starting at
        ''' index 0. DrawRows stops at the first row that does not fit, so the array position equals
        ''' the field index. The array is empty when there are no fields.
        ''' </summary>
        Private _lastFieldRects As SKRect() = Array.Empty(Of SKRect)()
        ''' <summary>
        ''' Lets Dispose run the base disposal only once, however many times it is called.
        ''' </summary>
        Private _disposedLocal As Boolean

        ''' <summary>
        ''' Creates and configures a DRAVOLIO data form from the curated unified form builder.
        ''' </summary>
        Public Shared Function Create(Optional configure As Action(Of DRAVOLIOFormBuilder) = Nothing) As DRAVOLIODataForm
            ' Without configure, the form keeps its defaults and no fields, and FieldsChanged is
            ' not raised.
            Dim form As New DRAVOLIODataForm()
            If configure IsNot Nothing Then
                Dim builder As New DRAVOLIOFormBuilder()
                configure(builder)
                ' FieldsChanged fires here, before the caller receives the form, so no caller
                ' handler can be attached yet.
                form.SetFields(builder)
            End If

            Return form
        End Function

        ''' <summary>
        ''' Raised after the displayed field collection changes through clear, replace, or add operations.
        ''' </summary>
        Public Event FieldsChanged As EventHandler

        ''' <summary>
        ''' Gets or sets the form title.
        ''' </summary>
        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' Normalization happens before the comparison, so text that normalizes to the
                ' current title skips the layout refresh and repaint.
                Dim normalizedValue = DRAVOLIOFormBuilder.NormalizeText(value, "Data form")
                If String.Equals(_title, normalizedValue, StringComparison.Ordinal) Then
                    Return
                End If

                _title = normalizedValue
                ' Title is treated as size-affecting, so the parent layout is asked to remeasure
                ' in addition to the repaint.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIODataForm.Title")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the optional form description shown under the title.
        ''' </summary>
        Public Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                ' The fallback here is empty, and an empty description removes the 25 DIP band
                ' from CalculateDesiredHeightDip and skips the description line in DrawHeader.
                Dim normalizedValue = DRAVOLIOFormBuilder.NormalizeText(value, String.Empty)
                If String.Equals(_description, normalizedValue, StringComparison.Ordinal) Then
                    Return
                End If

                _description = normalizedValue
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIODataForm.Description")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether field rows use the compact measurement profile.
        ''' </summary>
        Public Property Compact As Boolean
            Get
                Return _compact
            End Get
            Set(value As Boolean)
                If _compact = value Then
                    Return
                End If

                ' Changes ResolveRowHeightDip from 48 to 40 DIP and is passed to the layout plan
                ' in Render. Example: with 3 fields, the desired height drops by 3 × 8 = 24 DIP.
                _compact = value
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIODataForm.Compact")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Gets the number of displayed fields.
        ''' </summary>
        Public ReadOnly Property FieldCount As Integer
            Get
                Return _fields.Count
            End Get
        End Property

        ''' <summary>
        ''' Replaces the displayed fields from the curated unified form builder snapshot.
        ''' </summary>
        Public Function SetFields(builder As DRAVOLIOFormBuilder) As DRAVOLIODataForm
            ' The list is cleared before the builder is checked, so SetFields(Nothing) empties the
            ' form. Unlike ClearFields, this method refreshes and raises FieldsChanged even when
            ' the list was already empty.
            _fields.Clear()
            If builder IsNot Nothing Then
                For Each field In builder.Snapshot()
                    ' Snapshot entries beyond MaxFields are dropped without notice.
                    If _fields.Count >= DataFormTokens.MaxFields Then
                        Exit For
                    End If

                    ' The snapshot state is passed unchanged here, unlike AddField. The FieldEntry
                    ' constructor still normalizes the state against the required flag.
                    _fields.Add(New FieldEntry(
                    field.Label,
                    field.ValueText,
                    field.Kind,
                    field.State,
                    field.HelperText,
                    field.Required))
                Next
            End If

            ' Clamps the focus to the new count. Example: focus 7 with a new list of 3 fields
            ' becomes 2; an empty list gives -1.
            NormalizeFocusedFieldAfterCollectionChange()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIODataForm.SetFields")
            RaiseFieldsChangedSafe()
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Adds one application-owned field to the displayed collection.
        ''' The host remains responsible for validation and storage.
        ''' </summary>
        Public Function AddField(
        label As String,
        valueText As String,
        Optional kind As DRAVOLIODataFormFieldKind = DRAVOLIODataFormFieldKind.Text,
        Optional state As DRAVOLIODataFormFieldState = DRAVOLIODataFormFieldState.Normal,
        Optional helperText As String = "",
        Optional required As Boolean = False) As DRAVOLIODataForm

            ' At the cap, the call returns without adding, refreshing or raising FieldsChanged,
            ' and the returned instance is the same either way. Compare FieldCount to detect a
            ' dropped field.
            If _fields.Count >= DataFormTokens.MaxFields Then
                Return Me
            End If

            ' A required field with the Normal state is shown as Required. Any other explicit
            ' state is kept. Example: required True with state Error stays Error.
            Dim normalizedState = If(required AndAlso state = DRAVOLIODataFormFieldState.Normal, DRAVOLIODataFormFieldState.Required, state)
            _fields.Add(New FieldEntry(label, valueText, kind, normalizedState, helperText, required))
            NormalizeFocusedFieldAfterCollectionChange()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIODataForm.AddField")
            RaiseFieldsChangedSafe()
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Removes all displayed fields without changing host-owned data.
        ''' </summary>
        Public Function ClearFields() As DRAVOLIODataForm
            ' An already empty form returns without refreshing or raising FieldsChanged.
            If _fields.Count = 0 Then
                Return Me
            End If

            _fields.Clear()
            NormalizeFocusedFieldAfterCollectionChange()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIODataForm.ClearFields")
            RaiseFieldsChangedSafe()
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Gets the display label for the specified field index.
        ''' </summary>
        Public Function GetFieldLabel(index As Integer) As String
            ' An out-of-range index yields an empty string instead of throwing.
            If index < 0 OrElse index >= _fields.Count Then
                Return String.Empty
            End If

            Return _fields(index).Label
        End Function

        ''' <summary>
        ''' Gets the display value text for the specified field index.
        ''' </summary>
        Public Function GetFieldValue(index As Integer) As String
            If index < 0 OrElse index >= _fields.Count Then
                Return String.Empty
            End If

            Return _fields(index).ValueText
        End Function

        ''' <summary>
        ''' Sets the title and returns this instance for compact form configuration.
        ''' </summary>
        Public Function WithTitle(title As String) As DRAVOLIODataForm
            ' Goes through the property, so normalization and the unchanged-value check still
            ' apply.
            Me.Title = title
            Return Me
        End Function

        ''' <summary>
        ''' Sets the optional description and returns this instance for compact form configuration.
        ''' </summary>
        Public Function WithDescription(description As String) As DRAVOLIODataForm
            Me.Description = description
            Return Me
        End Function

        ''' <summary>
        ''' Sets compact row measurement and returns this instance for compact form configuration.
        ''' </summary>
        Public Function WithCompact(Optional compact As Boolean = True) As DRAVOLIODataForm
            Me.Compact = compact
            Return Me
        End Function

        ''' <summary>
        ''' Applies the shared DRAVOLIO size intent and returns this instance for compact form configuration.
        ''' </summary>
        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIODataForm
            ' Delegates to the base SetSize, which sets the SizeIntent that the measurement and
            ' Render read.
            SetSize(sizeIntent)
            Return Me
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' A repeated Dispose returns here without reaching the base again.
            If _disposedLocal Then
                Return
            End If

            _disposedLocal = True
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Runs the full intrinsic measurement with the control's own SizeIntent and keeps only the
        ''' desired size. GetMinLayoutSize runs the same measurement and keeps the minimum.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize

            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize

            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim normalizedContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim preferredHeight = CalculateDesiredHeightDip()
            ' Width is requested at a fixed 720 DIP and capped at 920. Height comes from the field
            ' state and is unbounded. The 240×96 fallback matches the 96 DIP floor in
            ' CalculateDesiredHeightDip.
            Dim desiredSize As New SKSize(720.0F, preferredHeight)
            Dim maxSize As New SKSize(920.0F, Single.PositiveInfinity)
            Dim fallbackSize As New SKSize(240.0F, 96.0F)
            ' Padding of 18 DIP horizontally and 16 DIP vertically is passed as content padding to
            ' the resolver.
            Dim contentPadding As New DRAVOLIOLayoutInset(18.0F, 16.0F, 18.0F, 16.0F)

            Return DRAVOLIOSizeResolver.FromMeasured(
            desiredSize,
            fallbackSize,
            maxSize,
            intent,
            normalizedContext,
            True,
            True,
            contentPadding,
            DRAVOLIOLayoutInset.Empty,
            DRAVOLIOLayoutInset.Empty,
            False)
        End Function

        ''' <summary>
        ''' Adds fixed header bands to the row stack. Example: with the default description and 3
        ''' normal rows, the header bands give 32+24+25+22+14 = 117, rows give 3×48 = 144 and gaps
        ''' 2×8 = 16, for 277 DIP. In compact mode the total is 117+120+16 = 253.
        ''' </summary>
        Private Function CalculateDesiredHeightDip() As Single
            Dim desiredHeight = 32.0F
            desiredHeight += 24.0F
            If _description.Length > 0 Then
                desiredHeight += 25.0F
            End If

            desiredHeight += 22.0F
            desiredHeight += 14.0F

            ' At least one row is reserved, so an empty form still has room for the "No form
            ' fields" placeholder. Example: 117+48 = 165 DIP.
            Dim rowCount = Math.Max(1, _fields.Count)
            desiredHeight += rowCount * ResolveRowHeightDip()
            desiredHeight += Math.Max(0, rowCount - 1) * 8.0F

            Return Math.Max(96.0F, desiredHeight)
        End Function

        Private Function ResolveRowHeightDip() As Single
            Return If(_compact, 40.0F, 48.0F)
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A missing measure context falls back to the default context from EnsureContext
            ' instead of calling ToSizeContext.
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' On this early exit, and on the content check below, _lastFieldRects keeps the
            ' previous paint's rectangles, so clicks still hit those areas.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            ' The shared contract is checked on every paint before anything is drawn.
            _contract.AssertConsumable()

            ' Bounds are snapped to device pixels at a sanitized DPI, and the snapped bounds feed
            ' the responsive resolver.
            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            Dim bounds = PixelSnap.SnapRect(pixelBounds, dpi)
            Dim responsiveContext = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, bounds, SizeIntent, DRAVOLIODataFormLayoutPlan.Thresholds)
            ' The plan supplies the pixel metrics for this paint (padding, row height, gaps,
            ' visibility flags). These are separate from the DIP constants used in measurement.
            Dim layoutPlan = DRAVOLIODataFormLayoutPlan.Create(responsiveContext, _compact)
            Dim radius = PixelSnap.SafeRadius(layoutPlan.RadiusPx)

            ' The surface is drawn before the content-size check, so a control too small for
            ' content still shows its background.
            DrawSurface(canvas, ctx, bounds, radius, dpi)

            Dim content = New SKRect(
            bounds.Left + layoutPlan.PaddingHorizontalPx,
            bounds.Top + layoutPlan.PaddingVerticalPx,
            bounds.Right - layoutPlan.PaddingHorizontalPx,
            bounds.Bottom - layoutPlan.PaddingVerticalPx)
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then

                Return
            End If

            Dim isRtl = ResolveRightToLeft()
            ' DrawHeader returns the y coordinate where the rows begin, including the header
            ' bottom gap.
            Dim rowsTop = DrawHeader(canvas, ctx, content, dpi, layoutPlan)
            DrawRows(canvas, ctx, New SKRect(content.Left, rowsTop, content.Right, content.Bottom), dpi, isRtl, layoutPlan)
        End Sub

        Private Sub DrawSurface(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, radius As Single, dpi As Single)
            ' The gateway surface is tried first. Only when it reports that nothing was drawn does
            ' the plain fill-and-stroke fallback below run.
            If DRAVOLIOSurfaceMaterialComponentGateway.TryDrawCardViewportSurface(
            canvas,
            ctx,
            bounds,
            "auto",
            dpi,
            radius,
            1.0F,
            3,
            2,
            DRAVOLIOSurfaceFrameStrength.Level3) Then

                Return
            End If

            ' The fallback fills the rounded bounds with the surface color, then strokes them in
            ' the accent color at a width of at least one pixel.
            Using fillPaint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = ResolveSurfaceColor(ctx).WithAlpha(DataFormTokens.SurfaceAlpha)
        }

                canvas.DrawRoundRect(bounds, radius, radius, fillPaint)
            End Using

            Using strokePaint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, DataFormTokens.BorderStrokeDip * dpi),
            .Color = ResolveAccentColor(ctx).WithAlpha(DataFormTokens.BorderAlpha)
        }

                canvas.DrawRoundRect(bounds, radius, radius, strokePaint)
            End Using
        End Sub

        Private Function DrawHeader(
        canvas As SKCanvas,
        ctx As JalriRexContext,
        content As SKRect,
        dpi As Single,
        plan As DRAVOLIODataFormLayoutPlan) As Single

            Dim isRtl = ResolveRightToLeft()
            ' Header text aligns to the reading direction of the current localization.
            Dim align = If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left)
            Dim yPx = content.Top
            Dim titleRect = New SKRect(content.Left, content.Top, content.Right, content.Top + plan.HeaderTitleHeightPx)

            TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            _title,
            titleRect,
            dpi,
            DRAVOLIOTypography.DRAVOLIOTextStyle.BodyStrong,
            ResolvePrimaryTextColor(ctx).WithAlpha(DataFormTokens.TextAlpha),
            align)

            yPx = titleRect.Bottom

            ' The description needs both non-empty text and the plan's permission. Only then is
            ' yPx advanced past its band.
            If _description.Length > 0 AndAlso plan.ShowDescription Then
                yPx += plan.HeaderGapPx
                Dim descriptionRect = New SKRect(content.Left, yPx, content.Right, yPx + plan.HeaderDescriptionHeightPx)
                TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                _description,
                descriptionRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Caption,
                ResolveMutedTextColor(ctx).WithAlpha(DataFormTokens.MutedTextAlpha),
                align)
                yPx = descriptionRect.Bottom
            End If

            ' The summary line uses the counts from BuildFormSummaryText and is drawn only when
            ' the plan enables it.
            If plan.ShowSummary Then
                yPx += plan.SummaryGapPx
                Dim summaryRect = New SKRect(content.Left, yPx, content.Right, yPx + plan.SummaryHeightPx)
                TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                BuildFormSummaryText(),
                summaryRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.CaptionStrong,
                ResolveMutedTextColor(ctx).WithAlpha(DataFormTokens.MutedTextAlpha),
                align)
                yPx = summaryRect.Bottom
            End If

            ' Adding the bottom gap here keeps the spacing between header and rows out of
            ' DrawRows.
            Return yPx + plan.HeaderBottomGapPx
        End Function

        Private Sub DrawRows(canvas As SKCanvas, ctx As JalriRexContext, rowsBounds As SKRect, dpi As Single, isRtl As Boolean, plan As DRAVOLIODataFormLayoutPlan)
            ' Row height comes from the layout plan in pixels, not from ResolveRowHeightDip.
            Dim rowHeight = plan.RowHeightPx
            Dim yPx = rowsBounds.Top
            Dim visibleRects As New List(Of SKRect)()

            ' With no fields, one placeholder row is drawn, clipped to the bottom of the rows
            ' area. The cleared rectangles make every click miss.
            If _fields.Count = 0 Then
                _lastFieldRects = Array.Empty(Of SKRect)()
                Dim rowRect = New SKRect(rowsBounds.Left, yPx, rowsBounds.Right, Math.Min(rowsBounds.Bottom, yPx + rowHeight))
                DrawFieldRow(canvas, ctx, rowRect, Nothing, 0, dpi, isRtl, plan)
                Return
            End If

            For index = 0 To _fields.Count - 1
                ' A row that would extend more than half a pixel past the bottom ends the loop,
                ' and later fields are neither drawn nor hit-testable. Example: bottom 300, yPx
                ' 252, height 48 gives 300, which is within 300.5, so the row is drawn.
                If yPx + rowHeight > rowsBounds.Bottom + 0.5F Then
                    Exit For
                End If

                Dim rowRect = New SKRect(rowsBounds.Left, yPx, rowsBounds.Right, yPx + rowHeight)
                DrawFieldRow(canvas, ctx, rowRect, _fields(index), index, dpi, isRtl, plan)
                visibleRects.Add(rowRect)
                ' The next row starts below this one plus the plan's row gap. There is no gap
                ' after the last row.
                yPx = rowRect.Bottom + plan.RowGapPx
            Next

            _lastFieldRects = visibleRects.ToArray()
        End Sub

        Private Sub DrawFieldRow(
        canvas As SKCanvas,
        ctx As JalriRexContext,
        rowRect As SKRect,
        field As FieldEntry,
        rowIndex As Integer,
        dpi As Single,
        isRtl As Boolean,
        plan As DRAVOLIODataFormLayoutPlan)

            If rowRect.Width <= 1.0F OrElse rowRect.Height <= 1.0F Then
                Return
            End If

            Dim snappedRect = PixelSnap.SnapRect(rowRect, dpi)
            Dim radius = PixelSnap.SafeRadius(plan.RowRadiusPx)
            ' The focus highlight needs a real field, a matching index and keyboard focus. The
            ' index survives loss of focus, so the highlight returns with focus.
            Dim isFocused = field IsNot Nothing AndAlso rowIndex = _focusedFieldIndex AndAlso HasKeyboardFocus
            ' Rows alternate fill alpha by index parity. The empty placeholder uses index 0 and so
            ' gets the even shade.
            Dim rowFillAlpha As Byte = If((rowIndex Mod 2) = 0, DataFormTokens.RowFillAlpha, DataFormTokens.RowAltFillAlpha)
            If isFocused Then
                ' A focused row's fill is raised to at least alpha 42. A token below 42 becomes
                ' 42; a higher one is kept.
                rowFillAlpha = CByte(Math.Max(CInt(rowFillAlpha), 42))
            End If

            Using bg As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = ResolveSurfaceColor(ctx).WithAlpha(rowFillAlpha)
        }
                canvas.DrawRoundRect(snappedRect, radius, radius, bg)
            End Using

            If isFocused Then
                Using focusStroke As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, DataFormTokens.RowFocusStrokeDip * dpi),
                .Color = ResolveAccentColor(ctx).WithAlpha(DataFormTokens.RowFocusAlpha)
            }

                    canvas.DrawRoundRect(snappedRect, radius, radius, focusStroke)
                End Using
            End If

            ' The placeholder row keeps its background and skips the accent bar, label and value.
            If field Is Nothing Then
                DrawEmptyRow(canvas, ctx, snappedRect, dpi)
                Return
            End If

            Dim stateColor = ResolveStateColor(ctx, field.State)
            Dim accent As SKRect
            ' The status bar sits on the leading edge, inset 1.5 DIP from it, 2.5 DIP wide and 9
            ' DIP from top and bottom. Example: at dpi 1.5 the bar is 3.75 px wide.
            If isRtl Then
                accent = New SKRect(snappedRect.Right - 4.0F * dpi, snappedRect.Top + 9.0F * dpi, snappedRect.Right - 1.5F * dpi, snappedRect.Bottom - 9.0F * dpi)
            Else
                accent = New SKRect(snappedRect.Left + 1.5F * dpi, snappedRect.Top + 9.0F * dpi, snappedRect.Left + 4.0F * dpi, snappedRect.Bottom - 9.0F * dpi)
            End If

            Using accentPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = stateColor.WithAlpha(DataFormTokens.StatusAlpha)}
                canvas.DrawRoundRect(PixelSnap.SnapRect(accent, dpi), DataFormTokens.StatusRadiusDip * dpi, DataFormTokens.StatusRadiusDip * dpi, accentPaint)
            End Using

            Dim contentRect = New SKRect(
                snappedRect.Left + plan.RowPaddingHorizontalPx,
                snappedRect.Top + plan.RowPaddingVerticalPx,
                snappedRect.Right - plan.RowPaddingHorizontalPx,
                snappedRect.Bottom - plan.RowPaddingVerticalPx)

            ' The label column is the smaller of the plan width and 42% of the content width.
            ' Example: content 300 px and plan 160 px give 126 px.
            Dim labelWidth = Math.Min(plan.LabelColumnWidthPx, contentRect.Width * 0.42F)
            Dim labelRect As SKRect
            Dim valueRect As SKRect
            ' Stacked mode puts the label in a top band of at most 18 DIP or 42% of the height,
            ' with the value 2 DIP below. Otherwise the label takes the leading side and the value
            ' starts 10 DIP after it.
            If plan.StackLabelAndValue Then
                labelRect = New SKRect(contentRect.Left, contentRect.Top, contentRect.Right, contentRect.Top + Math.Min(18.0F * dpi, contentRect.Height * 0.42F))
                valueRect = New SKRect(contentRect.Left, labelRect.Bottom + 2.0F * dpi, contentRect.Right, contentRect.Bottom)
            ElseIf isRtl Then
                labelRect = New SKRect(contentRect.Right - labelWidth, contentRect.Top, contentRect.Right, contentRect.Bottom)
                valueRect = New SKRect(contentRect.Left, contentRect.Top, labelRect.Left - 10.0F * dpi, contentRect.Bottom)
            Else
                labelRect = New SKRect(contentRect.Left, contentRect.Top, contentRect.Left + labelWidth, contentRect.Bottom)
                valueRect = New SKRect(labelRect.Right + 10.0F * dpi, contentRect.Top, contentRect.Right, contentRect.Bottom)
            End If

            ' Required fields get a trailing " *" on the label.
            Dim labelText = field.Label & If(field.Required, " *", String.Empty)
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                labelText,
                labelRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Caption,
                ResolveMutedTextColor(ctx).WithAlpha(If(field.State = DRAVOLIODataFormFieldState.Disabled, DataFormTokens.DisabledTextAlpha, DataFormTokens.MutedTextAlpha)),
                If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))

            Dim valueTop = valueRect.Top
            Dim valueHeight = valueRect.Height
            ' Helper text takes plan.HelperHeightPx from the bottom of the value area, but only
            ' when the text exists and the plan shows helpers.
            If field.HelperText.Length > 0 AndAlso plan.ShowHelperText Then
                valueHeight = valueRect.Height - plan.HelperHeightPx
            End If
            ' The value line keeps at least 12 DIP of height even when the helper reservation
            ' leaves less.
            Dim compactValueRect = New SKRect(valueRect.Left, valueTop, valueRect.Right, valueTop + Math.Max(12.0F * dpi, valueHeight))
            ' An empty value shows the placeholder the field policy gives for the field's kind.
            Dim valueText = If(field.ValueText.Length = 0, ResolveKindEmptyText(field.Kind), field.ValueText)
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                valueText,
                compactValueRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                ResolveValueColor(ctx, field.State),
                If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))

            If field.HelperText.Length > 0 AndAlso plan.ShowHelperText Then
                ' The helper fills the space from the value line to the value area bottom, tinted
                ' with the state color at alpha 160.
                Dim helperRect As New SKRect(valueRect.Left, compactValueRect.Bottom, valueRect.Right, valueRect.Bottom)
                TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                field.HelperText,
                helperRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.CaptionStrong,
                ResolveStateColor(ctx, field.State).WithAlpha(160),
                If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))
            End If

        End Sub

        ''' <summary>
        ''' The placeholder is centered regardless of reading direction.
        ''' </summary>
        Private Sub DrawEmptyRow(canvas As SKCanvas, ctx As JalriRexContext, rowRect As SKRect, dpi As Single)
            TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            "No form fields",
            rowRect,
            dpi,
            DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
            ResolveMutedTextColor(ctx).WithAlpha(DataFormTokens.MutedTextAlpha),
            TypographyTextPrimitives.TextAlign.Center)
        End Sub

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Other buttons are left unhandled by returning False.
            If button <> CInt(MouseButtons.Left) Then
                Return False
            End If

            If Not Enabled Then
                Return False
            End If

            ' Focus is requested before the hit test. A click outside every drawn row sets -1 and
            ' clears the highlight, yet still returns True to consume the click.
            RequestFocus()
            SetFocusedFieldInternal(HitFieldIndex(ptPx), refreshVisual:=True)
            Return True
        End Function

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            ' Keys are not consumed on a disabled or empty form, so they pass through to other
            ' handlers.
            If Not Enabled OrElse _fields.Count = 0 Then
                Return False
            End If

            ' Movement clamps at both ends without wrapping. Example: with 3 fields at index 1,
            ' PageDown gives 6, which is clamped to 2.
            Select Case keyCode
                Case Keys.Left, Keys.Up
                    MoveFocusedField(-1)
                    Return True
                Case Keys.Right, Keys.Down
                    MoveFocusedField(1)
                    Return True
                Case Keys.PageUp
                    MoveFocusedField(-5)
                    Return True
                Case Keys.PageDown
                    MoveFocusedField(5)
                    Return True
                Case Keys.Home
                    SetFocusedFieldInternal(0, refreshVisual:=True)
                    Return True
                Case Keys.End
                    SetFocusedFieldInternal(_fields.Count - 1, refreshVisual:=True)
                    Return True
                Case Keys.Escape
                    SetFocusedFieldInternal(-1, refreshVisual:=True)
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Visible AndAlso Enabled
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return WantsKeyboardFocus()
        End Function

        ''' <summary>
        ''' Linear search over the last painted rows. The array position is the field index, and -1
        ''' means no row was hit.
        ''' </summary>
        Private Function HitFieldIndex(ptPx As SKPoint) As Integer
            If _lastFieldRects Is Nothing Then
                Return -1
            End If

            For index = 0 To _lastFieldRects.Length - 1
                If _lastFieldRects(index).Contains(ptPx.X, ptPx.Y) Then
                    Return index
                End If
            Next

            Return -1
        End Function

        Private Sub MoveFocusedField(delta As Integer)
            If _fields.Count <= 0 Then
                Return
            End If

            Dim current = _focusedFieldIndex
            ' With no focus, a forward move starts before the first field and a backward move
            ' after the last. Example: Down gives 0 and Up gives Count-1. A negative result clears
            ' focus, so Up at index 0 gives -1.
            If current < 0 Then
                current = If(delta >= 0, -1, _fields.Count)
            End If

            SetFocusedFieldInternal(current + delta, refreshVisual:=True)
        End Sub

        Private Sub SetFocusedFieldInternal(value As Integer, refreshVisual As Boolean)
            Dim normalized = NormalizeFieldIndex(value)
            If _focusedFieldIndex = normalized Then
                Return
            End If

            _focusedFieldIndex = normalized
            If refreshVisual Then
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Values below zero map to -1, meaning no focus, rather than to 0. Values past the end map
        ''' to the last field, and an empty list always gives -1.
        ''' </summary>
        Private Function NormalizeFieldIndex(value As Integer) As Integer
            If _fields.Count <= 0 Then
                Return -1
            End If
            If value < 0 Then
                Return -1
            End If
            If value >= _fields.Count Then
                Return _fields.Count - 1
            End If

            Return value
        End Function

        ''' <summary>
        ''' Runs after every change to the list. For a non-empty list, the rectangles remain from
        ''' the last paint until the next Render replaces them.
        ''' </summary>
        Private Sub NormalizeFocusedFieldAfterCollectionChange()
            _focusedFieldIndex = NormalizeFieldIndex(_focusedFieldIndex)
            If _fields.Count = 0 Then
                _lastFieldRects = Array.Empty(Of SKRect)()
            End If
        End Sub

        ''' <summary>
        ''' Counts each field at most once per category. Example: 4 fields with 2 required and 1
        ''' state accepted by IsIssueState give "4 fields · 2 required · 1 issues".
        ''' </summary>
        Private Function BuildFormSummaryText() As String
            If _fields.Count = 0 Then
                Return "No form fields"
            End If

            Dim requiredCount As Integer = 0
            Dim issueCount As Integer = 0
            For Each field In _fields
                ' A field counts as required through either its flag or its Required state.
                If field.Required OrElse field.State = DRAVOLIODataFormFieldState.Required Then
                    requiredCount += 1
                End If

                If DRAVOLIOFormBuilderFieldPolicy.IsIssueState(field.State) Then
                    issueCount += 1
                End If
            Next

            Return String.Format(CultureInfo.CurrentCulture, "{0} fields · {1} required · {2} issues", _fields.Count, requiredCount, issueCount)
        End Function

        Private Sub RaiseFieldsChangedSafe()
            ' A handler exception is passed to the silencer, so the list change that already
            ' happened stands and the caller does not see the exception. Handlers after the
            ' throwing one in the invocation list are not called.
            Try
                RaiseEvent FieldsChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIODataForm.FieldsChanged", "RaiseFieldsChangedSafe")
            End Try
        End Sub

        Private Shared Function ResolveRightToLeft() As Boolean
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        End Function

        Private Shared Function ResolveKindEmptyText(kind As DRAVOLIODataFormFieldKind) As String
            Return DRAVOLIOFormBuilderFieldPolicy.ResolveEmptyValuePlaceholder(kind)
        End Function

        ''' <summary>
        ''' Each color resolver falls back to a fixed color when the context or its theme is
        ''' missing. Here the fallback is white.
        ''' </summary>
        Private Shared Function ResolveSurfaceColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing Then
                Return ctx.SurfaceTheme.SurfaceMid
            End If

            Return New SKColor(255, 255, 255)
        End Function

        Private Shared Function ResolvePrimaryTextColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.PrimaryText
            End If

            Return Values.Color.Text.Primary
        End Function

        Private Shared Function ResolveMutedTextColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.MutedText
            End If

            Return SKColors.Gray
        End Function

        ''' <summary>
        ''' The accent color prefers the brand primary, then the semantic info color, then
        ''' DodgerBlue.
        ''' </summary>
        Private Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If

            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If

            Return SKColors.DodgerBlue
        End Function

        ''' <summary>
        ''' With a semantic theme, Disabled maps to the muted text color. Without one, Disabled
        ''' falls to the default branch and gets the accent color.
        ''' </summary>
        Private Shared Function ResolveStateColor(ctx As JalriRexContext, state As DRAVOLIODataFormFieldState) As SKColor
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Select Case state
                    Case DRAVOLIODataFormFieldState.Success
                        Return ctx.SemanticTheme.Success
                    Case DRAVOLIODataFormFieldState.Warning
                        Return ctx.SemanticTheme.Warning
                    Case DRAVOLIODataFormFieldState.Error
                        Return ctx.SemanticTheme.Danger
                    Case DRAVOLIODataFormFieldState.Disabled
                        Return ResolveMutedTextColor(ctx)
                    Case Else
                        Return ResolveAccentColor(ctx)
                End Select
            End If

            Select Case state
                Case DRAVOLIODataFormFieldState.Success
                    Return SKColors.SeaGreen
                Case DRAVOLIODataFormFieldState.Warning
                    Return SKColors.Goldenrod
                Case DRAVOLIODataFormFieldState.Error
                    Return SKColors.IndianRed
                Case Else
                    Return ResolveAccentColor(ctx)
            End Select
        End Function

        ''' <summary>
        ''' Disabled values use the muted color at the disabled alpha. Every other state uses
        ''' primary text at the standard text alpha.
        ''' </summary>
        Private Shared Function ResolveValueColor(ctx As JalriRexContext, state As DRAVOLIODataFormFieldState) As SKColor
            If state = DRAVOLIODataFormFieldState.Disabled Then
                Return ResolveMutedTextColor(ctx).WithAlpha(DataFormTokens.DisabledTextAlpha)
            End If

            Return ResolvePrimaryTextColor(ctx).WithAlpha(DataFormTokens.TextAlpha)
        End Function

    End Class

End Namespace
