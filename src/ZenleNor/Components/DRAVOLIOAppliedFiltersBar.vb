' Draws a card-style strip with a title, a saved-view pill, a clear-all pill, removable filter
' chips with a "+N more" overflow chip, and a summary footer, and turns pointer presses on those
' pills and chips into list changes. The control keeps an ordered list of text-only filter
' snapshots and normalizes all input through DRAVOLIOAppliedFiltersBarPolicy. Title and list
' changes request a layout refresh; these changes and SavedViewName changes also repaint and raise
' AppliedFiltersChanged, but only when the value really changes. Render rebuilds the hit geometry
' (_clearAllRect and _chipHits) on each paint, and the mouse handlers test only against that
' geometry, so clicks act on the layout last drawn. A removal completes only when press and
' release land on the same close box, and exceptions thrown by subscribers are caught where the
' events are raised.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Components
    ''' <summary>
    ''' Active filter summary strip for data workspaces.
    ''' Displays removable filter chips, clear-all, and saved-view state.
    ''' </summary>
    ''' <remarks>
    ''' A filtered-data workflow must show what is active without opening the filter panel.
    '''
    ''' Contract:
    ''' - Data Ownership: owns only visual filter-chip snapshots, not filter predicates.
    ''' - Theme: resolves palette/accents/radius through JalriRexContext canonical tokens.
    ''' - State: hosts hover/pressed chip removal and clear-all affordances.
    ''' - Layout: self-reports its size by intent.
    ''' - Events: emits remove-filter and clear-all requests after local state updates.
    ''' - Diagnostics: silent input boundary keeps subscriber exceptions from corrupting filter UI.
    ''' </remarks>
    Public NotInheritable Class DRAVOLIOAppliedFiltersBar
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Immutable text snapshot of one applied filter. DisplayText is built once in the
        ''' constructor, so chip painting, labels, footer counts and removal events all reuse the
        ''' same string without rebuilding it.
        ''' </summary>
        Private NotInheritable Class AppliedFilterState
            Friend Sub New(ByVal fieldLabel As String,
                           ByVal operatorText As String,
                           ByVal valueText As String)
                Me.FieldLabel = fieldLabel
                Me.OperatorText = operatorText
                Me.ValueText = valueText
                ' The parts are never reassigned after this point, so DisplayText cannot drift
                ' from FieldLabel, OperatorText and ValueText.
                Me.DisplayText = DRAVOLIOAppliedFiltersBarPolicy.BuildChipText(fieldLabel, operatorText, valueText)
            End Sub

            Friend ReadOnly Property FieldLabel As String
            Friend ReadOnly Property OperatorText As String
            Friend ReadOnly Property ValueText As String
            Friend ReadOnly Property DisplayText As String
        End Class

        ''' <summary>
        ''' Hit-test record written during painting for each removable chip. FilterIndex is the
        ''' chip's position in _filters at that paint, ChipRect is the whole chip and CloseRect is
        ''' the snapped close circle, all in physical pixels. Records go stale when _filters shifts,
        ''' which is why the removal paths clear _chipHits.
        ''' </summary>
        Private NotInheritable Class AppliedFilterChipHit
            Friend Sub New(ByVal filterIndex As Integer,
                           ByVal chipRect As SKRect,
                           ByVal closeRect As SKRect)
                Me.FilterIndex = filterIndex
                Me.ChipRect = chipRect
                Me.CloseRect = closeRect
            End Sub

            Friend ReadOnly Property FilterIndex As Integer
            Friend ReadOnly Property ChipRect As SKRect
            Friend ReadOnly Property CloseRect As SKRect
        End Class

        ''' <summary>
        ''' Resolved once for the type when the class is first used and shared by every instance;
        ''' Render passes it to DrawCardSurface for the card background.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOAppliedFiltersBar))
        Private ReadOnly _primitives As DRAVOLIOVisualPrimitivesPainter = New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Ordered chip list: the index order is both the display order and the index reported in
        ''' removal events. AddFilter caps its length at AppliedFiltersBarTokens.MaxFilters.
        ''' </summary>
        Private ReadOnly _filters As List(Of AppliedFilterState) = New List(Of AppliedFilterState)()
        ''' <summary>
        ''' Rebuilt from scratch on every paint of the chip band and read by HitTestClose. It is
        ''' empty before the first paint, so no close box can be clicked until the bar has been
        ''' drawn once.
        ''' </summary>
        Private ReadOnly _chipHits As List(Of AppliedFilterChipHit) = New List(Of AppliedFilterChipHit)()

        ''' <summary>
        ''' -1 means no close box is hovered; otherwise it holds a filter index that DrawChip
        ''' compares with its filterIndex to brighten that chip.
        ''' </summary>
        Private _hoverRemoveIndex As Integer = -1
        ''' <summary>
        ''' Index whose close box received the left press, or -1 when there is none. OnMouseUp
        ''' compares it with the release hit, so dragging off the box cancels the removal.
        ''' </summary>
        Private _pressedRemoveIndex As Integer = -1
        Private _hoverClearAll As Boolean
        Private _pressedClearAll As Boolean
        ''' <summary>
        ''' Clear-all pill bounds in physical pixels from the last DrawHeader call; SKRect.Empty
        ''' when that paint had no filters.
        ''' </summary>
        Private _clearAllRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Default used by the parameterless constructor; Create and the Title setter replace it
        ''' with normalized text.
        ''' </summary>
        Private _title As String = "Applied filters"
        Private _savedViewName As String = "Unsaved view"

        ''' <summary>
        ''' Raised when applied filters or saved-view summary changes.
        ''' </summary>
        Public Event AppliedFiltersChanged As EventHandler
        ''' <summary>
        ''' Raised when a user clicks one chip close affordance.
        ''' The removed filter has already been removed from local state.
        ''' </summary>
        Public Event FilterRemoveRequested As EventHandler(Of DRAVOLIOAppliedFilterRemoveRequestedEventArgs)

        ''' <summary>
        ''' Creates an applied-filters bar with default title and saved-view text.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Creates an applied-filters bar with optional header/saved-view text.
        ''' </summary>
        ''' <param name="title">Optional bar title.</param>
        ''' <param name="savedViewName">Optional saved-view name.</param>
        ''' <returns>Configured applied-filters bar.</returns>
        Public Shared Function Create(Optional ByVal title As String = Nothing,
                                      Optional ByVal savedViewName As String = Nothing) As DRAVOLIOAppliedFiltersBar
            ' The initializer writes the backing fields directly, so building through Create
            ' raises no AppliedFiltersChanged and requests no layout refresh, unlike assigning
            ' Title or SavedViewName afterwards.
            Return New DRAVOLIOAppliedFiltersBar() With {
                ._title = DRAVOLIOAppliedFiltersBarPolicy.NormalizeTitle(title),
                ._savedViewName = DRAVOLIOAppliedFiltersBarPolicy.NormalizeSavedViewName(savedViewName)
            }
        End Function

        ''' <summary>
        ''' Gets or sets the filter-bar title.
        ''' </summary>
        ''' <value>Human-readable applied-filters title.</value>
        Public Property Title As String
            Get
                Return _title
            End Get
            Set(ByVal value As String)
                Dim normalized As String = DRAVOLIOAppliedFiltersBarPolicy.NormalizeTitle(value)
                ' The comparison uses the normalized value, so setting text that normalizes to the
                ' current title does nothing: no repaint and no event.
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                _title = normalized
                ' The layout refresh is tagged with the property's qualified name and is requested
                ' before the repaint and the change notification.
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOAppliedFiltersBar) & "." & NameOf(Title))
                InvalidateVisual()
                RaiseAppliedFiltersChangedSafe()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the current saved-view display name.
        ''' </summary>
        ''' <value>Saved-view label shown as lightweight state context.</value>
        Public Property SavedViewName As String
            Get
                Return _savedViewName
            End Get
            Set(ByVal value As String)
                Dim normalized As String = DRAVOLIOAppliedFiltersBarPolicy.NormalizeSavedViewName(value)
                If String.Equals(_savedViewName, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                ' Unlike Title, this setter only repaints and notifies; it requests no layout
                ' refresh.
                _savedViewName = normalized
                InvalidateVisual()
                RaiseAppliedFiltersChangedSafe()
            End Set
        End Property

        ''' <summary>
        ''' Gets the number of applied filter chips.
        ''' </summary>
        ''' <returns>Current filter chip count.</returns>
        Public ReadOnly Property FilterCount As Integer
            Get
                Return _filters.Count
            End Get
        End Property

        ''' <summary>
        ''' Gets whether any applied filters are currently active.
        ''' </summary>
        ''' <returns><c>True</c> when at least one filter chip exists.</returns>
        Public ReadOnly Property HasFilters As Boolean
            Get
                Return _filters.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' Gets the compact summary used by tests and diagnostics.
        ''' </summary>
        ''' <value>Active-filter and saved-view summary string.</value>
        Public ReadOnly Property SummaryText As String
            Get
                ' Built from the current count and saved-view name on every read; DrawFooter
                ' paints this same string.
                Return DRAVOLIOAppliedFiltersBarPolicy.BuildSummary(FilterCount, _savedViewName)
            End Get
        End Property

        ''' <summary>
        ''' Gets the display text for one zero-based filter index.
        ''' </summary>
        ''' <param name="index">Zero-based filter index.</param>
        ''' <returns>Filter display text, or empty when the index is invalid.</returns>
        Public Function GetFilterDisplayText(ByVal index As Integer) As String
            ' Out-of-range indexes, negatives included, return an empty string instead of
            ' throwing.
            If index < 0 OrElse index >= _filters.Count Then
                Return String.Empty
            End If

            Return _filters(index).DisplayText
        End Function

        ''' <summary>
        ''' Gets all active filter display texts in chip order.
        ''' </summary>
        ''' <returns>Read-only filter display labels.</returns>
        Public Function GetFilterLabels() As IReadOnlyList(Of String)
            ' Copies the texts into a new list, so the returned collection is a snapshot that does
            ' not change when filters are added or removed later.
            Dim labels As List(Of String) = New List(Of String)()
            For Each filter As AppliedFilterState In _filters
                labels.Add(filter.DisplayText)
            Next

            Return New ReadOnlyCollection(Of String)(labels)
        End Function

        ''' <summary>
        ''' Adds one applied filter chip from field, operator, and value text.
        ''' </summary>
        ''' <param name="fieldLabel">Human-readable field label.</param>
        ''' <param name="operatorText">Human-readable operator text.</param>
        ''' <param name="valueText">Human-readable value text.</param>
        ''' <returns>This bar for fluent composition.</returns>
        Public Function AddFilter(ByVal fieldLabel As String,
                                  ByVal operatorText As String,
                                  ByVal valueText As String) As DRAVOLIOAppliedFiltersBar
            ' At the cap the call does nothing without any signal: no chip, no event, and the bar
            ' is still returned so fluent chains continue.
            If _filters.Count >= AppliedFiltersBarTokens.MaxFilters Then
                Return Me
            End If

            ' Each part is normalized before the snapshot is built, so DisplayText is always
            ' composed from normalized text.
            _filters.Add(New AppliedFilterState(DRAVOLIOAppliedFiltersBarPolicy.NormalizeFieldLabel(fieldLabel),
                                                DRAVOLIOAppliedFiltersBarPolicy.NormalizeOperatorText(operatorText),
                                                DRAVOLIOAppliedFiltersBarPolicy.NormalizeValueText(valueText)))
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOAppliedFiltersBar) & "." & NameOf(AddFilter))
            InvalidateVisual()
            RaiseAppliedFiltersChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Removes one zero-based filter chip when the index is valid.
        ''' </summary>
        ''' <param name="index">Zero-based filter index.</param>
        ''' <returns>This bar for fluent composition.</returns>
        Public Function RemoveFilterAt(ByVal index As Integer) As DRAVOLIOAppliedFiltersBar
            If index < 0 OrElse index >= _filters.Count Then
                Return Me
            End If

            ' Filters after the removed one shift down by one index, so hover, press and cached
            ' chip hits that point at old positions are all dropped; the next paint rebuilds
            ' _chipHits.
            _filters.RemoveAt(index)
            _hoverRemoveIndex = -1
            _pressedRemoveIndex = -1
            ' Without this step, a click before the next paint could hit a stale close box and
            ' remove whichever filter now sits at that index.
            _chipHits.Clear()
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOAppliedFiltersBar) & "." & NameOf(RemoveFilterAt))
            InvalidateVisual()
            ' When removal comes from a click, this runs inside RequestFilterRemoval before
            ' FilterRemoveRequested, so AppliedFiltersChanged subscribers already see the shorter
            ' list.
            RaiseAppliedFiltersChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Clears all applied filter chips.
        ''' </summary>
        ''' <returns>This bar for fluent composition.</returns>
        Public Function ClearFilters() As DRAVOLIOAppliedFiltersBar
            ' Clearing an already empty bar returns early and raises no AppliedFiltersChanged.
            If _filters.Count = 0 Then
                Return Me
            End If

            ' Clear-all clicks also end up here; they raise only AppliedFiltersChanged, never one
            ' FilterRemoveRequested per chip.
            _filters.Clear()
            _hoverRemoveIndex = -1
            _pressedRemoveIndex = -1
            _chipHits.Clear()
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOAppliedFiltersBar) & "." & NameOf(ClearFilters))
            InvalidateVisual()
            RaiseAppliedFiltersChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Sets the filter-bar title and returns this instance.
        ''' </summary>
        ''' <param name="value">Bar title.</param>
        ''' <returns>This bar for fluent composition.</returns>
        Public Function WithTitle(ByVal value As String) As DRAVOLIOAppliedFiltersBar
            ' Goes through the property, so normalization, the equality check, the layout refresh
            ' and the change event all apply.
            Title = value
            Return Me
        End Function

        ''' <summary>
        ''' Sets the saved-view display name and returns this instance.
        ''' </summary>
        ''' <param name="value">Saved-view name.</param>
        ''' <returns>This bar for fluent composition.</returns>
        Public Function WithSavedViewName(ByVal value As String) As DRAVOLIOAppliedFiltersBar
            SavedViewName = value
            Return Me
        End Function

        ''' <summary>
        ''' Sets the public layout intent and returns this instance.
        ''' </summary>
        ''' <param name="sizeIntent">Layout size intent.</param>
        ''' <returns>This bar for fluent composition.</returns>
        Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOAppliedFiltersBar
            ' Measurement and Render read the intent back through SizeIntent.
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Computes the DIP size for one layout context.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            ' Runs the full intrinsic measurement and keeps only the desired size;
            ' GetMinLayoutSize repeats the same measurement to get the minimum.
            Dim result As DRAVOLIOSizeResult = MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent)
            Return result.DesiredSize
        End Function

        Friend Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Dim result As DRAVOLIOSizeResult = MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent)
            Return result.MinSize
        End Function

        Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext,
                                             ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim dpiContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' The measure plan receives only the context and the intent, not the current filters
            ' or title, so adding chips does not change the measured size by itself.
            Dim plan As DRAVOLIOAppliedFiltersBarLayoutPlan = DRAVOLIOAppliedFiltersBarLayoutPlan.CreateForMeasure(dpiContext, intent)
            Dim desiredSize As New SKSize(plan.PreferredWidthDip, plan.PreferredHeightDip)
            ' The plan's minimum size is passed as the assigned size. The maximum width comes from
            ' the plan, while the maximum height is left unbounded.
            Dim assignedSize As New SKSize(plan.MinWidthDip, plan.MinHeightDip)
            Dim maxSize As New SKSize(plan.MaxWidthDip, Single.PositiveInfinity)
            ' Uniform padding on all four sides matches the Inset that Render applies with
            ' PaddingPx.
            Return DRAVOLIOSizeResolver.FromMeasured(desiredSize,
                                                assignedSize,
                                                maxSize,
                                                intent,
                                                dpiContext,
                                                True,
                                                False,
                                                New DRAVOLIOLayoutInset(plan.PaddingDip, plan.PaddingDip, plan.PaddingDip, plan.PaddingDip))
        End Function

        Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A missing layout context falls back to whatever EnsureContext produces for Nothing,
            ' so measurement still gets a size context.
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If
            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Draws the filter strip, chips, remove glyphs, clear-all affordance,
        ''' saved-view badge, and summary footer.
        ''' </summary>
        ''' <param name="canvas">Destination canvas.</param>
        ''' <param name="ctx">Theme context supplying palette, radius, accent, density, spacing, and typography.</param>
        ''' <param name="pixelBounds">Full filter-bar bounds in physical pixels.</param>
        Protected Overrides Sub Render(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal pixelBounds As SKRect)
            ' Bounds of one pixel or less skip painting entirely, which also leaves the previous
            ' _chipHits and _clearAllRect in place.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            ' Unlike the measure plan, this plan is built from the actual pixel bounds and
            ' supplies every pixel metric used below.
            Dim plan As DRAVOLIOAppliedFiltersBarLayoutPlan = DRAVOLIOAppliedFiltersBarLayoutPlan.Create(ctx, pixelBounds, SizeIntent)
            Dim dpi As Single = plan.Dpi
            ' Snapping can shrink the surface below the one-pixel threshold, hence the second
            ' check.
            Dim surface As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If surface.Width <= 1.0F OrElse surface.Height <= 1.0F Then
                Return
            End If

            _primitives.DrawCardSurface(canvas,
                                        ctx,
                                        surface,
                                        dpi,
                                        _contract,
                                        DRAVOLIOCardVisualStyle.Secondary)

            ' The surface is shrunk by PaddingPx on every side and snapped again; the header,
            ' chips and footer are all laid out inside this content rectangle.
            Dim content As SKRect = PixelSnap.SnapRect(Inset(surface, plan.PaddingPx), dpi)
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then
                Return
            End If

            Dim rightToLeft As Boolean = DRAVOLIOAppliedFiltersBarPolicy.ResolveRightToLeft()
            Dim accent As SKColor = DRAVOLIOAppliedFiltersBarPolicy.ResolveAccentColor(ctx)
            ' Header and chips both run on every full paint, so the clear-all rectangle and the
            ' chip hits are refreshed together before the next pointer event.
            DrawHeader(canvas, ctx, content, plan, accent, rightToLeft)
            DrawFilterChips(canvas, ctx, content, plan, accent, rightToLeft)
            DrawFooter(canvas, ctx, content, plan, rightToLeft)
        End Sub

        Private Sub DrawHeader(ByVal canvas As SKCanvas,
                               ByVal ctx As JalriRexContext,
                               ByVal content As SKRect,
                               ByVal plan As DRAVOLIOAppliedFiltersBarLayoutPlan,
                               ByVal accent As SKColor,
                               ByVal isRtl As Boolean)
            Dim dpi As Single = plan.Dpi
            Dim headerRect As SKRect = New SKRect(content.Left,
                                                  content.Top,
                                                  content.Right,
                                                  content.Top + plan.HeaderHeightPx)
            ' Clear-all takes space only while filters exist. With none, both its width and the
            ' gap before the saved-view pill are zero, so the pill moves to the edge.
            Dim clearAllWidth As Single = If(_filters.Count > 0, plan.ClearAllWidthPx, 0.0F)
            Dim clearAllGap As Single = If(clearAllWidth > 0.0F, plan.HeaderPillGapPx, 0.0F)
            ' The saved-view pill is capped at 36% of the header width: a 500 px header with a 240
            ' px planned pill gives a 180 px pill.
            Dim savedViewWidth As Single = If(plan.HideSavedViewPill, 0.0F, Math.Min(plan.SavedViewPillWidthPx, headerRect.Width * 0.36F))
            Dim pillHeight As Single = plan.SavedViewPillHeightPx
            ' Centers the pill vertically: a 32 px header and a 24 px pill give a 4 px offset, and
            ' Max stops a taller pill from rising above the header top.
            Dim pillTop As Single = headerRect.Top + Math.Max(0.0F, (headerRect.Height - pillHeight) / 2.0F)
            Dim savedViewRect As SKRect
            ' In RTL, clear-all sits at the left edge and the saved-view pill to its right; the
            ' LTR branch mirrors this from the right edge.
            If isRtl Then
                _clearAllRect = If(clearAllWidth > 0.0F,
                                   New SKRect(headerRect.Left,
                                              pillTop,
                                              headerRect.Left + clearAllWidth,
                                              pillTop + pillHeight),
                                   SKRect.Empty)
                savedViewRect = If(savedViewWidth > 1.0F AndAlso pillHeight > 1.0F,
                                   New SKRect(headerRect.Left + clearAllWidth + clearAllGap,
                                              pillTop,
                                              headerRect.Left + clearAllWidth + clearAllGap + savedViewWidth,
                                              pillTop + pillHeight),
                                   SKRect.Empty)
            Else
                _clearAllRect = If(clearAllWidth > 0.0F,
                                   New SKRect(headerRect.Right - clearAllWidth,
                                              pillTop,
                                              headerRect.Right,
                                              pillTop + pillHeight),
                                   SKRect.Empty)
                ' LTR example: header right edge at 600, clear-all 80, gap 8 and pill 150 give
                ' clear-all from 520 to 600 and the pill from 362 to 512.
                savedViewRect = If(savedViewWidth > 1.0F AndAlso pillHeight > 1.0F,
                                   New SKRect(headerRect.Right - clearAllWidth - clearAllGap - savedViewWidth,
                                              pillTop,
                                              headerRect.Right - clearAllWidth - clearAllGap,
                                              pillTop + pillHeight),
                                   SKRect.Empty)
            End If

            savedViewRect = PixelSnap.SnapRect(savedViewRect, dpi)
            _clearAllRect = PixelSnap.SnapRect(_clearAllRect, dpi)
            Dim titleRect As SKRect
            If isRtl Then
                ' The title takes whatever space the pills leave; Min keeps its left edge inside
                ' the header when the pill reaches the far side.
                titleRect = New SKRect(If(savedViewRect.IsEmpty, headerRect.Left, Math.Min(savedViewRect.Right + plan.HeaderPillGapPx, headerRect.Right)),
                                       headerRect.Top,
                                       headerRect.Right,
                                       headerRect.Bottom)
            Else
                titleRect = New SKRect(headerRect.Left,
                                       headerRect.Top,
                                       If(savedViewRect.IsEmpty, headerRect.Right, Math.Max(headerRect.Left, savedViewRect.Left - plan.HeaderPillGapPx)),
                                       headerRect.Bottom)
            End If

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                _title,
                titleRect,
                plan.MetricDpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Title,
                DRAVOLIOAppliedFiltersBarPolicy.ResolvePrimaryTextColor(ctx),
                If(isRtl,
                   TypographyTextPrimitives.TextAlign.Right,
                   TypographyTextPrimitives.TextAlign.Left))

            ' Fill and stroke use the same chip radius so the outline sits on the fill edge; the
            ' stroke is at least one pixel wide and grows with DPI.
            If Not savedViewRect.IsEmpty AndAlso savedViewRect.Width > 1.0F AndAlso savedViewRect.Height > 1.0F Then
                Using savedBgPaint As New SKPaint()
                    savedBgPaint.IsAntialias = True
                    savedBgPaint.Style = SKPaintStyle.Fill
                    savedBgPaint.Color = accent.WithAlpha(AppliedFiltersBarTokens.SavedViewFillAlpha)
                    canvas.DrawRoundRect(savedViewRect, plan.ChipRadiusPx, plan.ChipRadiusPx, savedBgPaint)
                End Using

                Using savedStrokePaint As New SKPaint()
                    savedStrokePaint.IsAntialias = True
                    savedStrokePaint.Style = SKPaintStyle.Stroke
                    savedStrokePaint.StrokeWidth = Math.Max(1.0F, dpi)
                    savedStrokePaint.Color = accent.WithAlpha(AppliedFiltersBarTokens.SavedViewStrokeAlpha)
                    canvas.DrawRoundRect(savedViewRect, plan.ChipRadiusPx, plan.ChipRadiusPx, savedStrokePaint)
                End Using

                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    _savedViewName,
                    InsetHorizontal(savedViewRect, plan.SavedViewTextInsetPx),
                    plan.MetricDpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                    DRAVOLIOAppliedFiltersBarPolicy.ResolvePrimaryTextColor(ctx),
                    TypographyTextPrimitives.TextAlign.Center)
            End If

            ' Draws at the rectangle computed above, which later pointer events also test through
            ' HitTestClearAll.
            If _filters.Count > 0 Then
                DrawClearAllButton(canvas, ctx, _clearAllRect, plan, accent)
            End If
        End Sub

        Private Sub DrawClearAllButton(ByVal canvas As SKCanvas,
                                       ByVal ctx As JalriRexContext,
                                       ByVal rect As SKRect,
                                       ByVal plan As DRAVOLIOAppliedFiltersBarLayoutPlan,
                                       ByVal accent As SKColor)
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then
                Return
            End If

            ' Fill alpha is 38 at rest, 66 on hover and 92 while pressed; pressed wins over hover.
            Dim alpha As Byte = If(_pressedClearAll, CByte(92), If(_hoverClearAll, CByte(66), CByte(38)))
            Using paint As New SKPaint()
                paint.IsAntialias = True
                paint.Style = SKPaintStyle.Fill
                paint.Color = accent.WithAlpha(alpha)
                ' A corner radius of half the height makes a capsule whatever the planned pill
                ' height.
                canvas.DrawRoundRect(rect, rect.Height * 0.5F, rect.Height * 0.5F, paint)
            End Using

            TypographyTextPrimitives.DrawSingleLineText(
                canvas, ctx, "Clear all", InsetHorizontal(rect, plan.ClearAllTextInsetPx), plan.MetricDpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                DRAVOLIOAppliedFiltersBarPolicy.ResolvePrimaryTextColor(ctx),
                TypographyTextPrimitives.TextAlign.Center)
        End Sub

        Private Sub DrawFilterChips(ByVal canvas As SKCanvas,
                                    ByVal ctx As JalriRexContext,
                                    ByVal content As SKRect,
                                    ByVal plan As DRAVOLIOAppliedFiltersBarLayoutPlan,
                                    ByVal accent As SKColor,
                                    ByVal isRtl As Boolean)
            Dim dpi As Single = plan.Dpi
            ' Cleared at the start of every chip paint, so no hit from an earlier layout survives;
            ' each early return below leaves the list empty.
            _chipHits.Clear()
            Dim chipTop As Single = content.Top + plan.HeaderHeightPx + plan.HeaderGapPx
            ' FooterGapPx is subtracted whether or not the footer is hidden; only the footer
            ' height depends on HideFooter.
            Dim chipBottom As Single = content.Bottom - If(plan.HideFooter, 0.0F, plan.FooterHeightPx) - plan.FooterGapPx
            Dim chipBand As SKRect = New SKRect(content.Left, chipTop, content.Right, chipBottom)
            If chipBand.Width <= 1.0F OrElse chipBand.Height <= 1.0F Then
                Return
            End If

            ' With no filters, the band shows a centered placeholder and no hit records are
            ' created.
            If _filters.Count = 0 Then
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    "No active filters",
                    chipBand,
                    plan.MetricDpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                    DRAVOLIOAppliedFiltersBarPolicy.ResolveMutedTextColor(ctx).WithAlpha(AppliedFiltersBarTokens.EmptyTextAlpha),
                    TypographyTextPrimitives.TextAlign.Center)
                Return
            End If

            ' Flow chips across rows; chips that do not fit are summarized by a "+N more" chip.
            If plan.MaxVisibleRows <= 0 Then
                ' When no rows are allowed, nothing is drawn, not even the overflow chip, and no
                ' chip can be removed with the pointer.
                Return
            End If

            Dim chipHeight As Single = plan.ChipHeightPx
            Dim chipGap As Single = plan.ChipGapPx
            Dim row As Integer = 0
            Dim visibleChipCount As Integer = 0
            Dim cursor As Single = If(isRtl, chipBand.Right, chipBand.Left)

            For index As Integer = 0 To _filters.Count - 1
                Dim chipText As String = _filters(index).DisplayText
                ' The width is the estimated text width scaled by MetricDpi plus room for the
                ' close box and its gap, then clamped to the band width so a long label still fits
                ' alone on a row.
                Dim width As Single = DRAVOLIOAppliedFiltersBarPolicy.EstimateChipWidthDip(chipText) * plan.MetricDpi +
                                      plan.ChipCloseBoxPx + plan.ChipCloseGapPx
                width = Math.Min(width, chipBand.Width)
                ' A chip that would overflow the current row wraps to the next one. In a 400 px
                ' LTR band with 150 px chips and an 8 px gap, chips land at 0 and 158, and the
                ' third (316 + 150 > 400) moves to row 1.
                If If(isRtl, cursor - width < chipBand.Left, cursor + width > chipBand.Right) Then
                    row += 1
                    ' Leaving the loop here with row equal to MaxVisibleRows is corrected later by
                    ' clamping the overflow chip's row to MaxVisibleRows - 1.
                    If row >= plan.MaxVisibleRows Then
                        Exit For
                    End If
                    cursor = If(isRtl, chipBand.Right, chipBand.Left)
                End If

                Dim top As Single = chipBand.Top + row * (chipHeight + chipGap)
                ' If this row would pass the bottom of the band, the loop stops and row steps back
                ' so the overflow chip sits on the last row that fits; Max keeps row 0 from going
                ' negative.
                If top + chipHeight > chipBand.Bottom Then
                    row = Math.Max(0, row - 1)
                    Exit For
                End If

                Dim chipRect As SKRect
                If isRtl Then
                    chipRect = New SKRect(cursor - width, top, cursor, top + chipHeight)
                Else
                    chipRect = New SKRect(cursor, top, cursor + width, top + chipHeight)
                End If
                ' Each chip is given its index in _filters, so the hit record DrawChip writes maps
                ' back to the right filter.
                DrawChip(canvas, ctx, PixelSnap.SnapRect(chipRect, dpi), chipText, index, True, plan, accent, isRtl)
                cursor = If(isRtl, chipRect.Left - chipGap, chipRect.Right + chipGap)
                visibleChipCount += 1
            Next

            ' When every filter got a slot, no overflow chip is drawn.
            If visibleChipCount >= _filters.Count Then
                Return
            End If

            ' N counts the filters the loop never placed.
            Dim moreText As String = "+" &
                                     (_filters.Count - visibleChipCount).ToString(CultureInfo.CurrentCulture) &
                                     " more"
            Dim moreWidth As Single = DRAVOLIOAppliedFiltersBarPolicy.EstimateChipWidthDip(moreText) * plan.MetricDpi
            ' Example: with MaxVisibleRows 2 and a loop that exits with row 2, the overflow chip
            ' goes on row 1.
            Dim moreTop As Single = chipBand.Top + Math.Min(row, Math.Max(0, plan.MaxVisibleRows - 1)) * (chipHeight + chipGap)
            Dim moreRect As SKRect
            If isRtl Then
                ' The overflow chip is anchored at the far end of the row in reading order (left
                ' in RTL, right in LTR) and clamped to the band width, so it can overlap chips
                ' already drawn there.
                moreRect = New SKRect(chipBand.Left,
                                      moreTop,
                                      Math.Min(chipBand.Left + moreWidth, chipBand.Right),
                                      moreTop + chipHeight)
            Else
                moreRect = New SKRect(Math.Max(chipBand.Right - moreWidth, chipBand.Left),
                                      moreTop,
                                      chipBand.Right,
                                      moreTop + chipHeight)
            End If

            ' Chips covered by the "+N more" chip no longer accept clicks.
            _chipHits.RemoveAll(Function(chipHit As AppliedFilterChipHit) chipHit.ChipRect.IntersectsWith(moreRect))
            ' Index -1 together with removable False means the chip gets no close box and no hit
            ' record, so clicking it does nothing.
            DrawChip(canvas, ctx, PixelSnap.SnapRect(moreRect, dpi), moreText, -1, False, plan, accent, isRtl)
        End Sub

        ''' <summary>
        ''' Paints one chip with a fill, an outline, an optional close box and its text. For
        ''' removable chips it also appends the hit record that pointer handling relies on.
        ''' </summary>
        Private Sub DrawChip(ByVal canvas As SKCanvas,
                             ByVal ctx As JalriRexContext,
                             ByVal rect As SKRect,
                             ByVal text As String,
                             ByVal filterIndex As Integer,
                             ByVal removable As Boolean,
                             ByVal plan As DRAVOLIOAppliedFiltersBarLayoutPlan,
                             ByVal accent As SKColor,
                             ByVal isRtl As Boolean)
            Dim dpi As Single = plan.Dpi
            Dim alpha As Byte = AppliedFiltersBarTokens.ChipFillAlpha
            ' Hovering a chip's close box brightens the whole chip fill by 18 alpha steps, capped
            ' at 255.
            If removable AndAlso filterIndex = _hoverRemoveIndex Then
                alpha = CByte(Math.Min(255, alpha + 18))
            End If

            Using paint As New SKPaint()
                paint.IsAntialias = True
                paint.Style = SKPaintStyle.Fill
                paint.Color = accent.WithAlpha(alpha)
                canvas.DrawRoundRect(rect, plan.ChipRadiusPx, plan.ChipRadiusPx, paint)
            End Using

            Using strokePaint As New SKPaint()
                strokePaint.IsAntialias = True
                strokePaint.Style = SKPaintStyle.Stroke
                strokePaint.StrokeWidth = Math.Max(1.0F, dpi)
                strokePaint.Color = accent.WithAlpha(AppliedFiltersBarTokens.ChipStrokeAlpha)
                canvas.DrawRoundRect(rect, plan.ChipRadiusPx, plan.ChipRadiusPx, strokePaint)
            End Using

            Dim textRect As SKRect = InsetHorizontal(rect, plan.ChipTextInsetPx)
            Dim closeRect As SKRect = SKRect.Empty
            If removable Then
                Dim closeSize As Single = plan.ChipCloseBoxPx
                ' The close box sits at the chip's trailing edge, inset by ChipCloseGapPx, and is
                ' centered vertically on the chip.
                Dim closeLeft As Single = If(isRtl, rect.Left + plan.ChipCloseGapPx, rect.Right - plan.ChipCloseGapPx - closeSize)
                closeRect = PixelSnap.SnapRect(New SKRect(closeLeft,
                                                          rect.MidY - closeSize * 0.5F,
                                                          closeLeft + closeSize,
                                                          rect.MidY + closeSize * 0.5F),
                                               dpi)
                ' The text stops one gap short of the close box, on the side that matches the
                ' reading direction.
                If isRtl Then
                    textRect.Left = closeRect.Right + plan.ChipCloseGapPx
                Else
                    textRect.Right = closeRect.Left - plan.ChipCloseGapPx
                End If

                DrawCloseGlyph(canvas, closeRect, plan, accent, filterIndex = _pressedRemoveIndex)
                ' Records both the whole chip and its close box: HitTestClose uses only CloseRect,
                ' while DrawFilterChips uses ChipRect to drop chips covered by the overflow chip.
                _chipHits.Add(New AppliedFilterChipHit(filterIndex, rect, closeRect))
            End If

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                text,
                textRect,
                plan.MetricDpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                DRAVOLIOAppliedFiltersBarPolicy.ResolvePrimaryTextColor(ctx),
                If(isRtl,
                   TypographyTextPrimitives.TextAlign.Right,
                   TypographyTextPrimitives.TextAlign.Left))
        End Sub

        Private Shared Sub DrawCloseGlyph(ByVal canvas As SKCanvas,
                                          ByVal rect As SKRect,
                                          ByVal plan As DRAVOLIOAppliedFiltersBarLayoutPlan,
                                          ByVal accent As SKColor,
                                          ByVal pressed As Boolean)
            ' The close circle's alpha is 96 while this chip's close box is pressed and 58
            ' otherwise; hover does not change it.
            Dim bgAlpha As Byte = If(pressed, CByte(96), CByte(58))
            Using bgPaint As New SKPaint()
                bgPaint.IsAntialias = True
                bgPaint.Style = SKPaintStyle.Fill
                bgPaint.Color = accent.WithAlpha(bgAlpha)
                canvas.DrawOval(rect, bgPaint)
            End Using

            Dim inset As Single = plan.CloseGlyphPadPx
            Using glyphPaint As New SKPaint()
                glyphPaint.IsAntialias = True
                glyphPaint.Style = SKPaintStyle.Stroke
                glyphPaint.StrokeWidth = plan.CloseGlyphStrokePx
                glyphPaint.StrokeCap = SKStrokeCap.Round
                glyphPaint.Color = accent.WithAlpha(210)
                ' Two diagonals inset by CloseGlyphPadPx form an X with rounded ends inside the
                ' circle.
                canvas.DrawLine(rect.Left + inset, rect.Top + inset,
                                rect.Right - inset, rect.Bottom - inset,
                                glyphPaint)
                canvas.DrawLine(rect.Right - inset, rect.Top + inset,
                                rect.Left + inset, rect.Bottom - inset,
                                glyphPaint)
            End Using
        End Sub

        Private Sub DrawFooter(ByVal canvas As SKCanvas,
                               ByVal ctx As JalriRexContext,
                               ByVal content As SKRect,
                               ByVal plan As DRAVOLIOAppliedFiltersBarLayoutPlan,
                               ByVal isRtl As Boolean)
            ' A hidden footer draws nothing, although the chip band still keeps FooterGapPx free.
            If plan.HideFooter Then
                Return
            End If
            Dim footerRect As SKRect = New SKRect(content.Left,
                                                  content.Bottom - plan.FooterHeightPx,
                                                  content.Right,
                                                  content.Bottom)
            Dim footerText As String = SummaryText
            If _filters.Count > 0 Then
                ' The hint is added only when there is something to remove.
                footerText &= " • remove chips or clear all"
            End If

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                footerText,
                footerRect,
                plan.MetricDpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                DRAVOLIOAppliedFiltersBarPolicy.ResolveMutedTextColor(ctx),
                If(isRtl,
                   TypographyTextPrimitives.TextAlign.Right,
                   TypographyTextPrimitives.TextAlign.Left))
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint)

            ' Clear-all is tested first and wins; while it is hit, no close box counts as hovered.
            Dim clearAllHover As Boolean = HitTestClearAll(ptPx)
            Dim hit As AppliedFilterChipHit = If(clearAllHover, Nothing, HitTestClose(ptPx))
            Dim hoverIndex As Integer = If(hit Is Nothing, -1, hit.FilterIndex)
            ' Repaints only when the hover target actually changes, not on every pointer move.
            If hoverIndex <> _hoverRemoveIndex OrElse clearAllHover <> _hoverClearAll Then
                _hoverRemoveIndex = hoverIndex
                _hoverClearAll = clearAllHover
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function OnMouseDown(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean

            ' Only the left button starts a press; other buttons are reported as not handled.
            If button <> CInt(MouseButtons.Left) Then
                Return False
            End If

            ' Only the pressed flag is set here; whether clear-all actually runs is decided in
            ' OnMouseUp.
            If HitTestClearAll(ptPx) Then
                _pressedClearAll = True
                _hoverClearAll = True
                InvalidateVisual()
                Return True
            End If

            Dim hit As AppliedFilterChipHit = HitTestClose(ptPx)
            If hit Is Nothing Then
                Return False
            End If

            ' The press also sets hover, so the chip stays highlighted while the button is held.
            _pressedRemoveIndex = hit.FilterIndex
            _hoverRemoveIndex = hit.FilterIndex
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean

            If button <> CInt(MouseButtons.Left) Then
                Return False
            End If

            ' The pressed flag is cleared first. Clear-all runs only if the release is still
            ' inside the pill; otherwise the press is dropped and the bar repaints.
            If _pressedClearAll Then
                _pressedClearAll = False
                If HitTestClearAll(ptPx) Then
                    ' ClearFilters already repaints and raises AppliedFiltersChanged, so no extra
                    ' InvalidateVisual is needed on this path.
                    ClearFilters()
                    Return True
                End If

                InvalidateVisual()
                Return False
            End If

            If _pressedRemoveIndex < 0 Then
                Return False
            End If

            Dim pressedIndex As Integer = _pressedRemoveIndex
            _pressedRemoveIndex = -1
            ' The release must land on the close box of the same filter that was pressed;
            ' releasing on a different close box only moves the hover there.
            Dim upHit As AppliedFilterChipHit = HitTestClose(ptPx)
            If upHit IsNot Nothing AndAlso upHit.FilterIndex = pressedIndex Then
                ' RemoveFilterAt inside this call clears _chipHits, so no stale index remains for
                ' the next pointer event.
                RequestFilterRemoval(pressedIndex)
                Return True
            End If

            _hoverRemoveIndex = If(upHit Is Nothing, -1, upHit.FilterIndex)
            InvalidateVisual()
            Return False
        End Function

        Protected Overrides Sub OnMouseLeave(ByVal ctx As JalriRexContext)
            ' Leaving the control clears only the hover state. The pressed state is kept, so
            ' OnMouseUp still decides whether a press completes.
            If _hoverRemoveIndex < 0 AndAlso Not _hoverClearAll Then
                Return
            End If

            _hoverRemoveIndex = -1
            _hoverClearAll = False
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ByVal ctx As JalriRexContext)
            ' Cancel resets press and hover for both targets, so a pending removal or clear-all is
            ' dropped without any event.
            If _pressedRemoveIndex < 0 AndAlso _hoverRemoveIndex < 0 AndAlso Not _pressedClearAll AndAlso Not _hoverClearAll Then
                Return
            End If

            _pressedRemoveIndex = -1
            _hoverRemoveIndex = -1
            _pressedClearAll = False
            _hoverClearAll = False
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ByVal ctx As JalriRexContext)
            ' Losing focus drops pending presses the same way a cancel does.
            If _pressedRemoveIndex < 0 AndAlso _hoverRemoveIndex < 0 AndAlso Not _pressedClearAll AndAlso Not _hoverClearAll Then
                Return
            End If

            _pressedRemoveIndex = -1
            _hoverRemoveIndex = -1
            _pressedClearAll = False
            _hoverClearAll = False
            InvalidateVisual()
        End Sub

        Private Function HitTestClearAll(ByVal point As SKPoint) As Boolean
            ' The Count check stops a stale _clearAllRect, left from a paint made before the list
            ' was emptied, from accepting clicks.
            Return _filters.Count > 0 AndAlso _clearAllRect.Width > 1.0F AndAlso _clearAllRect.Contains(point.X, point.Y)
        End Function

        Private Function HitTestClose(ByVal point As SKPoint) As AppliedFilterChipHit
            ' Returns the first record whose close box contains the point, scanning in chip order.
            For Each hit As AppliedFilterChipHit In _chipHits
                If hit.CloseRect.Contains(point.X, point.Y) Then
                    Return hit
                End If
            Next

            Return Nothing
        End Function

        Private Sub RequestFilterRemoval(ByVal index As Integer)
            ' Guards against an index that no longer exists in the list.
            If index < 0 OrElse index >= _filters.Count Then
                Return
            End If

            ' The text is read before removal because the snapshot is gone afterwards; handlers
            ' receive the old index together with this text.
            Dim displayText As String = _filters(index).DisplayText
            RemoveFilterAt(index)
            ' Raised after RemoveFilterAt, so handlers see the list without the filter, and
            ' AppliedFiltersChanged has already fired.
            RaiseFilterRemoveRequestedSafe(index, displayText)
        End Sub

        Private Shared Function Inset(ByVal rect As SKRect,
                                      ByVal amount As Single) As SKRect
            ' The amount is not clamped: more than half the size gives an inverted rectangle,
            ' which Render's width and height check rejects.
            Return New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount)
        End Function

        Private Shared Function InsetHorizontal(ByVal rect As SKRect,
                                                ByVal amount As Single) As SKRect
            Return New SKRect(rect.Left + amount, rect.Top, rect.Right - amount, rect.Bottom)
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return False
        End Function

        Private Sub RaiseAppliedFiltersChangedSafe()
            Try
                ' Any exception from a handler is caught and passed to SwallowInputBoundary with
                ' the event's qualified name and this method's name. A throwing handler stops the
                ' remaining handlers for that raise.
                RaiseEvent AppliedFiltersChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                                                          NameOf(DRAVOLIOAppliedFiltersBar) & "." & NameOf(AppliedFiltersChanged),
                                                          NameOf(RaiseAppliedFiltersChangedSafe))
            End Try
        End Sub

        Private Sub RaiseFilterRemoveRequestedSafe(ByVal index As Integer,
                                                   ByVal displayText As String)
            Try
                ' The same guard applies to removal requests, and the filter is already gone from
                ' local state when handlers run, so a failing handler does not bring it back.
                RaiseEvent FilterRemoveRequested(Me, New DRAVOLIOAppliedFilterRemoveRequestedEventArgs(index, displayText))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                                                          NameOf(DRAVOLIOAppliedFiltersBar) & "." & NameOf(FilterRemoveRequested),
                                                          NameOf(RaiseFilterRemoveRequestedSafe))
            End Try
        End Sub

        Friend Function CreateAppliedFiltersBarReadinessManifest() As DRAVOLIOAppliedFiltersBarReadinessManifest
            ' Returns the default manifest whatever this instance's filters or settings are.
            Return DRAVOLIOAppliedFiltersBarReadinessManifest.CreateDefault()
        End Function
    End Class
End Namespace
