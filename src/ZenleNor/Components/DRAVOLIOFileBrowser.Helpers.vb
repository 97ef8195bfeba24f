' Supplies stateless helpers that turn raw file-system entries into what the browser shows.
' ApplyFilter narrows a folder listing by a semicolon-separated pattern string, and
' ResolveTypeText and FormatFileSize produce the Type and Size column texts. ApplyFilter runs on
' the background load task, so it reads no instance state. The same part stores the runtime
' services used to post work to the UI thread. It also tears the control down in Dispose, where
' the disposed flag and load cancellation come before the list child is unhooked and released.
Imports ZenleNor.Controls
Imports ZenleNor.FileSystem
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Components
    Partial Friend NotInheritable Class DRAVOLIOFileBrowser

        ''' <summary>
        ''' Folder-like entries always pass so the user can still navigate, and only file entries
        ''' are tested against the patterns. A file is kept when any one pattern matches it.
        ''' </summary>
        Private Shared Function ApplyFilter(entries As List(Of FileSystemEntry), filterText As String) As List(Of FileSystemEntry)
            ' A null input yields a fresh empty list, which lets the caller sort the result
            ' without a null check.
            If entries Is Nothing Then Return New List(Of FileSystemEntry)()

            Dim normalized = NormalizeFilter(filterText)
            ' A blank or match-all filter returns the input list instance itself rather than a
            ' copy.
            If String.IsNullOrWhiteSpace(normalized) OrElse String.Equals(normalized, "*.*", StringComparison.Ordinal) OrElse String.Equals(normalized, "*", StringComparison.Ordinal) Then
                Return entries
            End If

            ' For example, "*.txt; *.md" splits into "*.txt" and " *.md". Each piece is trimmed
            ' below, so spaces around the separators are harmless.
            Dim patterns = normalized.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            ' A filter made only of separators, such as ";;", leaves no patterns and keeps every
            ' entry.
            If patterns.Length = 0 Then Return entries

            Dim filtered As New List(Of FileSystemEntry)()
            For Each item In entries
                ' Null entries are dropped from the result.
                If item Is Nothing Then Continue For
                If item.IsFolderLike Then
                    filtered.Add(item)
                    Continue For
                End If

                Dim fileMatches = False
                For Each pattern In patterns
                    Dim normalizedPattern = If(pattern, String.Empty).Trim()
                    If String.IsNullOrWhiteSpace(normalizedPattern) Then Continue For

                    ' A match-all piece inside a list, as in "*.txt;*", lets every file through.
                    If String.Equals(normalizedPattern, "*.*", StringComparison.Ordinal) OrElse
                   String.Equals(normalizedPattern, "*", StringComparison.Ordinal) Then
                        fileMatches = True
                        Exit For
                    End If

                    ' Only the leading "*." form is treated as a wildcard. Any other text is
                    ' compared with the whole file name, so "*txt" or "a*.txt" match only a file
                    ' named exactly that.
                    If normalizedPattern.StartsWith("*.", StringComparison.Ordinal) Then
                        ' The dot is kept, so "*.TXT" gives ".TXT", which is compared with the
                        ' entry's Extension ignoring case.
                        Dim extension = normalizedPattern.Substring(1)
                        If Not String.Equals(item.Extension, extension, StringComparison.OrdinalIgnoreCase) Then
                            Continue For
                        End If

                        fileMatches = True
                        Exit For
                    End If

                    If String.Equals(item.Name, normalizedPattern, StringComparison.OrdinalIgnoreCase) Then
                        fileMatches = True
                        Exit For
                    End If
                Next

                If fileMatches Then filtered.Add(item)
            Next

            Return filtered
        End Function

        ''' <summary>
        ''' Drives, folders and special entries get a fixed label. A file gets its extension without
        ''' the leading dot, upper-cased, plus " File", so ".pdf" becomes "PDF File". Unknown kinds
        ''' give an empty string.
        ''' </summary>
        Private Shared Function ResolveTypeText(entry As FileSystemEntry) As String
            If entry Is Nothing Then Return String.Empty

            Select Case entry.EntryType
                Case FileSystemEntryType.Drive
                    Return "Drive"
                Case FileSystemEntryType.Folder
                    Return "Folder"
                Case FileSystemEntryType.Special
                    Return "Special"
                Case FileSystemEntryType.FileItem
                    If Not String.IsNullOrWhiteSpace(entry.Extension) Then
                        Return entry.Extension.TrimStart(New Char() {"."c}).ToUpperInvariant() & " File"
                    End If
                    Return "File"
                Case Else
                    Return String.Empty
            End Select
        End Function

        ''' <summary>
        ''' Picks the largest unit whose bound the size has reached and prints at most one decimal
        ''' with the current culture's separator. For example, 1023 gives "1023 B", 1536 gives "1.5
        ''' KB" and 1048576 gives "1 MB". A negative size gives an empty string.
        ''' </summary>
        Private Shared Function FormatFileSize(sizeBytes As Long) As String
            If sizeBytes < 0 Then Return String.Empty
            If sizeBytes < 1024 Then Return sizeBytes.ToString() & " B"
            If sizeBytes < 1024 * 1024 Then Return (sizeBytes / 1024.0).ToString("0.#") & " KB"
            If sizeBytes < 1024L * 1024L * 1024L Then Return (sizeBytes / 1048576.0).ToString("0.#") & " MB"
            Return (sizeBytes / 1073741824.0).ToString("0.#") & " GB"
        End Function

        ''' <summary>
        ''' Stores the services that PostToUi tries first when a background load finishes. Until
        ''' this is called, posting falls back to the captured synchronization context.
        ''' </summary>
        Friend Sub BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices) Implements IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
            _runtimeServices = services
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' This is set before anything else, so a load completion already queued for the UI
            ' thread sees it and returns without touching the disposed list.
            _disposedLocal = True
            ' Cancels the running load and bumps the generation, which also makes any queued
            ' completion stale.
            CancelPendingItemLoad()
            If disposing Then
                ' Each unhook sits in its own Try, so one failure does not stop the rest of the
                ' cleanup. These are the same handlers that ConfigureList attached.
                Try : RemoveHandler _list.SelectedIndexChanged, AddressOf OnListSelectionChanged : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Browser\DRAVOLIOFileBrowser.Lifetime.vb", 45) : End Try
                Try : RemoveHandler _list.ItemActivated, AddressOf OnListItemActivated : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Browser\DRAVOLIOFileBrowser.Lifetime.vb", 51) : End Try
                Try : RemoveHandler _list.ItemContextMenuRequested, AddressOf OnListItemContextMenuRequested : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Browser\DRAVOLIOFileBrowser.Lifetime.vb", 57) : End Try
                Try : RemoveHandler _list.EmptySpaceContextMenuRequested, AddressOf OnListEmptySpaceContextMenuRequested : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Browser\DRAVOLIOFileBrowser.Lifetime.vb", 63) : End Try
                Try : RemoveHandler _list.InlineRenameCommitted, AddressOf OnListInlineRenameCommitted : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Browser\DRAVOLIOFileBrowser.Lifetime.vb", 69) : End Try
                ' The list is unregistered as a child before it is disposed.
                Try : UnregisterChild(_list) : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Browser\DRAVOLIOFileBrowser.Lifetime.vb", 75) : End Try
                Try : _list.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Browser\DRAVOLIOFileBrowser.Lifetime.vb", 81) : End Try
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
