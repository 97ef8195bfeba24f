' Shows an object's properties, or entries added by hand, as a scrollable list grouped into
' collapsible categories, with a text filter, a single selection, and in-place toggling of
' editable boolean values. Render stores the pixel bounds, DPI and row rectangles it builds, and
' hit testing, wheel scrolling and EnsureSelectionVisible rely on that stored geometry until the
' next frame. Selection and hover are indexes into the full property list, not into the drawn
' rows. Edits go through the property state objects and then ApplyEdit, which redraws and raises
' PropertyValueChanged only when the value really changed.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows.Forms
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Layout
Imports ZenleNor.PropertyGrid
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components
    ''' <summary>
    ''' Representiert das DRAVOLIOPropertyGrid-Core-Composite für Property Browsing.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOPropertyGrid
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and shared by every instance; Render asserts it before each
        ''' draw and hands it to the renderer.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPropertyGrid))
        ''' <summary>
        ''' Holds entries in insertion or inspection order, and that order decides row order and
        ''' where category headers appear.
        ''' </summary>
        Private ReadOnly _properties As List(Of DRAVOLIOPropertyGridPropertyState) = New List(Of DRAVOLIOPropertyGridPropertyState)()
        ''' <summary>
        ''' Case-insensitive so that it agrees with the OrdinalIgnoreCase category comparisons used
        ''' when building rows and counting height.
        ''' </summary>
        Private ReadOnly _collapsedCategories As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _renderer As New DRAVOLIOPropertyGridRenderer()
        Private _title As String = "Properties"
        Private _filterText As String = String.Empty
        ''' <summary>
        ''' An index into _properties, not into the drawn rows; -1 means nothing is selected.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        ''' <summary>
        ''' Also an index into _properties, set from the rows of the last frame; -1 means the
        ''' pointer is over no entry.
        ''' </summary>
        Private _hoverIndex As Integer = -1
        ''' <summary>
        ''' Measured in pixels from the top of the content. Render, the wheel and ToggleCategory
        ''' pass it through NormalizeScrollOffset, while other paths reset it to 0 or leave clamping
        ''' to the next Render.
        ''' </summary>
        Private _scrollOffsetPx As Single
        ''' <summary>
        ''' Bounds, rows and DPI from the last Render, kept so that pointer and wheel input between
        ''' frames test against what is on screen.
        ''' </summary>
        Private _lastRenderBoundsPx As SKRect = SKRect.Empty
        Private _lastRows As IReadOnlyList(Of DRAVOLIOPropertyGridRenderRow) = New ReadOnlyCollection(Of DRAVOLIOPropertyGridRenderRow)(New List(Of DRAVOLIOPropertyGridRenderRow)())
        Private _lastDpi As Single = 1.0F
        ''' <summary>
        ''' Used only to report IsObjectBound. AddProperty and ClearProperties drop it, so a grid
        ''' with hand-added entries counts as unbound.
        ''' </summary>
        Private _sourceObject As Object

        Public Shared Function Create(Optional source As Object = Nothing) As DRAVOLIOPropertyGrid
            Dim grid As New DRAVOLIOPropertyGrid()
            ' SetObject throws on null, so a source is bound only when one is given.
            If source IsNot Nothing Then
                grid.SetObject(source)
            End If

            Return grid
        End Function

        Public Event PropertyValueChanged As EventHandler
        Public Event SelectionChanged As EventHandler

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' Null or unusable input falls back to "Properties", and an unchanged value
                ' returns early without a redraw.
                Dim normalizedTitle As String = DRAVOLIOPropertyGridText.Normalize(value, "Properties")
                If String.Equals(_title, normalizedTitle, StringComparison.Ordinal) Then
                    Return
                End If

                _title = normalizedTitle
                InvalidateVisual()
            End Set
        End Property

        Public Property FilterText As String
            Get
                Return _filterText
            End Get
            Set(value As String)
                Dim normalizedFilter As String = DRAVOLIOPropertyGridText.Normalize(value, String.Empty)
                If String.Equals(_filterText, normalizedFilter, StringComparison.Ordinal) Then
                    Return
                End If

                _filterText = normalizedFilter
                ' Changing the filter changes which rows exist, so the view jumps back to the top
                ' rather than keeping an offset that may no longer fit.
                _scrollOffsetPx = 0.0F
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property PropertyCount As Integer
            Get
                Return _properties.Count
            End Get
        End Property

        Public ReadOnly Property CategoryCount As Integer
            Get
                ' Counts distinct names across all entries, ignoring case, without regard to the
                ' filter or to collapsed state.
                Return _properties.Select(Function(item As DRAVOLIOPropertyGridPropertyState) item.Category).Distinct(StringComparer.OrdinalIgnoreCase).Count()
            End Get
        End Property

        Public ReadOnly Property HasSelection As Boolean
            Get
                ' Guards against both -1 and a stale index left after the list shrinks.
                Return _selectedIndex >= 0 AndAlso _selectedIndex < _properties.Count
            End Get
        End Property

        Public ReadOnly Property SelectedPropertyName As String
            Get
                Dim selectedProperty As DRAVOLIOPropertyGridPropertyState = GetSelectedProperty()
                Return If(selectedProperty Is Nothing, String.Empty, selectedProperty.Name)
            End Get
        End Property

        Public ReadOnly Property SelectedValueText As String
            Get
                Dim selectedProperty As DRAVOLIOPropertyGridPropertyState = GetSelectedProperty()
                Return If(selectedProperty Is Nothing, String.Empty, selectedProperty.ValueText)
            End Get
        End Property

        Public ReadOnly Property IsObjectBound As Boolean
            Get
                Return _sourceObject IsNot Nothing
            End Get
        End Property

        Public Function WithTitle(title As String) As DRAVOLIOPropertyGrid
            Me.Title = title
            Return Me
        End Function

        Public Function WithObject(source As Object) As DRAVOLIOPropertyGrid
            Return SetObject(source)
        End Function

        ''' <summary>
        ''' Rejects null, then replaces every entry with the inspected properties. Collapsed
        ''' categories and the filter text carry over from before.
        ''' </summary>
        Public Function SetObject(source As Object) As DRAVOLIOPropertyGrid
            If source Is Nothing Then
                Throw New ArgumentNullException(NameOf(source))
            End If

            _sourceObject = source
            ReplaceProperties(DRAVOLIOPropertyGridObjectInspector.Inspect(source))
            Return Me
        End Function

        Public Function ClearProperties() As DRAVOLIOPropertyGrid
            ' Resets all state, including the filter, by writing the fields directly so that the
            ' FilterText setter does not redraw a second time. SelectionChanged is raised even
            ' when nothing was selected before.
            _sourceObject = Nothing
            _properties.Clear()
            _collapsedCategories.Clear()
            _filterText = String.Empty
            _selectedIndex = -1
            _hoverIndex = -1
            _scrollOffsetPx = 0.0F
            _lastRows = New ReadOnlyCollection(Of DRAVOLIOPropertyGridRenderRow)(New List(Of DRAVOLIOPropertyGridRenderRow)())
            InvalidateVisual()
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            Return Me
        End Function

        Public Function AddProperty(category As String, name As String, value As Object, Optional editable As Boolean = True) As DRAVOLIOPropertyGrid
            ' Hand-added entries detach the grid from any inspected object. A name already present
            ' is added again, and lookups by name find the earlier entry.
            _sourceObject = Nothing
            Dim state As DRAVOLIOPropertyGridPropertyState = DRAVOLIOPropertyGridPropertyState.CreateManual(category, name, value, editable)
            _properties.Add(state)
            ' The first added entry becomes selected, but SelectionChanged is not raised for it.
            If _selectedIndex < 0 Then
                _selectedIndex = 0
            End If

            InvalidateVisual()
            Return Me
        End Function

        Public Function WithFilterText(value As String) As DRAVOLIOPropertyGrid
            Me.FilterText = value
            Return Me
        End Function

        Public Function ClearFilter() As DRAVOLIOPropertyGrid
            Me.FilterText = String.Empty
            Return Me
        End Function

        Public Function ToggleCategory(category As String) As DRAVOLIOPropertyGrid
            ' Empty or null names are ignored. The name is matched case-insensitively against the
            ' collapsed set.
            Dim normalizedCategory As String = DRAVOLIOPropertyGridText.Normalize(category, String.Empty)
            If normalizedCategory.Length = 0 Then
                Return Me
            End If

            If _collapsedCategories.Contains(normalizedCategory) Then
                _collapsedCategories.Remove(normalizedCategory)
            Else
                _collapsedCategories.Add(normalizedCategory)
            End If

            ' Collapsing shrinks the content, so the offset is clamped again using the last bounds
            ' and a DPI of at least 1. Otherwise the view could scroll past the end until the next
            ' Render.
            _scrollOffsetPx = DRAVOLIOPropertyGridTokens.NormalizeScrollOffset(_scrollOffsetPx, CalculateTotalContentHeightPx(Math.Max(1.0F, _lastDpi)), DRAVOLIOPropertyGridTokens.ResolveGridRect(_lastRenderBoundsPx, Math.Max(1.0F, _lastDpi)).Height)
            InvalidateVisual()
            Return Me
        End Function

        Public Function ExpandAllCategories() As DRAVOLIOPropertyGrid
            ' Skips the redraw when nothing is collapsed.
            If _collapsedCategories.Count = 0 Then
                Return Me
            End If

            _collapsedCategories.Clear()
            InvalidateVisual()
            Return Me
        End Function

        Public Function CollapseAllCategories() As DRAVOLIOPropertyGrid
            ' Only categories that have at least one entry matching the current filter are
            ' collapsed; every other category ends up expanded. The scroll offset is left for the
            ' next Render to clamp.
            _collapsedCategories.Clear()
            For Each item As DRAVOLIOPropertyGridPropertyState In _properties
                If item IsNot Nothing AndAlso MatchFilter(item) Then
                    _collapsedCategories.Add(item.Category)
                End If
            Next

            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Selects the first entry whose Name matches, ignoring case. It returns True even when
        ''' that entry was already selected, in which case no event is raised.
        ''' </summary>
        Public Function SelectProperty(propertyName As String) As Boolean
            Dim normalizedName As String = DRAVOLIOPropertyGridText.Normalize(propertyName, String.Empty)
            If normalizedName.Length = 0 Then
                Return False
            End If

            For index As Integer = 0 To _properties.Count - 1
                If String.Equals(_properties(index).Name, normalizedName, StringComparison.OrdinalIgnoreCase) Then
                    SelectIndex(index)
                    Return True
                End If
            Next

            Return False
        End Function

        Public Function TrySetValue(propertyName As String, value As Object) As Boolean
            ' Conversion and validation happen in the property state; this only finds the entry by
            ' name and reports the result through ApplyEdit.
            Dim targetProperty As DRAVOLIOPropertyGridPropertyState = FindProperty(propertyName)
            If targetProperty Is Nothing Then
                Return False
            End If

            Return ApplyEdit(targetProperty, targetProperty.TrySetValue(value))
        End Function

        Public Function TrySetValueText(propertyName As String, valueText As String) As Boolean
            Dim targetProperty As DRAVOLIOPropertyGridPropertyState = FindProperty(propertyName)
            If targetProperty Is Nothing Then
                Return False
            End If

            Return ApplyEdit(targetProperty, targetProperty.TrySetValueText(valueText))
        End Function

        Friend Function CreateSnapshot() As DRAVOLIOPropertyGridSnapshot
            ' Builds the snapshot from the live list rather than from a filtered or copied view.
            Return New DRAVOLIOPropertyGridSnapshot(_properties)
        End Function

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            ' The size comes from fixed desired and minimum tokens with an unbounded maximum, so
            ' it does not depend on how many properties there are.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        ''' <summary>
        ''' Explicit interface members forward to the Friend methods, so layout and direct callers
        ''' get the same result.
        ''' </summary>
        Private Function GetPreferredLayoutSizeForLayout(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return GetPreferredLayoutSize(context)
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Function GetMinLayoutSizeForLayout(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return GetMinLayoutSize(context)
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult
            ' Fills in a usable context when the given one is missing or incomplete before
            ' resolving.
            Dim fallbackContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Return DRAVOLIOSizeResolver.FromMeasured(
                DRAVOLIOPropertyGridTokens.DesiredSizeDip,
                DRAVOLIOPropertyGridTokens.MinimumSizeDip,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                fallbackContext,
                True,
                True,
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Private Function MeasureIntrinsicSizeForContract(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Return MeasureIntrinsicSize(context, intent)
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' Areas of one pixel or less are not drawn, and the stored geometry from the previous
            ' frame stays in place.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            _contract.AssertConsumable()
            ' Stored before layout so that hit testing and ToggleCategory use these bounds even if
            ' the grid area below turns out empty.
            _lastRenderBoundsPx = pixelBounds

            Dim layoutPlan As DRAVOLIOPropertyGridLayoutPlan = DRAVOLIOPropertyGridLayoutPlan.Create(ctx, pixelBounds, SizeIntent)
            ' A DPI floor of 0.25 keeps the pixel sizes from collapsing to zero or going negative.
            Dim dpi As Single = Math.Max(0.25F, layoutPlan.MetricDpi)
            _lastDpi = dpi

            ' When no grid area is left there are no rows and no scrolling, but the renderer still
            ' draws the frame with the title.
            If layoutPlan.GridRectPx.IsEmpty Then
                _lastRows = New ReadOnlyCollection(Of DRAVOLIOPropertyGridRenderRow)(New List(Of DRAVOLIOPropertyGridRenderRow)())
                _scrollOffsetPx = 0.0F
                _renderer.Draw(canvas, ctx, pixelBounds, _title, _lastRows, _selectedIndex, _hoverIndex, _contract, dpi)
                Return
            End If

            Dim gridRect As SKRect = layoutPlan.GridRectPx
            Dim totalContentHeight As Single = CalculateTotalContentHeightPx(dpi)
            ' The offset is clamped before rows are built, because BuildRenderRows positions rows
            ' using whatever offset it is given.
            _scrollOffsetPx = DRAVOLIOPropertyGridTokens.NormalizeScrollOffset(_scrollOffsetPx, totalContentHeight, gridRect.Height)
            _lastRows = BuildRenderRows(pixelBounds, dpi, _scrollOffsetPx)
            _renderer.Draw(canvas, ctx, pixelBounds, _title, _lastRows, _selectedIndex, _hoverIndex, _contract, dpi)
        End Sub

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Enabled AndAlso Visible
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return Enabled AndAlso Visible
        End Function

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            If Not Enabled OrElse Not Visible Then
                Return False
            End If

            ' Up and Down step through _properties order, so a step can land on an entry that the
            ' filter or a collapsed category hides. EnsureSelectionVisible then finds no row and
            ' leaves the scroll offset as it is.
            Select Case keyCode
                Case Keys.Down
                    MoveSelection(1)
                    Return True

                Case Keys.Up
                    MoveSelection(-1)
                    Return True

                Case Keys.Enter, Keys.Space
                    Return ToggleSelectedBoolean()

                Case Keys.Left
                    ' Left collapses and Right expands the selected entry's category. Each returns
                    ' False when the category is already in that state.
                    Return SetSelectedCategoryCollapsed(True)

                Case Keys.Right
                    Return SetSelectedCategoryCollapsed(False)

                Case Keys.Back
                    ' Removes the last filter character through the setter, which also resets
                    ' scrolling. With an empty filter the key is not consumed.
                    If _filterText.Length > 0 Then
                        Me.FilterText = _filterText.Substring(0, _filterText.Length - 1)
                        Return True
                    End If

                Case Keys.Escape, Keys.Delete
                    ' Clears the whole filter; with no filter the key falls through and False is
                    ' returned.
                    If _filterText.Length > 0 Then
                        Me.FilterText = String.Empty
                        Return True
                    End If
            End Select

            Return False
        End Function

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Only the button value 1048576 is handled; every other button is reported as not
            ' consumed.
            If button <> 1048576 Then
                Return False
            End If

            If Not Enabled OrElse Not Visible Then
                Return False
            End If

            ' Focus is requested before hit testing, so a click anywhere on the control takes
            ' focus. A category header hit takes priority over entry hits.
            RequestFocus()
            Dim categoryName As String = ResolveCategoryAt(ptPx)
            If categoryName.Length > 0 Then
                ToggleCategory(categoryName)
                Return True
            End If

            Dim entryIndex As Integer = ResolveEntryIndexAt(ptPx)
            If entryIndex >= 0 Then
                SelectIndex(entryIndex)
                Return True
            End If

            Return False
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> 1048576 Then
                Return False
            End If

            If Not Enabled OrElse Not Visible Then
                Return False
            End If

            Dim entryIndex As Integer = ResolveEntryIndexAt(ptPx)
            ' MouseDown has already selected the entry under the pointer, so a single click on an
            ' editable boolean row both selects it and toggles it here. The release counts as
            ' handled whenever it lands on any entry row.
            If entryIndex >= 0 AndAlso entryIndex = _selectedIndex Then
                Dim entry As DRAVOLIOPropertyGridPropertyState = _properties(entryIndex)
                If entry.Kind = DRAVOLIOPropertyGridValueKind.BooleanValue AndAlso entry.IsEditable Then
                    Return ApplyEdit(entry, entry.TrySetValue(Not CBool(entry.Value)))
                End If
            End If

            Return entryIndex >= 0
        End Function

        Protected Overrides Function OnTextInput(ctx As JalriRexContext, text As String) As Boolean
            If String.IsNullOrEmpty(text) Then
                Return False
            End If

            Dim accepted As Boolean = False
            ' Non-control characters are appended directly to the field. For example, "ab"
            ' followed by a carriage return appends "ab" and drops the control character. The
            ' result is then normalized once and scrolling resets, as in the FilterText setter.
            For Each c As Char In text
                If Not Char.IsControl(c) Then
                    _filterText &= c
                    accepted = True
                End If
            Next

            If accepted Then
                _filterText = DRAVOLIOPropertyGridText.Normalize(_filterText, String.Empty)
                _scrollOffsetPx = 0.0F
                InvalidateVisual()
            End If

            Return accepted
        End Function

        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            ' Returns -1 when over a header or empty space, and redraws only when the hovered
            ' entry changes.
            Dim hoveredIndex As Integer = ResolveEntryIndexAt(ptPx)
            If hoveredIndex = _hoverIndex Then
                Return
            End If

            _hoverIndex = hoveredIndex
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            If _hoverIndex = -1 Then
                Return
            End If

            _hoverIndex = -1
            InvalidateVisual()
        End Sub

        Friend Overrides Function WantsPointerWheel(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            If Not Enabled OrElse Not Visible OrElse ctx Is Nothing Then
                Return False
            End If

            ' Before the first Render the stored bounds are empty, so the control's current pixel
            ' bounds are used instead.
            Dim bounds As SKRect = ResolveLastBounds(ctx)
            Dim dpi As Single = Math.Max(0.25F, _lastDpi)
            Dim gridRect As SKRect = DRAVOLIOPropertyGridTokens.ResolveGridRect(bounds, dpi)
            Return gridRect.Width > 1.0F AndAlso gridRect.Height > 1.0F AndAlso gridRect.Contains(ptPx.X, ptPx.Y)
        End Function

        Friend Overrides Function CanHandlePointerWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint) As Boolean
            If Not WantsPointerWheel(ctx, ptPx) Then
                Return False
            End If

            If delta = 0 Then
                Return False
            End If

            Dim bounds As SKRect = ResolveLastBounds(ctx)
            Dim dpi As Single = Math.Max(0.25F, _lastDpi)
            Dim gridRect As SKRect = DRAVOLIOPropertyGridTokens.ResolveGridRect(bounds, dpi)
            If gridRect.Width <= 1.0F OrElse gridRect.Height <= 1.0F Then
                Return False
            End If

            Dim totalContentHeight As Single = CalculateTotalContentHeightPx(dpi)
            Dim scrollStepPx As Single = DRAVOLIOPropertyGridTokens.ToPx(87.0F, dpi)
            ' Positive delta lowers the offset. Only the sign is used, so a delta of 120 and one
            ' of 480 both move one step. This reports True only when the clamped target differs
            ' from the current offset by more than 0.01 px.
            Dim targetOffset As Single = DRAVOLIOPropertyGridTokens.NormalizeScrollOffset(_scrollOffsetPx - (Math.Sign(delta) * scrollStepPx), totalContentHeight, gridRect.Height)
            Return Math.Abs(targetOffset - _scrollOffsetPx) > 0.01F
        End Function

        Protected Overrides Sub OnMouseWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint)
            If Not Enabled OrElse Not Visible Then
                Return
            End If

            Dim bounds As SKRect = ResolveLastBounds(ctx)
            Dim dpi As Single = Math.Max(0.25F, _lastDpi)
            Dim gridRect As SKRect = DRAVOLIOPropertyGridTokens.ResolveGridRect(bounds, dpi)
            If gridRect.Width <= 1.0F OrElse gridRect.Height <= 1.0F Then
                Return
            End If

            Dim totalContentHeight As Single = CalculateTotalContentHeightPx(dpi)
            Dim scrollStepPx As Single = DRAVOLIOPropertyGridTokens.ToPx(87.0F, dpi)
            ' Does the same clamped step as CanHandlePointerWheel without first asking whether it
            ' would move.
            _scrollOffsetPx = DRAVOLIOPropertyGridTokens.NormalizeScrollOffset(_scrollOffsetPx - (Math.Sign(delta) * scrollStepPx), totalContentHeight, gridRect.Height)
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnDetached()
            ' Drops the per-frame geometry so that hit tests after reattaching do not use
            ' rectangles from a previous host. Selection, filter, collapsed state and scroll are
            ' kept.
            _hoverIndex = -1
            _lastRenderBoundsPx = SKRect.Empty
            _lastRows = New ReadOnlyCollection(Of DRAVOLIOPropertyGridRenderRow)(New List(Of DRAVOLIOPropertyGridRenderRow)())
            MyBase.OnDetached()
        End Sub

        Private Sub ReplaceProperties(properties As IEnumerable(Of DRAVOLIOPropertyGridPropertyState))
            _properties.Clear()
            If properties IsNot Nothing Then
                For Each item As DRAVOLIOPropertyGridPropertyState In properties
                    ' Null items from the source are skipped, so every stored entry is non-null on
                    ' this path.
                    If item IsNot Nothing Then
                        _properties.Add(item)
                    End If
                Next
            End If

            ' Selection always moves to the first entry, or to none, and SelectionChanged is
            ' raised even if the index did not change.
            _selectedIndex = If(_properties.Count > 0, 0, -1)
            _hoverIndex = -1
            _scrollOffsetPx = 0.0F
            InvalidateVisual()
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub

        Private Function BuildRenderRows(boundsPx As SKRect, dpi As Single, scrollOffsetPx As Single) As IReadOnlyList(Of DRAVOLIOPropertyGridRenderRow)
            Dim rows As New List(Of DRAVOLIOPropertyGridRenderRow)()
            Dim gridRect As SKRect = DRAVOLIOPropertyGridTokens.ResolveGridRect(boundsPx, dpi)
            If gridRect.Width <= 1.0F OrElse gridRect.Height <= 1.0F Then
                Return New ReadOnlyCollection(Of DRAVOLIOPropertyGridRenderRow)(rows)
            End If

            ' Rows are laid out from the grid's top minus the offset, and every matching entry
            ' gets a rectangle even when it is off screen. Y values can therefore be negative or
            ' run past the bottom.
            Dim currentY As Single = gridRect.Top - scrollOffsetPx
            Dim currentCategory As String = Nothing
            Dim categoryRowHeight As Single = DRAVOLIOPropertyGridTokens.ToPx(DRAVOLIOPropertyGridTokens.CategoryHeightDip, dpi)
            Dim entryRowHeight As Single = DRAVOLIOPropertyGridTokens.ToPx(DRAVOLIOPropertyGridTokens.RowHeightDip, dpi)
            ' The name column uses its token width but never more than 55% of the grid. For
            ' example, in a 200 px grid it is capped at 110 px.
            Dim nameWidth As Single = Math.Min(DRAVOLIOPropertyGridTokens.ToPx(DRAVOLIOPropertyGridTokens.NameColumnWidthDip, dpi), gridRect.Width * 0.55F)

            For index As Integer = 0 To _properties.Count - 1
                Dim entry As DRAVOLIOPropertyGridPropertyState = _properties(index)
                If entry Is Nothing OrElse Not MatchFilter(entry) Then
                    Continue For
                End If

                ' A header is added whenever the category differs from that of the previous
                ' matching entry. Entries ordered A, B, A therefore produce three headers, and
                ' CalculateTotalContentHeightPx counts the same way.
                If Not String.Equals(currentCategory, entry.Category, StringComparison.OrdinalIgnoreCase) Then
                    Dim categoryRectPx As New SKRect(gridRect.Left, currentY, gridRect.Right, currentY + categoryRowHeight)
                    Dim isCollapsed As Boolean = _collapsedCategories.Contains(entry.Category)
                    Dim visibleCount As Integer = CountVisiblePropertiesInCategory(entry.Category)
                    ' The count covers every filter-matching entry in that category anywhere in
                    ' the list, not only this run, and it is shown even when the category is
                    ' collapsed.
                    Dim categoryText As String = If(isCollapsed, "▸ ", "▾ ") & entry.Category & "  " & visibleCount.ToString(CultureInfo.CurrentCulture)
                    ' Header rows carry entry index -1 and use one rectangle for row, name and
                    ' value, so ResolveEntryIndexAt skips them by IsCategory.
                    rows.Add(New DRAVOLIOPropertyGridRenderRow(True, -1, entry.Category, categoryText, String.Empty, String.Empty, False, categoryRectPx, categoryRectPx, categoryRectPx, visibleCount, isCollapsed))
                    currentY += categoryRowHeight
                    currentCategory = entry.Category
                End If

                ' A collapsed category keeps its header row, but its entries take no space.
                If _collapsedCategories.Contains(entry.Category) Then
                    Continue For
                End If

                Dim rowRectPx As New SKRect(gridRect.Left, currentY, gridRect.Right, currentY + entryRowHeight)
                Dim nameRectPx As New SKRect(gridRect.Left, currentY, gridRect.Left + nameWidth, currentY + entryRowHeight)
                Dim valueRectPx As New SKRect(nameRectPx.Right, currentY, gridRect.Right, currentY + entryRowHeight)

                rows.Add(New DRAVOLIOPropertyGridRenderRow(False, index, entry.Category, entry.DisplayName, entry.ValueText, entry.KindName, entry.IsEditable, rowRectPx, nameRectPx, valueRectPx, 0, False))
                currentY += entryRowHeight
            Next

            Return New ReadOnlyCollection(Of DRAVOLIOPropertyGridRenderRow)(rows)
        End Function

        ''' <summary>
        ''' This must use the same 25 and 29 DIP heights as BuildRenderRows. Each change of category
        ''' between consecutive filter-matching entries adds one header, and only entries in expanded categories
        ''' add a row. Where ToPx returns the DIP value unchanged, 2 categories and 3 expanded
        ''' entries give 2*25 + 3*29 = 137 px.
        ''' </summary>
        Private Function CalculateTotalContentHeightPx(dpi As Single) As Single
            ' An empty list has no rows; otherwise the loop mirrors BuildRenderRows step for step,
            ' so the scroll clamp and the drawn rows agree.
            If _properties.Count = 0 Then
                Return 0.0F
            End If

            Dim currentCategory As String = Nothing
            Dim headerCount As Integer = 0
            Dim visibleEntryCount As Integer = 0

            For Each item As DRAVOLIOPropertyGridPropertyState In _properties
                If item Is Nothing OrElse Not MatchFilter(item) Then
                    Continue For
                End If

                If Not String.Equals(currentCategory, item.Category, StringComparison.OrdinalIgnoreCase) Then
                    headerCount += 1
                    currentCategory = item.Category
                End If

                If Not _collapsedCategories.Contains(item.Category) Then
                    visibleEntryCount += 1
                End If
            Next

            Dim categoryHeight As Single = DRAVOLIOPropertyGridTokens.ToPx(DRAVOLIOPropertyGridTokens.CategoryHeightDip, dpi)
            Dim entryHeight As Single = DRAVOLIOPropertyGridTokens.ToPx(DRAVOLIOPropertyGridTokens.RowHeightDip, dpi)
            Return (headerCount * categoryHeight) + (visibleEntryCount * entryHeight)
        End Function

        Private Function ResolveEntryIndexAt(ptPx As SKPoint) As Integer
            If _lastRows Is Nothing Then
                Return -1
            End If

            ' Tests against rows from the last frame and returns the first rectangle containing
            ' the point, as an index into _properties.
            For Each row As DRAVOLIOPropertyGridRenderRow In _lastRows
                If row Is Nothing OrElse row.IsCategory Then
                    Continue For
                End If

                If row.RowRectPx.Contains(ptPx) Then
                    Return row.EntryIndex
                End If
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Returns the category name of the header under the point, or an empty string, which
        ''' OnMouseDown treats as no header hit.
        ''' </summary>
        Private Function ResolveCategoryAt(ptPx As SKPoint) As String
            If _lastRows Is Nothing Then
                Return String.Empty
            End If

            For Each row As DRAVOLIOPropertyGridRenderRow In _lastRows
                If row Is Nothing OrElse Not row.IsCategory Then
                    Continue For
                End If

                If row.RowRectPx.Contains(ptPx) Then
                    Return row.Category
                End If
            Next

            Return String.Empty
        End Function

        Private Sub SelectIndex(index As Integer)
            ' -1 is accepted and clears the selection; other out-of-range values are ignored
            ' without an event.
            If index < -1 OrElse index >= _properties.Count Then
                Return
            End If

            If _selectedIndex = index Then
                Return
            End If

            _selectedIndex = index
            ' Scrolling is adjusted before the redraw so that the next frame already shows the new
            ' selection.
            EnsureSelectionVisible()
            InvalidateVisual()
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub

        Private Sub MoveSelection(delta As Integer)
            If _properties.Count = 0 Then
                Return
            End If

            Dim targetIndex As Integer = _selectedIndex
            ' With no selection, any move selects the first entry. Otherwise the target is clamped
            ' to the list; with 5 entries and index 4 selected, +1 gives 5, clamped to 4, and
            ' SelectIndex does nothing.
            If targetIndex < 0 Then
                targetIndex = 0
            Else
                targetIndex += delta
            End If

            If targetIndex < 0 Then
                targetIndex = 0
            End If

            If targetIndex >= _properties.Count Then
                targetIndex = _properties.Count - 1
            End If

            SelectIndex(targetIndex)
        End Sub

        Private Sub EnsureSelectionVisible()
            If _selectedIndex < 0 Then
                Return
            End If

            Dim boundsPx As SKRect = _lastRenderBoundsPx
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then
                Return
            End If

            ' Uses a DPI floor of 1 where Render uses 0.25, and rebuilds rows from the current
            ' offset because _lastRows may not yet reflect the new selection.
            Dim dpi As Single = Math.Max(1.0F, _lastDpi)
            Dim gridRect As SKRect = DRAVOLIOPropertyGridTokens.ResolveGridRect(boundsPx, dpi)
            If gridRect.Height <= 1.0F Then
                Return
            End If

            Dim rows As IReadOnlyList(Of DRAVOLIOPropertyGridRenderRow) = BuildRenderRows(boundsPx, dpi, _scrollOffsetPx)
            For Each row As DRAVOLIOPropertyGridRenderRow In rows
                If row Is Nothing OrElse row.IsCategory OrElse row.EntryIndex <> _selectedIndex Then
                    Continue For
                End If

                ' Scrolls by exactly the overshoot. For example, a row whose bottom is at 310 in a
                ' grid ending at 300 raises the offset by 10. The result is not clamped to the
                ' content height here; the next Render normalizes it.
                If row.RowRectPx.Top < gridRect.Top Then
                    _scrollOffsetPx = Math.Max(0.0F, _scrollOffsetPx - (gridRect.Top - row.RowRectPx.Top))
                ElseIf row.RowRectPx.Bottom > gridRect.Bottom Then
                    _scrollOffsetPx += row.RowRectPx.Bottom - gridRect.Bottom
                End If

                Exit For
            Next
        End Sub

        Private Function SetSelectedCategoryCollapsed(collapsed As Boolean) As Boolean
            Dim selectedEntry As DRAVOLIOPropertyGridPropertyState = GetSelectedProperty()
            If selectedEntry Is Nothing Then
                Return False
            End If

            Dim changed As Boolean
            If collapsed Then
                ' "changed" records whether the set really changes, so a key for a category
                ' already in that state is reported as not handled.
                changed = Not _collapsedCategories.Contains(selectedEntry.Category)
                _collapsedCategories.Add(selectedEntry.Category)
            Else
                changed = _collapsedCategories.Contains(selectedEntry.Category)
                _collapsedCategories.Remove(selectedEntry.Category)
            End If

            If Not changed Then
                Return False
            End If

            InvalidateVisual()
            Return True
        End Function

        Private Function MatchFilter(entry As DRAVOLIOPropertyGridPropertyState) As Boolean
            If entry Is Nothing Then
                Return False
            End If

            ' A filter that is empty or only whitespace matches everything. Otherwise an entry
            ' matches when its category, display name, name, value text or kind name contains the
            ' filter, ignoring case.
            Dim normalizedFilter As String = (If(_filterText, String.Empty)).Trim()
            If normalizedFilter.Length = 0 Then
                Return True
            End If

            Return ContainsIgnoreCase(entry.Category, normalizedFilter) OrElse
                   ContainsIgnoreCase(entry.DisplayName, normalizedFilter) OrElse
                   ContainsIgnoreCase(entry.Name, normalizedFilter) OrElse
                   ContainsIgnoreCase(entry.ValueText, normalizedFilter) OrElse
                   ContainsIgnoreCase(entry.KindName, normalizedFilter)
        End Function

        Private Function CountVisiblePropertiesInCategory(category As String) As Integer
            ' Counts filter-matching entries regardless of collapsed state, since it feeds the
            ' count shown in the header.
            Dim count As Integer = 0
            For Each entry As DRAVOLIOPropertyGridPropertyState In _properties
                If entry IsNot Nothing AndAlso String.Equals(entry.Category, category, StringComparison.OrdinalIgnoreCase) AndAlso MatchFilter(entry) Then
                    count += 1
                End If
            Next

            Return count
        End Function

        Private Shared Function ContainsIgnoreCase(value As String, query As String) As Boolean
            ' Null text is treated as empty, and an empty query matches any value.
            Return (If(value, String.Empty)).IndexOf(If(query, String.Empty), StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        Private Function ToggleSelectedBoolean() As Boolean
            Dim selectedEntry As DRAVOLIOPropertyGridPropertyState = GetSelectedProperty()
            ' Only an editable boolean entry can be toggled this way; for anything else False is
            ' returned, so Enter or Space is not consumed.
            If selectedEntry Is Nothing OrElse Not selectedEntry.IsEditable OrElse selectedEntry.Kind <> DRAVOLIOPropertyGridValueKind.BooleanValue Then
                Return False
            End If

            Return ApplyEdit(selectedEntry, selectedEntry.TrySetValue(Not CBool(selectedEntry.Value)))
        End Function

        Private Function ApplyEdit(entry As DRAVOLIOPropertyGridPropertyState, result As DRAVOLIOPropertyGridEditResult) As Boolean
            ' Failed or missing results change nothing and report False.
            If entry Is Nothing OrElse result Is Nothing OrElse Not result.Success Then
                Return False
            End If

            ' Any successful edit redraws, because the value text may change. The event fires only
            ' when Object.Equals says old and new differ, while the method still returns True for
            ' an unchanged value.
            InvalidateVisual()
            If Not Object.Equals(result.OldValue, result.NewValue) Then
                RaiseEvent PropertyValueChanged(Me, EventArgs.Empty)
            End If

            Return True
        End Function

        Private Function FindProperty(propertyName As String) As DRAVOLIOPropertyGridPropertyState
            Dim normalizedName As String = DRAVOLIOPropertyGridText.Normalize(propertyName, String.Empty)
            If normalizedName.Length = 0 Then
                Return Nothing
            End If

            ' Returns the first entry with that name, ignoring case, or Nothing; blank names never
            ' match.
            Return _properties.FirstOrDefault(Function(item As DRAVOLIOPropertyGridPropertyState) String.Equals(item.Name, normalizedName, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Function GetSelectedProperty() As DRAVOLIOPropertyGridPropertyState
            If _selectedIndex < 0 OrElse _selectedIndex >= _properties.Count Then
                Return Nothing
            End If

            Return _properties(_selectedIndex)
        End Function

        Private Function ResolveLastBounds(ctx As JalriRexContext) As SKRect
            ' Stored bounds are used once a frame has drawn; before that, the control's current
            ' pixel bounds are used.
            If _lastRenderBoundsPx.Width > 0.0F AndAlso _lastRenderBoundsPx.Height > 0.0F Then
                Return _lastRenderBoundsPx
            End If

            Return GetPixelBounds(ctx)
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                ' Without a measure context the size is resolved with unbounded space, default
                ' density and a scale of 1.
                Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
            End If

            Return context.ToSizeContext()
        End Function
    End Class
End Namespace
