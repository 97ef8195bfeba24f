' Defines the public surface of the tree grid: its fields, events and properties, plus the fluent
' methods that load columns and rows and change selection and expansion. Rows are held both as a
' parent/child tree under _roots and in a case-insensitive key lookup, with _rowCount tracking the
' total. Row mutations advance the tree revision so the visible-row projection is rebuilt,
' normalize selection and scroll, request layout, repaint, and finally raise events through
' wrappers that swallow handler exceptions. Duplicate keys, unknown parents and additions past the
' token limits are ignored, and the call still returns the grid.
Imports System.Collections.ObjectModel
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
    ''' Structured enterprise tree-grid control with theme-owned normalized geometry.
    ''' </summary>
    Partial Public NotInheritable Class DRAVOLIOTreeGrid
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and shared by every instance. Focus policy and card painting
        ''' read it.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTreeGrid))

        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        Private ReadOnly _columns As New List(Of TreeGridColumnState)()
        Private ReadOnly _roots As New List(Of TreeGridRowState)()
        ''' <summary>
        ''' Case-insensitive, so "Row1" and "row1" count as one key. The row's stored Key keeps the
        ''' first spelling.
        ''' </summary>
        Private ReadOnly _rowLookup As New Dictionary(Of String, TreeGridRowState)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _visibleRowsCache As New List(Of VisibleTreeGridRow)()
        ''' <summary>
        ''' Ordinal, because it is filled from canonical row keys. Lookups must therefore use the
        ''' stored key, not caller input.
        ''' </summary>
        Private ReadOnly _visibleRowIndexByKey As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Private ReadOnly _rowHits As New List(Of TreeGridRowHit)()
        Private _rowCount As Integer
        Private _treeRevision As Integer
        ''' <summary>
        ''' Starts at −1 against a tree revision of 0, so the first BuildVisibleRows call always
        ''' builds the projection.
        ''' </summary>
        Private _visibleRowsCacheRevision As Integer = -1
        Private _title As String = "Tree grid"
        Private _selectedRowKey As String = String.Empty
        Private _hoverRowKey As String = String.Empty
        Private _pressedRowKey As String = String.Empty
        Private _topRowIndex As Integer
        Private _leftColumnIndex As Integer
        ''' <summary>
        ''' Uses the token maximum until the first DrawRows measures the real capacity.
        ''' </summary>
        Private _rowViewportCapacity As Integer = TreeGridTokens.MaxVisibleRows
        Private _contentRect As SKRect = SKRect.Empty
        Private _gridRect As SKRect = SKRect.Empty
        Private _lastDpi As Single = 1.0F

        ''' <summary>
        ''' Creates a DRAVOLIOTreeGrid using DRAVOLIO layout-first initialization.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIOTreeGrid
            ' The title is normalized directly into the field, skipping the setter's layout
            ' refresh because the control is not yet placed.
            Return New DRAVOLIOTreeGrid() With {
                ._title = DRAVOLIOTreeGridPolicy.NormalizeTitle(title)
            }
        End Function

        ''' <summary>Raised when columns, rows, or tree expansion state changes.</summary>
        Public Event TreeGridChanged As EventHandler

        ''' <summary>Raised when the selected row changes.</summary>
        Public Event SelectedRowChanged As EventHandler

        ''' <summary>Raised when a parent row expansion state changes.</summary>
        Public Event RowExpandedChanged As EventHandler

        ''' <summary>Gets or sets the visual tree-grid title.</summary>
        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                Dim normalized = DRAVOLIOTreeGridPolicy.NormalizeTitle(value)
                ' Setting an equal normalized title is a no-op, with no layout request and no
                ' repaint.
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return

                _title = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTreeGrid.Title")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>Gets the column count.</summary>
        Public ReadOnly Property ColumnCount As Integer
            Get
                Return _columns.Count
            End Get
        End Property

        ''' <summary>Gets the total loaded row count including child rows.</summary>
        Public ReadOnly Property RowCount As Integer
            Get
                Return _rowCount
            End Get
        End Property

        ''' <summary>Gets the currently visible row count after expansion state is applied.</summary>
        Public ReadOnly Property VisibleRowCount As Integer
            Get
                ' Reading this may rebuild the cached projection if the tree revision changed.
                Return BuildVisibleRows().Count
            End Get
        End Property

        ''' <summary>Gets the selected row key.</summary>
        Public ReadOnly Property SelectedRowKey As String
            Get
                Return _selectedRowKey
            End Get
        End Property

        ''' <summary>Gets the summary text used by the header.</summary>
        Public ReadOnly Property SummaryText As String
            Get
                Return DRAVOLIOTreeGridPolicy.BuildSummary(RowCount, ColumnCount, VisibleRowCount)
            End Get
        End Property

        ''' <summary>Gets the ordered column keys.</summary>
        Public Function GetColumnKeys() As IReadOnlyList(Of String)
            ' Returns a snapshot; columns added or removed later are not reflected in the returned
            ' list.
            Dim result As New List(Of String)()

            For Each column In _columns
                result.Add(column.Key)
            Next

            Return New ReadOnlyCollection(Of String)(result)
        End Function

        ''' <summary>Gets the depth-first row keys including collapsed children.</summary>
        Public Function GetRowKeys() As IReadOnlyList(Of String)
            Dim result As New List(Of String)()
            ' Pre-order over the whole tree, so collapsed subtrees are included: a parent's key is
            ' followed by all of its descendants before the next sibling.
            CollectRowKeys(_roots, result)
            Return New ReadOnlyCollection(Of String)(result)
        End Function

        ''' <summary>Adds a data column.</summary>
        Public Function AddColumn(columnKey As String,
                                  header As String,
                                  Optional widthWeight As Single = 1.0F) As DRAVOLIOTreeGrid
            ' Past MaxColumns the call is silently ignored. Column changes do not touch the row
            ' projection, only layout and paint.
            If _columns.Count >= TreeGridTokens.MaxColumns Then Return Me

            ' The next ordinal position, count + 1, is passed to the key normalizer along with the
            ' prefix.
            Dim normalizedKey = DRAVOLIOTreeGridPolicy.NormalizeKey(columnKey, "column", _columns.Count + 1)
            ' A key that already exists, compared ignoring case, leaves the grid unchanged and
            ' raises no event.
            If FindColumn(normalizedKey) IsNot Nothing Then Return Me

            _columns.Add(New TreeGridColumnState(
                         normalizedKey,
                         DRAVOLIOTreeGridPolicy.NormalizeColumnHeader(header),
                         DRAVOLIOTreeGridPolicy.NormalizeWidthWeight(widthWeight)))
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTreeGrid.AddColumn")
            InvalidateVisual()
            RaiseTreeGridChangedSafe()
            Return Me
        End Function

        ''' <summary>Adds a top-level row.</summary>
        Public Function AddRootRow(rowKey As String,
                                   label As String,
                                   Optional values As IEnumerable(Of String) = Nothing,
                                   Optional expanded As Boolean = True) As DRAVOLIOTreeGrid
            If _rowCount >= TreeGridTokens.MaxRows Then Return Me

            Dim normalizedKey = DRAVOLIOTreeGridPolicy.NormalizeKey(rowKey, "row", _rowCount + 1)
            If _rowLookup.ContainsKey(normalizedKey) Then Return Me

            Dim row As New TreeGridRowState(
                normalizedKey,
                DRAVOLIOTreeGridPolicy.NormalizeRowLabel(label),
                values,
                expanded)
            _roots.Add(row)
            _rowLookup.Add(row.Key, row)
            _rowCount += 1
            ' The first row added to an empty selection becomes selected without raising
            ' SelectedRowChanged.
            If _selectedRowKey.Length = 0 Then _selectedRowKey = row.Key

            ' The projection is invalidated before NormalizeViewState so the new row is part of
            ' the list it checks.
            InvalidateTreeProjection("DRAVOLIOTreeGrid.AddRootRow")
            NormalizeViewState()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTreeGrid.AddRootRow")
            InvalidateVisual()
            RaiseTreeGridChangedSafe()
            Return Me
        End Function

        ''' <summary>Adds a child row under the supplied parent row key.</summary>
        Public Function AddChildRow(parentRowKey As String,
                                    rowKey As String,
                                    label As String,
                                    Optional values As IEnumerable(Of String) = Nothing,
                                    Optional expanded As Boolean = True) As DRAVOLIOTreeGrid
            If _rowCount >= TreeGridTokens.MaxRows Then Return Me

            ' Rows can attach only to an existing parent. An unknown parent key makes the call a
            ' no-op.
            Dim parent = FindRow(parentRowKey)
            If parent Is Nothing Then Return Me

            Dim normalizedKey = DRAVOLIOTreeGridPolicy.NormalizeKey(rowKey, "row", _rowCount + 1)
            If _rowLookup.ContainsKey(normalizedKey) Then Return Me

            Dim row As New TreeGridRowState(
                normalizedKey,
                DRAVOLIOTreeGridPolicy.NormalizeRowLabel(label),
                values,
                expanded)
            ' The child is visible only if every ancestor is expanded; otherwise it exists in the
            ' lookup and key list but is not drawn.
            row.Parent = parent
            parent.Children.Add(row)
            _rowLookup.Add(row.Key, row)
            _rowCount += 1

            InvalidateTreeProjection("DRAVOLIOTreeGrid.AddChildRow")
            NormalizeViewState()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTreeGrid.AddChildRow")
            InvalidateVisual()
            RaiseTreeGridChangedSafe()
            Return Me
        End Function

        ''' <summary>Removes all rows and clears the active selection.</summary>
        Public Function ClearRows() As DRAVOLIOTreeGrid
            ' Clears rows, lookup, selection, pointer state and scroll together. Columns stay, and
            ' both change events fire, in the order shown.
            If _roots.Count = 0 Then Return Me

            _roots.Clear()
            _rowLookup.Clear()
            _rowCount = 0
            _selectedRowKey = String.Empty
            _hoverRowKey = String.Empty
            _pressedRowKey = String.Empty
            _topRowIndex = 0
            InvalidateTreeProjection("DRAVOLIOTreeGrid.ClearRows")
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTreeGrid.ClearRows")
            InvalidateVisual()
            RaiseTreeGridChangedSafe()
            RaiseSelectedRowChangedSafe()
            Return Me
        End Function

        ''' <summary>Removes all columns.</summary>
        Public Function ClearColumns() As DRAVOLIOTreeGrid
            If _columns.Count = 0 Then Return Me

            ' Rows keep their values. Cells are matched to columns by position, so columns added
            ' later show the old values in order.
            _columns.Clear()
            _leftColumnIndex = 0
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTreeGrid.ClearColumns")
            InvalidateVisual()
            RaiseTreeGridChangedSafe()
            Return Me
        End Function

        ''' <summary>Selects a row by key after expanding its parent path.</summary>
        Public Function SelectRow(rowKey As String) As Boolean
            Dim row = FindRow(rowKey)
            If row Is Nothing Then Return False

            ' Collapsed ancestors are expanded so the row can be shown. This path raises no
            ' RowExpandedChanged, and the projection is invalidated only when something actually
            ' opened.
            If EnsureAncestorsExpanded(row) Then
                InvalidateTreeProjection("DRAVOLIOTreeGrid.SelectRow")
            End If
            ' Returns True for any existing row, even when it was already selected and no event
            ' fires.
            SetSelection(row.Key, shouldRaiseEvent:=True)
            Return True
        End Function

        ''' <summary>Toggles a row expansion state when children exist.</summary>
        Public Function ToggleRow(rowKey As String) As Boolean
            Dim row = FindRow(rowKey)
            If row Is Nothing OrElse row.Children.Count = 0 Then Return False
            ' Leaf rows return False, which lets a click on a leaf's expander area fall through to
            ' selection in OnMouseUp.
            Return SetRowExpanded(row.Key, Not row.Expanded)
        End Function

        ''' <summary>Expands or collapses a row when children exist.</summary>
        Public Function SetRowExpanded(rowKey As String, expanded As Boolean) As Boolean
            Dim row = FindRow(rowKey)
            If row Is Nothing OrElse row.Children.Count = 0 Then Return False
            ' Already being in the requested state counts as success, with no events and no
            ' repaint.
            If row.Expanded = expanded Then Return True

            row.Expanded = expanded
            InvalidateTreeProjection("DRAVOLIOTreeGrid.SetRowExpanded")
            ' Collapsing a branch that holds the selection moves the selection to the first
            ' visible row here, and no SelectedRowChanged is raised for it.
            NormalizeViewState()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTreeGrid.SetRowExpanded")
            InvalidateVisual()
            RaiseRowExpandedChangedSafe()
            RaiseTreeGridChangedSafe()
            Return True
        End Function

        ''' <summary>Applies the control title during fluent composition.</summary>
        Public Function WithTitle(value As String) As DRAVOLIOTreeGrid
            Title = value
            Return Me
        End Function

        ''' <summary>Applies the layout size intent during fluent composition.</summary>
        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOTreeGrid
            ' SetSize comes from the base control. The method returns the grid so calls can be
            ' chained.
            SetSize(sizeIntent)
            Return Me
        End Function

    End Class
End Namespace
