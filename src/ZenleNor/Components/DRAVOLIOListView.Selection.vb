' Exposes the selection, kept in a separate multi-select state object, as a primary index plus
' read-only snapshots of the selected indices and items. Every method that changes the selection
' marks the snapshots dirty, and they are rebuilt on the first read after that. Selection changes
' scroll the primary item into view. That uses the virtualization planner once the viewport is
' laid out, and otherwise sums row heights. ResolveRowState turns selection, press and hover into
' a drawing state.
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Behaviors
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Components

Partial Public NotInheritable Class DRAVOLIOListView

#Region " Selection State "

    ''' <summary>
    ''' Primary selected index for existing composite components and ordinary
    ''' single-select scenarios. The underlying state may represent multiple
    ''' selected rows without changing the source compatibility.
    ''' </summary>
    Public Property SelectedIndex As Integer
        Get
            Return _selection.PrimaryIndex
        End Get
        Set(value As Integer)
            ' The index goes to the state's single-select call together with IsItemEnabled. If the
            ' selection does not change, nothing is marked, scrolled, raised or repainted.
            If _selection.SetSingle(value, _items.Count, AddressOf IsItemEnabled) Then
                MarkSelectionSnapshotDirty()
                EnsureSelectedVisible()
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the cached read-only list, which is the same instance until the selection changes
    ''' again.
    ''' </summary>
    Public ReadOnly Property SelectedIndices As IReadOnlyList(Of Integer)
        Get
            EnsureSelectionSnapshots()
            Return _selectedIndicesSnapshot
        End Get
    End Property

    Public ReadOnly Property SelectedItems As IReadOnlyList(Of DRAVOLIOListViewItem)
        Get
            EnsureSelectionSnapshots()
            Return _selectedItemsSnapshot
        End Get
    End Property

    Public ReadOnly Property SelectedItem As DRAVOLIOListViewItem
        Get
            Dim idx As Integer = SelectedIndex

            If idx < 0 OrElse idx >= _items.Count Then
                Return Nothing
            End If

            Return _items(idx)
        End Get
    End Property

    ''' <summary>
    ''' Enablement predicate passed to the selection state. Out-of-range indices, null items and
    ''' unselectable items are never enabled.
    ''' </summary>
    Private Function IsItemEnabled(index As Integer) As Boolean
        If index < 0 OrElse index >= _items.Count Then
            Return False
        End If

        If _items(index) Is Nothing Then
            Return False
        End If

        Return _items(index).IsSelectable
    End Function

    Private Function SelectSingle(index As Integer) As Boolean
        Dim changed As Boolean = _selection.SetSingle(index, _items.Count, AddressOf IsItemEnabled)

        If changed Then
            MarkSelectionSnapshotDirty()
        End If

        Return changed
    End Function

    Private Function ToggleSelection(index As Integer) As Boolean
        Dim changed As Boolean = _selection.Toggle(index, _items.Count, AddressOf IsItemEnabled)

        If changed Then
            MarkSelectionSnapshotDirty()
        End If

        Return changed
    End Function

    Private Function SelectRange(toIndex As Integer) As Boolean
        Dim changed As Boolean = _selection.SelectRange(toIndex, _items.Count, AddressOf IsItemEnabled)

        If changed Then
            MarkSelectionSnapshotDirty()
        End If

        Return changed
    End Function

    Private Sub MarkSelectionSnapshotDirty()
        _selectionSnapshotDirty = True
    End Sub

    ''' <summary>
    ''' Drops indices that no longer exist and sorts the rest ascending, so SelectedItems follows
    ''' list order rather than click order. Selecting 7 and then 2 yields [2, 7].
    ''' </summary>
    Private Sub EnsureSelectionSnapshots()
        If Not _selectionSnapshotDirty Then
            Return
        End If

        Dim indices As New List(Of Integer)(_selection.SelectedIndices.Count)

        For Each index As Integer In _selection.SelectedIndices
            If index < 0 OrElse index >= _items.Count Then
                Continue For
            End If

            indices.Add(index)
        Next

        indices.Sort()

        Dim itemsView As New List(Of DRAVOLIOListViewItem)(indices.Count)

        For Each index As Integer In indices
            itemsView.Add(_items(index))
        Next

        _selectedIndicesSnapshot = indices.AsReadOnly()
        _selectedItemsSnapshot = itemsView.AsReadOnly()
        _selectionSnapshotDirty = False
    End Sub

    ''' <summary>
    ''' Scrolls the primary selection into view, with dpi taken from the host context and falling
    ''' back to 1. Before the first layout, when the viewport is 1 px or less, the height-summing
    ''' path is used. LargeIcon then uses its own band resolver instead.
    ''' </summary>
    Private Sub EnsureSelectedVisible()
        If _scroll Is Nothing Then
            Return
        End If

        Dim idx As Integer = SelectedIndex

        If idx < 0 OrElse idx >= _items.Count Then
            Return
        End If

        Dim dpi As Single = 1.0F
        Dim themeHost As ThemeHost = Me.Host

        If themeHost IsNot Nothing Then
            Try
                If themeHost.Context IsNot Nothing Then
                    dpi = PixelSnap.SafeDpi(themeHost.Context.Dpi)
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "EnsureSelectedVisible", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\List\ListView\Selection\DRAVOLIOListView.Selection.vb", 133)
                dpi = 1.0F
            End Try
        End If

        Dim top As Single = 0.0F
        Dim bottom As Single = 0.0F

        Select Case _viewMode
            Case DRAVOLIOListViewMode.LargeIcon
                If _lastRowsViewportPx.Width > 1.0F AndAlso _lastRowsViewportPx.Height > 1.0F AndAlso themeHost IsNot Nothing AndAlso themeHost.Context IsNot Nothing Then
                    RefreshLargeIconVirtualizationPlan(themeHost.Context, dpi)
                    Dim request As ZenleNor.Virtualization.DRAVOLIOVirtualizationScrollRequest =
                        _virtualization.CreateLargeIconScrollRequest(
                            idx,
                            _scroll.Offset,
                            _lastRowsViewportPx.Height,
                            ZenleNor.Virtualization.DRAVOLIOVirtualizationAlignment.Nearest)
                    _scroll.ScrollToOffset(request.TargetOffsetPx)
                    Return
                End If

                If Not TryResolveLargeIconItemScrollBand(idx, dpi, top, bottom) Then
                    Return
                End If

            ' Linear modes supported by the shared controller get a Nearest-aligned target offset
            ' from the virtualization plan. Otherwise the row top is the sum of the preceding row
            ' heights: three 24 px rows before index 3 give top 72 and bottom 96.
            Case Else
                If DRAVOLIOListViewVirtualizationCoordinator.SupportsSharedLinearController(_viewMode) AndAlso _lastRowsViewportPx.Width > 1.0F AndAlso
                   _lastRowsViewportPx.Height > 1.0F AndAlso themeHost IsNot Nothing AndAlso themeHost.Context IsNot Nothing Then

                    RefreshListViewVirtualizationPlan(themeHost.Context, dpi)

                    Dim request As ZenleNor.Virtualization.DRAVOLIOVirtualizationScrollRequest =
                        _virtualization.CreateLinearScrollRequest(
                            idx,
                            _scroll.Offset,
                            _lastRowsViewportPx.Height,
                            ZenleNor.Virtualization.DRAVOLIOVirtualizationAlignment.Nearest)

                    _scroll.ScrollToOffset(request.TargetOffsetPx)
                    Return
                End If

                For i As Integer = 0 To idx - 1
                    top += ResolveItemRowHeightPx(i, dpi)
                Next

                bottom = top + ResolveItemRowHeightPx(idx, dpi)
        End Select

        _scroll.EnsureVisible(top, bottom)
    End Sub

#End Region

#Region " Visual State "

    ''' <summary>
    ''' Precedence is disabled control, then pressed, then selected, then hovered, so a pressed
    ''' selected row draws as Pressed.
    ''' </summary>
    Private Function ResolveRowState(index As Integer) As DRAVOLIOVisualInteractionState
        If Not Enabled Then
            Return DRAVOLIOVisualInteractionState.Disabled
        End If

        If index = _pressedIndex Then
            Return DRAVOLIOVisualInteractionState.Pressed
        End If

        If _selection.IsSelected(index) Then
            Return DRAVOLIOVisualInteractionState.Selected
        End If

        If index = _hoverIndex Then
            Return DRAVOLIOVisualInteractionState.Hover
        End If

        Return DRAVOLIOVisualInteractionState.Normal
    End Function

#End Region

End Class

End Namespace
