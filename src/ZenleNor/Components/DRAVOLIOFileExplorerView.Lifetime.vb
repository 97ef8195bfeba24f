' Tears down the explorer view: it marks the instance as disposed, detaches every event handler
' the constructor attached to the coordinator, tree, list and command bar, disposes those child
' parts, and then hands off to the base class. Each cleanup step runs inside its own Try, so a
' failing step is passed to the exception silencer and the remaining steps still run. All handlers
' come off before any child is disposed, so a child that raises an event while it is torn down
' cannot call back into this view.
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Components

    Partial Public NotInheritable Class DRAVOLIOFileExplorerView

        ' Explicitly disconnect controls and handlers.
        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The flag is set first and on both paths, so a folder-load completion or a posted
            ' file activation that arrives during or after teardown returns early instead of
            ' raising events from a disposed view.
            _isDisposed = True
            ' Handler lists and child controls are touched only when called from Dispose(); on the
            ' finalizer path those managed objects may already have been finalized.
            If disposing Then
                ' The coordinator's completion handler is detached before the coordinator itself
                ' is disposed, so an async load that finishes while the coordinator shuts down
                ' cannot reach OnCoordinatorFolderAsyncLoadCompleted.
                Try : RemoveHandler _coordinator.FolderAsyncLoadCompleted, AddressOf OnCoordinatorFolderAsyncLoadCompleted : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
                Try : _coordinator.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
                ' This list mirrors the AddHandler block in the constructor; a subscription added
                ' there without a matching removal here leaves that child holding a reference to
                ' this view.
                Try : RemoveHandler _tree.NodeActivated, AddressOf OnTreeNodeActivated : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
                Try : RemoveHandler _tree.SelectedNodeChanged, AddressOf OnTreeSelectionChanged : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
                Try : RemoveHandler _list.ItemActivated, AddressOf OnListItemActivated : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
                Try : RemoveHandler _list.SelectedIndexChanged, AddressOf OnListSelectionChanged : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
                Try : RemoveHandler _list.ColumnHeaderClicked, AddressOf OnListColumnHeaderClicked : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
                Try : RemoveHandler _list.ItemContextMenuRequested, AddressOf OnListItemContextMenuRequested : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
                Try : RemoveHandler _list.EmptySpaceContextMenuRequested, AddressOf OnListEmptySpaceContextMenuRequested : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
                Try : RemoveHandler _list.InlineRenameCommitted, AddressOf OnListInlineRenameCommitted : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
                Try : RemoveHandler _commandBar.BackRequested, AddressOf OnBackClick : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
                Try : RemoveHandler _commandBar.ForwardRequested, AddressOf OnForwardClick : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
                Try : RemoveHandler _commandBar.UpRequested, AddressOf OnUpClick : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
                Try : RemoveHandler _commandBar.RefreshRequested, AddressOf OnRefreshClick : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
                Try : RemoveHandler _commandBar.SearchTextChanged, AddressOf OnCommandBarSearchTextChanged : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
                Try : RemoveHandler _commandBar.ViewRequested, AddressOf OnViewRequested : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
                Try : RemoveHandler _commandBar.GotFocus, AddressOf OnCommandBarGotFocus : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
                Try : RemoveHandler _tree.GotFocus, AddressOf OnTreeGotFocus : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
                Try : RemoveHandler _list.GotFocus, AddressOf OnListGotFocus : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try

                ' The four parts disposed here are the children registered with RegisterChild in
                ' the constructor, and they are disposed only after all their handlers are gone.
                Try : _splitterControl.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
                Try : _tree.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
                Try : _list.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
                Try : _commandBar.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
            End If

            ' Runs on both the dispose and finalizer paths, after the child cleanup, so the base
            ' class releases its own resources last.
            MyBase.Dispose(disposing)
        End Sub

    End Class
End Namespace
