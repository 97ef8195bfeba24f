' Chainable wrappers over the list view's properties and its item and column methods; each returns
' the same instance. They add no state of their own. AddRange and AddTextRange append to the list
' directly and bump the revision once per batch rather than once per item. The Friend event
' helpers adapt lambdas to the control's events.
Imports SkiaSharp

Namespace ZenleNor.Components

Partial Public NotInheritable Class DRAVOLIOListView

#Region " Lightweight Commands "

#Region " View Commands "

    Public Function WithViewMode(mode As DRAVOLIOListViewMode) As DRAVOLIOListView
        ViewMode = mode
        Return Me
    End Function

    Public Function WithDetailsView() As DRAVOLIOListView
        Return WithViewMode(DRAVOLIOListViewMode.Details)
    End Function

    Public Function WithListView() As DRAVOLIOListView
        Return WithViewMode(DRAVOLIOListViewMode.List)
    End Function

    Public Function WithTilesView() As DRAVOLIOListView
        Return WithViewMode(DRAVOLIOListViewMode.Tiles)
    End Function

    Public Function WithLargeIconsView() As DRAVOLIOListView
        Return WithViewMode(DRAVOLIOListViewMode.LargeIcon)
    End Function

#End Region

#Region " Chrome and Size Commands "

    Public Function WithChrome(mode As DRAVOLIOListViewChromeMode) As DRAVOLIOListView
        ChromeMode = mode
        Return Me
    End Function

    Public Function StandaloneChrome() As DRAVOLIOListView
        Return WithChrome(DRAVOLIOListViewChromeMode.Standalone)
    End Function

    Public Function EmbeddedChrome() As DRAVOLIOListView
        Return WithChrome(DRAVOLIOListViewChromeMode.Embedded)
    End Function

    Public Function TransparentChrome() As DRAVOLIOListView
        Return WithChrome(DRAVOLIOListViewChromeMode.Transparent)
    End Function

    Public Function WithHeaderHeight(valueDip As Single) As DRAVOLIOListView
        HeaderHeightDip = valueDip
        Return Me
    End Function

    Public Function WithIconSizeMode(mode As ZenleNor.Values.DRAVOLIOListTreeIconSizeMode) As DRAVOLIOListView
        IconSizeMode = mode
        Return Me
    End Function

    Public Function WithRowHeight(valueDip As Single) As DRAVOLIOListView
        RowHeightDip = valueDip
        Return Me
    End Function

    Public Function WithItemIconSize(valueDip As Single) As DRAVOLIOListView
        ItemIconSizeDip = valueDip
        Return Me
    End Function

    Public Function WithIconResolver(resolver As ZenleNor.Icons.IMASIconResolver, Optional ownsResolver As Boolean = False) As DRAVOLIOListView
        SetIconResolver(resolver, ownsResolver)
        Return Me
    End Function

#End Region

#Region " Column and Sort Commands "

    ''' <summary>
    ''' Replaces all columns. Passing Nothing leaves no columns, and AddColumn skips null entries.
    ''' </summary>
    Public Function WithColumns(columns As IEnumerable(Of DRAVOLIOListViewColumn)) As DRAVOLIOListView
        ClearColumns()

        If columns IsNot Nothing Then
            For Each column As DRAVOLIOListViewColumn In columns
                AddColumn(column)
            Next
        End If

        Return Me
    End Function

    Public Function AddColumnFluent(text As String, widthDip As Single) As DRAVOLIOListView
        AddColumn(text, widthDip)
        Return Me
    End Function

    Public Function AddColumnFluent(column As DRAVOLIOListViewColumn) As DRAVOLIOListView
        AddColumn(column)
        Return Me
    End Function

    Public Function ClearColumnsFluent() As DRAVOLIOListView
        ClearColumns()
        Return Me
    End Function

    Public Function WithSort(columnIndex As Integer, direction As DRAVOLIOListViewSortDirection) As DRAVOLIOListView
        SetSortState(columnIndex, direction)
        Return Me
    End Function

    Public Function WithoutSort() As DRAVOLIOListView
        ClearSortState()
        Return Me
    End Function

#End Region

#Region " Item Commands "

    Public Function WithItems(items As IEnumerable(Of DRAVOLIOListViewItem)) As DRAVOLIOListView
        SetItemsFrom(items)
        Return Me
    End Function

    ''' <summary>
    ''' Each string becomes an item through AddItem, so the revision is bumped once per item. A null
    ''' string still creates an item.
    ''' </summary>
    Public Function WithTextItems(items As IEnumerable(Of String)) As DRAVOLIOListView
        ClearItems()

        If items IsNot Nothing Then
            For Each item As String In items
                AddItem(item)
            Next
        End If

        Return Me
    End Function

    Public Function Add(text As String) As DRAVOLIOListView
        AddItem(text)
        Return Me
    End Function

    Public Function Add(item As DRAVOLIOListViewItem) As DRAVOLIOListView
        AddItem(item)
        Return Me
    End Function

    ''' <summary>
    ''' Unlike SetItemsFrom, existing items stay and the selection is neither cleared nor
    ''' normalized. Null entries are skipped, and nothing is marked or repainted when no item was
    ''' added.
    ''' </summary>
    Public Function AddRange(items As IEnumerable(Of DRAVOLIOListViewItem)) As DRAVOLIOListView
        If items Is Nothing Then
            Return Me
        End If

        Dim added As Boolean = False

        For Each item As DRAVOLIOListViewItem In items
            If item Is Nothing Then
                Continue For
            End If

            AttachItemToThis(item)
            _items.Add(item)
            added = True
        Next

        If added Then
            MarkItemCollectionChanged()
            InvalidateVisual()
        End If

        Return Me
    End Function

    ''' <summary>
    ''' Every string, including Nothing, becomes an item, so only an empty sequence leaves the list
    ''' unchanged.
    ''' </summary>
    Public Function AddTextRange(items As IEnumerable(Of String)) As DRAVOLIOListView
        If items Is Nothing Then
            Return Me
        End If

        Dim added As Boolean = False

        For Each itemText As String In items
            Dim item As New DRAVOLIOListViewItem(itemText)
            AttachItemToThis(item)
            _items.Add(item)
            added = True
        Next

        If added Then
            MarkItemCollectionChanged()
            InvalidateVisual()
        End If

        Return Me
    End Function

    ''' <summary>
    ''' Group headers are stored as ordinary entries in Items and take part in indexing, but
    ''' BeginInlineRename rejects them.
    ''' </summary>
    Public Function AddGroupHeader(text As String) As DRAVOLIOListView
        AddItem(DRAVOLIOListViewItem.CreateGroupHeader(text))
        Return Me
    End Function

    Public Function Clear() As DRAVOLIOListView
        ClearItems()
        Return Me
    End Function

    Public Function SelectIndex(index As Integer) As DRAVOLIOListView
        SelectedIndex = index
        Return Me
    End Function

    ''' <summary>
    ''' Picks the first selectable item. If there is none, FindNextSelectable returns -1 and that
    ''' value is passed to SelectedIndex.
    ''' </summary>
    Public Function SelectFirstItem() As DRAVOLIOListView
        If _items.Count > 0 Then
            SelectedIndex = FindNextSelectable(0)
        Else
            SelectedIndex = -1
        End If

        Return Me
    End Function

    Public Function ClearSelection() As DRAVOLIOListView
        SelectedIndex = -1
        Return Me
    End Function

#End Region

#Region " Event Commands "

    Friend Function OnSelectionChanged(handler As EventHandler) As DRAVOLIOListView
        If handler IsNot Nothing Then
            AddHandler SelectedIndexChanged, handler
        End If

        Return Me
    End Function

    ''' <summary>
    ''' The lambda reads SelectedIndex and SelectedItem when the event fires, not when it is
    ''' registered. No reference to the handler is returned, so it cannot be removed later.
    ''' </summary>
    Friend Function OnSelectionChanged(action As Action(Of DRAVOLIOListView, Integer, DRAVOLIOListViewItem)) As DRAVOLIOListView
        If action Is Nothing Then
            Return Me
        End If

        AddHandler SelectedIndexChanged,
            Sub(sender, e)
                action(Me, SelectedIndex, SelectedItem)
            End Sub

        Return Me
    End Function

    Friend Function OnItemActivated(handler As EventHandler) As DRAVOLIOListView
        If handler IsNot Nothing Then
            AddHandler ItemActivated, handler
        End If

        Return Me
    End Function

    Friend Function OnItemActivated(action As Action(Of DRAVOLIOListView, DRAVOLIOListViewItem)) As DRAVOLIOListView
        If action Is Nothing Then
            Return Me
        End If

        AddHandler ItemActivated,
            Sub(sender, e)
                ' SelectedItem is read at activation time, so it reflects the primary selection
                ' then, which may be Nothing.
                action(Me, SelectedItem)
            End Sub

        Return Me
    End Function

    Friend Function OnColumnHeaderClicked(handler As EventHandler(Of DRAVOLIOListViewColumnClickEventArgs)) As DRAVOLIOListView
        If handler IsNot Nothing Then
            AddHandler ColumnHeaderClicked, handler
        End If

        Return Me
    End Function

    Friend Function OnColumnHeaderClicked(action As Action(Of DRAVOLIOListView, Integer, DRAVOLIOListViewSortDirection)) As DRAVOLIOListView
        If action Is Nothing Then
            Return Me
        End If

        AddHandler ColumnHeaderClicked,
            Sub(sender, e)
                ' Event args that are Nothing are ignored.
                If e IsNot Nothing Then
                    action(Me, e.ColumnIndex, e.Direction)
                End If
            End Sub

        Return Me
    End Function

#End Region

#Region " Size Command "

    Public Function WithSize(sizeIntent As ZenleNor.Layout.DRAVOLIOSize) As DRAVOLIOListView
        SetSize(sizeIntent)
        Return Me
    End Function

#End Region

#End Region

End Class

End Namespace
