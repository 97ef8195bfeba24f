' Keeps an ordered list of segment entries and mirrors their labels into an inner
' SegmentedControlBox, which holds the selected index and handles hit-testing and drawing. Pointer
' input reaches the box only while the control is enabled and not disposed, and only for the
' primary button. The box reports selection changes back, and the control turns them into
' SelectionChanged events that carry the old index, the new index and the entry. Replacing the
' segments reloads the box with its events muted, keeps the old selection clamped to the new
' range, and raises at most one event. Intrinsic size comes from the measured label text, which is
' passed to shared metric helpers.
Imports System.Collections.Generic
Imports System.Globalization
Imports SkiaSharp
Imports ZenleNor.Composition
Imports ZenleNor.Components
Imports ZenleNor.Diagnostics
Imports ZenleNor.Layout
Imports ZenleNor.Values

Namespace ZenleNor.Controls

    Public NotInheritable Class DRAVOLIOSegmentedControl
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' The authoritative list. The box only receives labels, so box index i always means
        ''' _segments(i). SetSegmentsCore rejects fewer than two entries, so after construction the
        ''' list holds at least two.
        ''' </summary>
        Private ReadOnly _segments As New List(Of DRAVOLIOSegmentEntry)()
        ''' <summary>
        ''' Created once in the constructor. List.AsReadOnly wraps the list rather than copying it,
        ''' so callers see every later replacement of the segments.
        ''' </summary>
        Private ReadOnly _segmentsView As IReadOnlyList(Of DRAVOLIOSegmentEntry)

        Private ReadOnly _box As SegmentedControlBox
        ''' <summary>
        ''' The index reported as "new" in the last raised event. InnerSelectedChanged uses it as
        ''' the old index, because by then the box has already moved.
        ''' </summary>
        Private _lastRaisedIndex As Integer = 0
        ''' <summary>
        ''' True only while SetSegmentsCore reloads the box, so that box changes made there don't
        ''' raise events against a half-updated state.
        ''' </summary>
        Private _suppressInnerEvents As Boolean
        Private _disposed As Boolean

        Public Event SelectionChanged As EventHandler(Of DRAVOLIOSegmentedControlSelectionChangedEventArgs)

        Public Sub New()
            Name = NameOf(DRAVOLIOSegmentedControl)
            _segmentsView = _segments.AsReadOnly()

            ' The box is given InvalidateVisual as a callback so it can request repaints on its
            ' own.
            _box = New SegmentedControlBox(AddressOf InvalidateVisual)
            ' The handler is attached before the default segments load, and the suppress flag
            ' keeps that first load silent.
            AddHandler _box.SelectedChanged, AddressOf InnerSelectedChanged

            ' raiseChanged:=False means construction never raises SelectionChanged, whatever index
            ' the box starts with.
            SetSegmentsCore(New DRAVOLIOSegmentEntry() {
                New DRAVOLIOSegmentEntry("built-in", "Built-in", Nothing),
                New DRAVOLIOSegmentEntry("library", "My Library", Nothing)
            }, raiseChanged:=False)
        End Sub

        Public Shared Function Create() As DRAVOLIOSegmentedControl
            Return New DRAVOLIOSegmentedControl()
        End Function

        Public ReadOnly Property Segments As IReadOnlyList(Of DRAVOLIOSegmentEntry)
            Get
                Return _segmentsView
            End Get
        End Property

        Public ReadOnly Property SelectedIndex As Integer
            Get
                Return _box.SelectedIndex
            End Get
        End Property

        Public ReadOnly Property SelectedId As String
            Get
                Dim seg = SelectedSegment
                Return If(seg Is Nothing, String.Empty, seg.Id)
            End Get
        End Property

        Public ReadOnly Property SelectedSegment As DRAVOLIOSegmentEntry
            Get
                Dim index = _box.SelectedIndex
                ' Guards against a box index that does not fall inside the list; in that case
                ' SelectedId yields an empty string.
                If index < 0 OrElse index >= _segments.Count Then
                    Return Nothing
                End If
                Return _segments(index)
            End Get
        End Property

        Friend Function SetBounds(bounds As SKRect) As DRAVOLIOSegmentedControl
            SetLocalLayoutBoundsInternal(bounds)
            Return Me
        End Function

        Friend Function SetBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOSegmentedControl
            ' Width and height become right and bottom edges, for example x=10 and width=100 give
            ' right=110.
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
            Return Me
        End Function

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOSegmentedControl
            Return SetBounds(bounds)
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOSegmentedControl
            Return SetBounds(x, y, width, height)
        End Function

        Public Function WithSegments(items As IEnumerable(Of DRAVOLIOSegmentEntry)) As DRAVOLIOSegmentedControl
            ' Passes raiseChanged:=True, so SelectionChanged fires if the clamped index or the
            ' selected id differs from before.
            SetSegmentsCore(items, raiseChanged:=True)
            InvalidateVisual()
            Return Me
        End Function

        Public Function WithSegments(ParamArray labels As String()) As DRAVOLIOSegmentedControl
            Dim items As New List(Of DRAVOLIOSegmentEntry)()
            ' Case-insensitive, so the labels "Save" and "save" produce the ids "save" and
            ' "save-2".
            Dim usedIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            If labels IsNot Nothing Then
                For Each rawLabel In labels
                    ' Null or blank labels are dropped. If fewer than two labels remain, the call
                    ' into WithSegments(items) throws.
                    Dim label = If(rawLabel, String.Empty).Trim()
                    If label.Length = 0 Then
                        Continue For
                    End If

                    ' For example, "Built-in" and then "Built In" both normalize to "built-in", so
                    ' the second one becomes "built-in-2".
                    Dim id = MakeUniqueId(NormalizeId(label), usedIds)
                    items.Add(New DRAVOLIOSegmentEntry(id, label, Nothing))
                Next
            End If

            Return WithSegments(items)
        End Function

        Public Function WithSelectedIndex(index As Integer) As DRAVOLIOSegmentedControl
            ' Throws on an out-of-range index, unlike segment replacement, which clamps.
            If index < 0 OrElse index >= _segments.Count Then
                Throw New ArgumentOutOfRangeException(NameOf(index), "Selected index is outside the segmented-control range.")
            End If

            ' The suppress flag is not set here, so any SelectedChanged the box raises goes
            ' through InnerSelectedChanged and out as SelectionChanged.
            _box.SelectedIndex = index
            InvalidateVisual()
            Return Me
        End Function

        Public Function WithSelectedId(id As String) As DRAVOLIOSegmentedControl
            Dim sid = If(id, String.Empty).Trim()
            If sid.Length = 0 Then
                Throw New ArgumentException("Segment id cannot be empty.", NameOf(id))
            End If

            For i As Integer = 0 To _segments.Count - 1
                ' Ids match case-insensitively, the same comparison ValidateUniqueSegmentIds uses.
                If String.Equals(_segments(i).Id, sid, StringComparison.OrdinalIgnoreCase) Then
                    _box.SelectedIndex = i
                    InvalidateVisual()
                    Return Me
                End If
            Next

            Throw New ArgumentException("Segment id was not found.", NameOf(id))
        End Function

        Friend Function OnSelectionChanged(handler As EventHandler(Of DRAVOLIOSegmentedControlSelectionChangedEventArgs)) As DRAVOLIOSegmentedControl
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler SelectionChanged, handler
            Return Me
        End Function

        Friend Function OnSelectedIdChanged(handler As Action(Of String)) As DRAVOLIOSegmentedControl
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            ' The wrapper passes an empty string when the event carries no selected segment.
            AddHandler SelectionChanged, Sub(sender, e) handler(If(e.SelectedSegment Is Nothing, String.Empty, e.SelectedSegment.Id))
            Return Me
        End Function

        Public Function Show() As DRAVOLIOSegmentedControl
            Visible = True
            Return Me
        End Function

        Public Function Hide() As DRAVOLIOSegmentedControl
            Visible = False
            Return Me
        End Function

        Public Function Enable() As DRAVOLIOSegmentedControl
            ' Enabled and the box's own flag are set together. Render also copies Enabled into the
            ' box on every frame.
            Enabled = True
            _box.Enabled = True
            Return Me
        End Function

        Public Function Disable() As DRAVOLIOSegmentedControl
            Enabled = False
            _box.Enabled = False
            Return Me
        End Function

        Public Function WithVisible(value As Boolean) As DRAVOLIOSegmentedControl
            Visible = value
            Return Me
        End Function

        Public Function WithEnabled(value As Boolean) As DRAVOLIOSegmentedControl
            Enabled = value
            _box.Enabled = value
            Return Me
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As Theming.JalriRexContext, pixelBounds As SKRect)
            ' Skips drawing when disposed, when the canvas or context is missing, or when the
            ' bounds are 1px or less on either axis.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.IsEmpty OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            ' Re-synced on every frame, so a direct change to Enabled still reaches the box before
            ' it draws.
            _box.Enabled = Enabled
            _box.SetDpi(ctx.Dpi)

            Dim contentBounds = DRAVOLIOLayoutSlotBoundsResolver.ResolvePixel(Me, DRAVOLIOLayoutSlotBoundsRole.Content, ctx.Dpi)
            ' Falls back to the full pixel bounds when the content slot comes out degenerate.
            If contentBounds.IsEmpty OrElse contentBounds.Width <= 1.0F OrElse contentBounds.Height <= 1.0F Then
                contentBounds = pixelBounds
            End If
            _box.SetHostRect(contentBounds)
            _box.Draw(canvas, ctx)
        End Sub

        Protected Overrides Sub OnMouseMove(ctx As Theming.JalriRexContext, ptPx As SKPoint)
            If _disposed OrElse Not Enabled Then Return
            _box.PointerMove(ptPx.X, ptPx.Y)
        End Sub

        Protected Overrides Function OnMouseDown(ctx As Theming.JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If _disposed OrElse Not Enabled Then Return False
            ' Only buttons that NormalizeButton maps to 0 reach the box. For any other button the
            ' call returns False.
            If NormalizeButton(button) <> 0 Then Return False
            Return _box.PointerDown(ptPx.X, ptPx.Y)
        End Function

        Protected Overrides Function OnMouseUp(ctx As Theming.JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If _disposed OrElse Not Enabled Then Return False
            If NormalizeButton(button) <> 0 Then Return False
            Return _box.PointerUp(ptPx.X, ptPx.Y)
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As Theming.JalriRexContext)
            If _disposed Then Return
            _box.PointerLeave()
        End Sub

        Private Sub SetSegmentsCore(items As IEnumerable(Of DRAVOLIOSegmentEntry), raiseChanged As Boolean)
            ' Null entries are dropped silently and the count is checked after that filtering.
            ' Validation happens before _segments is touched, so a throw leaves the old segments
            ' and selection intact.
            If items Is Nothing Then Throw New ArgumentNullException(NameOf(items))

            Dim [next] As New List(Of DRAVOLIOSegmentEntry)()
            For Each item In items
                If item Is Nothing Then Continue For
                [next].Add(item)
            Next

            If [next].Count < 2 Then
                Throw New ArgumentException("DRAVOLIOSegmentedControl requires at least two segments.", NameOf(items))
            End If

            ValidateUniqueSegmentIds([next])

            ' Captured before the list is replaced, so previousId still names the old entry.
            Dim previousIndex = _box.SelectedIndex
            Dim previousId = SelectedId

            _segments.Clear()
            _segments.AddRange([next])

            Dim labels(_segments.Count - 1) As String
            For i As Integer = 0 To _segments.Count - 1
                labels(i) = _segments(i).Label
            Next

            ' Mutes box events during the reload. The single event raised below replaces whatever
            ' the box would report.
            _suppressInnerEvents = True
            Try
                _box.SetItems(labels)
                ' Keeps the old position where possible: a previous index of 3 against two new
                ' segments becomes 1.
                _box.SelectedIndex = ClampIndex(previousIndex)
            Finally
                _suppressInnerEvents = False
            End Try

            Dim newIndex = _box.SelectedIndex
            Dim newId = SelectedId
            ' Resynced so that the next pointer-driven change reports the correct old index.
            _lastRaisedIndex = newIndex

            ' The id comparison catches a changed entry at the same index, for example index 0
            ' going from id "a" to "b".
            If raiseChanged AndAlso (previousIndex <> newIndex OrElse Not String.Equals(previousId, newId, StringComparison.OrdinalIgnoreCase)) Then
                RaiseSelectionChanged(previousIndex, newIndex)
            End If
        End Sub

        Private Sub InnerSelectedChanged(newIndex As Integer)
            If _disposed OrElse _suppressInnerEvents Then Return

            Dim oldIndex = _lastRaisedIndex
            ' Clamped to the list range, so an index the box reports outside the range is mapped
            ' to 0 or the last segment.
            _lastRaisedIndex = ClampIndex(newIndex)
            RaiseSelectionChanged(oldIndex, _lastRaisedIndex)
            InvalidateVisual()
        End Sub

        Private Sub RaiseSelectionChanged(oldIndex As Integer, newIndex As Integer)
            Dim selected As DRAVOLIOSegmentEntry = Nothing
            ' The event carries no segment when the index falls outside the list.
            If newIndex >= 0 AndAlso newIndex < _segments.Count Then
                selected = _segments(newIndex)
            End If

            RaiseEvent SelectionChanged(Me, New DRAVOLIOSegmentedControlSelectionChangedEventArgs(oldIndex, newIndex, selected))
        End Sub

        Private Function ClampIndex(value As Integer) As Integer
            ' Returns 0 even for an empty list. SelectedSegment and RaiseSelectionChanged
            ' bounds-check before indexing.
            If _segments.Count <= 0 Then Return 0
            If value < 0 Then Return 0
            If value >= _segments.Count Then Return _segments.Count - 1
            Return value
        End Function

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            ' The preferred and minimum sizes are both taken from the same MeasureIntrinsicSize
            ' result under the current SizeIntent.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Private Function IMASLayoutParticipant_GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return GetPreferredLayoutSize(context)
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Function IMASLayoutParticipant_GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return GetMinLayoutSize(context)
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            ' The height comes from the size profile. The desired size comes from the label text,
            ' and the minimum is derived from the desired size.
            Dim measureContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim profileNeutralHeight = DRAVOLIOIntrinsicControlSizeMetrics.ResolveSegmentedControlProfileNeutralHeight(measureContext.SizeProfile)
            Dim desiredSize = ResolveIntrinsicDesiredSize(measureContext, profileNeutralHeight)
            Dim minimumSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveSegmentedControlMinimumSize(desiredSize)
            Dim contentInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateSegmentedControlContentInset()

            ' The maximum is infinite on both axes, so the control sets no upper size limit
            ' itself.
            Return DRAVOLIOSizeResolver.FromMeasured(
                desiredSize,
                minimumSize,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                measureContext,
                True,
                False,
                contentInset,
                DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateVerticalTouchHitOverflowInset(desiredSize, measureContext.Density),
                False)
        End Function

        Private Function ResolveIntrinsicDesiredSize(context As DRAVOLIOSizeContext, profileNeutralHeight As Single) As SKSize
            Dim totalTextWidth As Single = 0.0F
            Dim maxTextHeight As Single = 0.0F

            ' Widths are summed and heights take the maximum. For labels measured 40x14 and 60x16
            ' the result is 100 and 16, passed along with the segment count.
            For Each segment In _segments
                If segment Is Nothing Then Continue For
                Dim measured = DRAVOLIOLayoutTextMeasureGateway.Measure(
                    context.IntegrationContext,
                    segment.Label,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Button,
                    Single.PositiveInfinity,
                    False)
                totalTextWidth += Math.Max(0.0F, measured.Size.Width)
                maxTextHeight = Math.Max(maxTextHeight, Math.Max(0.0F, measured.Size.Height))
            Next

            Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveSegmentedControlDesiredSize(
                totalTextWidth,
                maxTextHeight,
                _segments.Count,
                profileNeutralHeight)
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Lowercases the label, turns each non-letter, non-digit into a hyphen, then trims hyphens
        ''' from the ends. "My Library!" gives "my-library", and "!!!" gives "segment". Runs of
        ''' hyphens inside are kept, so "a  b" gives "a--b".
        ''' </summary>
        Private Shared Function NormalizeId(label As String) As String
            Dim normalized = If(label, String.Empty).Trim().ToLowerInvariant()
            If normalized.Length = 0 Then Return "segment"

            Dim chars = normalized.ToCharArray()
            For i As Integer = 0 To chars.Length - 1
                If Not Char.IsLetterOrDigit(chars(i)) Then
                    chars(i) = "-"c
                End If
            Next

            Dim cleaned = New String(chars).Trim("-"c)
            Return If(cleaned.Length = 0, "segment", cleaned)
        End Function

        Private Shared Function MakeUniqueId(baseId As String, usedIds As HashSet(Of String)) As String
            If usedIds Is Nothing Then Throw New ArgumentNullException(NameOf(usedIds))

            Dim normalizedBase = If(baseId, String.Empty).Trim()
            If normalizedBase.Length = 0 Then normalizedBase = "segment"

            Dim candidate = normalizedBase
            Dim suffix As Integer = 2
            ' Suffixes start at 2, giving "save", "save-2", "save-3". The chosen candidate is
            ' recorded in usedIds for later calls.
            Do While usedIds.Contains(candidate)
                candidate = normalizedBase & "-" & suffix.ToString(CultureInfo.InvariantCulture)
                suffix += 1
            Loop

            usedIds.Add(candidate)
            Return candidate
        End Function

        ''' <summary>
        ''' Ids are trimmed and compared case-insensitively, so " A" and "a" count as duplicates.
        ''' Null entries are skipped, matching the filtering in SetSegmentsCore.
        ''' </summary>
        Private Shared Sub ValidateUniqueSegmentIds(items As IEnumerable(Of DRAVOLIOSegmentEntry))
            Dim ids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each item In items
                If item Is Nothing Then Continue For

                Dim id = If(item.Id, String.Empty).Trim()
                If id.Length = 0 Then
                    Throw New ArgumentException("Segment id cannot be empty.", NameOf(items))
                End If

                If Not ids.Add(id) Then
                    Throw New ArgumentException("Duplicate segment id: " & id, NameOf(items))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Maps a button code to 0, which is accepted, or -1, which is ignored. Negative codes give
        ''' -1, while 0, 1 and exactly &amp;H100000 give 0. For other codes the &amp;H200000 bit is
        ''' tested first and wins, so &amp;H300000 gives -1, and &amp;H100000 alone gives 0.
        ''' </summary>
        Private Shared Function NormalizeButton(button As Integer) As Integer
            Select Case button
                Case Is < 0
                    Return -1
                Case 0, 1
                    Return 0
                Case &H100000
                    Return 0
            End Select

            If (button And &H200000) <> 0 Then Return -1
            If (button And &H100000) <> 0 Then Return 0
            Return -1
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If Not _disposed Then
                ' The flag is set first, so render, pointer and inner-selection handlers ignore
                ' any calls made during or after disposal.
                _disposed = True

                If disposing Then
                    ' Each cleanup step has its own Try, so a failure while detaching the handler
                    ' does not skip disposing the box. The base Dispose runs in every case.
                    Try
                        RemoveHandler _box.SelectedChanged, AddressOf InnerSelectedChanged
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
                    End Try

                    Try
                        _box.Dispose()
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
                    End Try
                End If
            End If

            MyBase.Dispose(disposing)
        End Sub

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOSegmentedControl
            ' The control passes its SizeIntent into MeasureIntrinsicSize when the layout asks for
            ' its sizes.
            SetSize(sizeIntent)
            Return Me
        End Function

    End Class

    ''' <summary>
    ''' Immutable arguments built only by RaiseSelectionChanged. SelectedSegment is Nothing when
    ''' NewIndex falls outside the segment list.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOSegmentedControlSelectionChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property OldIndex As Integer
        Public ReadOnly Property NewIndex As Integer
        Public ReadOnly Property SelectedSegment As DRAVOLIOSegmentEntry

        Friend Sub New(oldIndex As Integer, newIndex As Integer, selectedSegment As DRAVOLIOSegmentEntry)
            Me.OldIndex = oldIndex
            Me.NewIndex = newIndex
            Me.SelectedSegment = selectedSegment
        End Sub

    End Class

End Namespace
