' Connects the browser to its embedded list view. It configures the columns and event hooks, turns
' each render pass into a DIP layout of the list, and converts _items into list rows. Events from
' the list come back through these handlers, which map each row's Tag to its FileSystemEntry and
' re-raise them as the browser's own events. Render draws nothing itself; it only lays out the
' list, and focus is passed on to the list.
Imports ZenleNor.FileSystem
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports ZenleNor.Layout
Imports SkiaSharp

Namespace ZenleNor.Components
    Partial Friend NotInheritable Class DRAVOLIOFileBrowser

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Keyboard focus received by the browser is passed on to the list, which handles the keys.
        ''' </summary>
        Protected Overrides Sub OnGotKeyboardFocus()
            MyBase.OnGotKeyboardFocus()
            If _list IsNot Nothing Then
                RequestFocus(_list)
            End If
        End Sub

        ''' <summary>
        ''' Rendering only positions the list. Degenerate bounds are skipped, and when the layout
        ''' content bounds are empty the full pixel bounds are used instead.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SkiaSharp.SKCanvas, ctx As JalriRexContext, pixelBounds As SkiaSharp.SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
            If pixelBounds.Width <= 0.5F OrElse pixelBounds.Height <= 0.5F Then Exit Sub

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            Dim contentBounds = GetLayoutContentBoundsPxInternal(dpi)
            If contentBounds.Width <= 0.5F OrElse contentBounds.Height <= 0.5F Then
                contentBounds = pixelBounds
            End If
            ApplyListLayout(contentBounds, dpi)
        End Sub

        Protected Overrides Function HitTest(ctx As JalriRexContext, ptPx As SkiaSharp.SKPoint) As Boolean
            If ctx Is Nothing Then Return False
            Return GetPixelHitBounds(ctx).Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' A bounds change only requests a repaint, and the list is laid out again on the next
        ''' Render.
        ''' </summary>
        Protected Overrides Sub OnBoundsChanged()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' This must run once per list, because each AddHandler adds another subscription. Dispose
        ''' removes these same handlers.
        ''' </summary>
        Private Sub ConfigureList()
            _list.ClearColumns()

            Dim nameColumn = _list.AddColumn("Name", Values.FileBrowserTokens.PickerNameColumnWidth)
            nameColumn.MinWidthDip = Values.FileBrowserTokens.PickerNameColumnMinWidth
            ' Only the name column is given a fill weight, so it is the column set to take spare
            ' width.
            nameColumn.FillWeight = 1.0F
            nameColumn.TextAlign = DRAVOLIOListViewColumnTextAlign.Left

            Dim sizeColumn = _list.AddColumn("Size", Values.FileBrowserTokens.PickerSizeColumnWidth)
            sizeColumn.MinWidthDip = Values.FileBrowserTokens.PickerSizeColumnMinWidth
            sizeColumn.TextAlign = DRAVOLIOListViewColumnTextAlign.Right

            Dim typeColumn = _list.AddColumn("Type", Values.FileBrowserTokens.PickerTypeColumnWidth)
            typeColumn.MinWidthDip = Values.FileBrowserTokens.PickerTypeColumnMinWidth
            typeColumn.TextAlign = DRAVOLIOListViewColumnTextAlign.Left

            _list.SetIconResolver(Icons.DRAVOLIOIconResolverFactory.CreateDefault(), True)

            AddHandler _list.SelectedIndexChanged, AddressOf OnListSelectionChanged
            AddHandler _list.ItemActivated, AddressOf OnListItemActivated
            AddHandler _list.ItemContextMenuRequested, AddressOf OnListItemContextMenuRequested
            AddHandler _list.EmptySpaceContextMenuRequested, AddressOf OnListEmptySpaceContextMenuRequested
            AddHandler _list.InlineRenameCommitted, AddressOf OnListInlineRenameCommitted
        End Sub

        ''' <summary>
        ''' Converts pixels to DIPs by dividing by the scale. At a scale of 1.5, a 300 by 150 pixel
        ''' rect at the origin becomes 200 by 100.
        ''' </summary>
        Private Sub ApplyListLayout(pixelBounds As SKRect, dpi As Single)
            If _list Is Nothing Then Exit Sub
            Dim safeDpi = PixelSnap.SafeDpi(dpi)
            Dim dipBounds As New SKRect(
            pixelBounds.Left / safeDpi,
            pixelBounds.Top / safeDpi,
            pixelBounds.Right / safeDpi,
            pixelBounds.Bottom / safeDpi)
            _list.SetLocalLayoutBoundsInternal(dipBounds)
        End Sub

        ''' <summary>
        ''' Rebuilds every row from _items under the sync guard, so list selection events raised
        ''' while clearing and adding are ignored. During a load it adds only a header row and
        ''' returns, and the Finally still clears the guard.
        ''' </summary>
        Private Sub PopulateListFromItems()
            If _list Is Nothing Then Exit Sub

            _syncingListSelection = True
            Try
                _list.ClearItems()
                If _isLoadingItems Then
                    _list.AddItem(DRAVOLIOListViewItem.CreateGroupHeader("Loading folder..."))
                    Exit Sub
                End If

                For Each entry In _items
                    If entry Is Nothing Then Continue For
                    ' The entry itself is stored in Tag. Every list handler and
                    ' BeginInlineRenameEntry map rows back to entries through it.
                    Dim item As New DRAVOLIOListViewItem(If(entry.Name, String.Empty)) With {
                        .Tag = entry,
                    .IsFolder = entry.IsFolderLike,
                    .Enabled = True
                    }
                    ' The sub-items are Size and Type in column order, and non-file entries leave
                    ' Size blank.
                    item.SetSubItems(New String() {
                    If(entry.IsFile, FormatFileSize(entry.SizeBytes), String.Empty),
                    ResolveTypeText(entry)
                })
                    _list.AddItem(item)
                Next

                ' The primary index is reapplied because clearing the rows drops the list's
                ' selection.
                SyncListSelectionFromSelectionStateCore()
            Finally
                _syncingListSelection = False
            End Try
        End Sub

        ''' <summary>
        ''' Changes the browser makes itself are ignored, so only user changes rebuild the
        ''' selection.
        ''' </summary>
        Private Sub OnListSelectionChanged(sender As Object, e As EventArgs)
            If _syncingListSelection Then Exit Sub
            RebuildSelectionFromList()
        End Sub

        ''' <summary>
        ''' Activation selects the entry when the policy allows it, then raises ItemActivated either
        ''' way. An entry the policy refuses is still reported as activated.
        ''' </summary>
        Private Sub OnListItemActivated(sender As Object, e As EventArgs)
            If _list Is Nothing Then Exit Sub
            Dim listItem = _list.SelectedItem
            If listItem Is Nothing Then Exit Sub

            Dim entry = TryCast(listItem.Tag, FileSystemEntry)
            If entry Is Nothing Then Exit Sub

            Dim index = _items.IndexOf(entry)
            ' Only SelectOnly moves the primary index, so it follows the selection and a change is
            ' reported. An entry the policy refuses leaves the selection as it was.
            If CanSelect(entry) AndAlso index >= 0 Then
                SelectOnly(index)
            End If

            InvokeItem(entry)
        End Sub

        Private Sub OnListItemContextMenuRequested(sender As Object, e As DRAVOLIOListViewItemContextMenuRequestedEventArgs)
            If e Is Nothing OrElse e.Item Is Nothing Then Exit Sub

            Dim entry = TryCast(e.Item.Tag, FileSystemEntry)
            If entry Is Nothing Then Exit Sub

            RaiseEvent ItemContextMenuRequested(Me, New DRAVOLIOFilePickerItemContextMenuRequestedEventArgs(entry, e.AnchorRectPx, e.PointPx))
        End Sub

        Private Sub OnListEmptySpaceContextMenuRequested(sender As Object, e As DRAVOLIOListViewEmptySpaceContextMenuRequestedEventArgs)
            If e Is Nothing Then Exit Sub
            RaiseEvent EmptySpaceContextMenuRequested(Me, New DRAVOLIOFilePickerEmptySpaceContextMenuRequestedEventArgs(e.AnchorRectPx, e.PointPx))
        End Sub

        ''' <summary>
        ''' Lets subscribers veto a rename. A cancelled browser event becomes a list-side cancel,
        ''' with a default message when none was given. If no subscriber cancels, the list keeps the
        ''' new text.
        ''' </summary>
        Private Sub OnListInlineRenameCommitted(sender As Object, e As DRAVOLIOListViewInlineRenameCommittedEventArgs)
            If e Is Nothing OrElse e.Item Is Nothing Then Exit Sub

            Dim entry = TryCast(e.Item.Tag, FileSystemEntry)
            ' The row no longer has its entry, so the edit is refused.
            If entry Is Nothing Then
                e.Cancel = True
                e.ErrorMessage = "The selected item is no longer available."
                Exit Sub
            End If

            Dim renameArgs As New DRAVOLIOFilePickerInlineRenameCommittedEventArgs(entry, e.OriginalText, e.NewText)
            RaiseEvent InlineRenameCommitted(Me, renameArgs)

            If renameArgs.Cancel Then
                e.Cancel = True
                e.ErrorMessage = If(String.IsNullOrWhiteSpace(renameArgs.ErrorMessage), "Rename failed.", renameArgs.ErrorMessage)
            End If
        End Sub

        Private Sub InvokeItem(item As FileSystemEntry)
            If item Is Nothing Then Exit Sub
            RaiseEvent ItemActivated(Me, New FileSystemEntryEventArgs(item))
        End Sub

        ''' <summary>
        ''' Invalidation failures are swallowed, so callers in event and load paths carry on.
        ''' </summary>
        Private Sub SafeInvalidate()
            Try : InvalidateVisual() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(SafeInvalidate), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Browser\DRAVOLIOFileBrowser.Helpers.vb", 33) : End Try
        End Sub

    End Class
End Namespace
