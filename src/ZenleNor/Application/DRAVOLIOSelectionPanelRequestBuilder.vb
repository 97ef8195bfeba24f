' Builds the panel-shell options for a check-box selection dialog and tracks the check state until
' the panel completes. Build creates one DRAVOLIOSelectionPanelState and captures it, together
' with the item list, in the ContentBuilder and Completed lambdas, so toolbar callbacks, check-box
' events and the final result all work on that single state object. When the host runs
' ContentBuilder, BuildContent resets the state, stacks an optional description and a count label
' above a scrollable grid of check boxes, and registers each box with the state. Toolbar commands
' and user clicks change boxes through the state, which keeps Single mode to at most one checked
' box and refreshes the count label. On completion, ToResult turns the checked boxes into keys and
' items, but only for the apply command.
Imports SkiaSharp
Imports ZenleNor.Controls
Imports ZenleNor.Components
Imports ZenleNor.Rendering
Imports ZenleNor.Host

Namespace ZenleNor.Application
    Friend NotInheritable Class DRAVOLIOSelectionPanelRequestBuilder
        ''' <summary>
        ''' Friend because ToResult compares against it. A command id equal to this, ignoring case,
        ''' is the only way to get a result that is not cancelled and that carries selected keys.
        ''' </summary>
        Friend Const ApplyCommandId As String = "apply"
        Private Const RecommendedCommandId As String = "recommended"
        Private Const SelectAllCommandId As String = "select-all"
        Private Const UnselectCommandId As String = "unselect"
        Private Const CancelCommandId As String = "cancel"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' completed may be Nothing; the null-conditional call then drops the result. A Nothing
        ''' options throws before any state is created.
        ''' </summary>
        Friend Shared Function Build(options As DRAVOLIOSelectionPanelOptions, completed As Action(Of DRAVOLIOSelectionPanelResult)) As DRAVOLIOApplicationPanelShellOptions
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))

            Dim items As IReadOnlyList(Of DRAVOLIOSelectionPanelItem) = options.CloneItems()
            ' One state per Build. If the host runs ContentBuilder more than once, BuildContent
            ' calls state.Reset first, so only the latest set of boxes is tracked and counted.
            Dim state As New DRAVOLIOSelectionPanelState(options.SelectionMode)
            Dim shellOptions = DRAVOLIOPanelShellDialogOptions.SelectionDialog(SafeText(options.Title, "Selection"))
            shellOptions.Subtitle = SafeText(options.Subtitle, String.Empty)
            shellOptions.ShowCloseButton = options.ShowCloseButton
            shellOptions.AllowHeaderDrag = options.AllowHeaderDrag
            shellOptions.SurfaceVisualStyleKey = "platform.dialog-frame"
            ' Uses the same storage normalizer that the material gateway exposes, so a key taken
            ' from that gateway's option list is stored the same way here.
            shellOptions.SurfaceMaterialKey = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(options.SurfaceMaterial)

            ' Completed always goes through state.ToResult, even when the shell reports a cancel,
            ' so the caller receives a result object with the cancelled flag set rather than no
            ' call at all.
            Dim panelOptions As New DRAVOLIOApplicationPanelShellOptions() With {
                .Name = SafeName(options.Name, "DRAVOLIOSelectionPanel"),
                .ShellOptions = shellOptions,
                .CloseOnEscape = options.CloseOnEscape,
                .CloseOnOutsidePointer = options.CloseOnOutsidePointer,
                .SwallowOutsidePointer = options.SwallowOutsidePointer,
                .UserState = options.UserState,
                .ContentBuilder = Sub(host, contentBounds) BuildContent(host, contentBounds, options, items, state),
                .Completed = Sub(result) completed?.Invoke(state.ToResult(result, options))
            }

            DRAVOLIOApplicationPanelShellLayoutPolicy.ApplySelectionPanelSizePreset(panelOptions, options.SizePreset)
            DRAVOLIOApplicationPanelShellLayoutPolicy.ConfigureSelectionPanelChrome(panelOptions)
            ' Toolbar and footer are configured after the size preset and chrome policy calls, so
            ' their button lists are written last.
            ConfigureToolbar(panelOptions, options, state)
            ConfigureFooter(panelOptions, options)

            Return panelOptions
        End Function

        Private Shared Sub ConfigureToolbar(panelOptions As DRAVOLIOApplicationPanelShellOptions, options As DRAVOLIOSelectionPanelOptions, state As DRAVOLIOSelectionPanelState)
            If panelOptions Is Nothing OrElse options Is Nothing OrElse state Is Nothing Then Return

            Dim shouldShowToolbar As Boolean =
                options.ShowRecommendedAction OrElse
                options.ShowSelectAllAction OrElse
                options.ShowUnselectAction

            DRAVOLIOApplicationPanelShellLayoutPolicy.ConfigureSelectionPanelToolbar(panelOptions, shouldShowToolbar)

            If Not shouldShowToolbar Then Return

            If options.ShowRecommendedAction Then
                ' The shell's result argument is ignored. The button only changes check states
                ' through the shared state, which then refreshes the count label itself.
                panelOptions.Toolbar.AddSecondary(SafeText(options.RecommendedActionText, "Recommended"), DRAVOLIOSelectionPanelRequestBuilder.RecommendedCommandId).Callback =
                    Sub(result) state.SelectRecommended()
            End If

            ' Select All is offered only in Multiple mode. State.SelectAll still handles Single
            ' mode by checking the first enabled, visible box.
            If options.ShowSelectAllAction AndAlso options.SelectionMode = DRAVOLIOSelectionPanelSelectionMode.Multiple Then
                panelOptions.Toolbar.AddSecondary(SafeText(options.SelectAllActionText, "Select All"), DRAVOLIOSelectionPanelRequestBuilder.SelectAllCommandId).Callback =
                    Sub(result) state.SelectAll()
            End If

            If options.ShowUnselectAction Then
                panelOptions.Toolbar.AddSecondary(SafeText(options.UnselectActionText, "Unselect"), DRAVOLIOSelectionPanelRequestBuilder.UnselectCommandId).Callback =
                    Sub(result) state.UnselectAll()
            End If
        End Sub

        Private Shared Sub ConfigureFooter(panelOptions As DRAVOLIOApplicationPanelShellOptions, options As DRAVOLIOSelectionPanelOptions)
            If panelOptions Is Nothing OrElse options Is Nothing Then Return

            DRAVOLIOApplicationPanelShellLayoutPolicy.ConfigureSelectionPanelFooter(panelOptions)
            ' The footer is cleared after the layout policy configures it, so it ends up holding
            ' only OK and, optionally, Cancel. OK is the default button and carries the apply id.
            panelOptions.Footer.Clear()

            panelOptions.Footer.AddPrimary(SafeText(options.PrimaryButtonText, "OK"), DRAVOLIOSelectionPanelRequestBuilder.ApplyCommandId).IsDefaultButton = True

            If options.ShowCancelAction Then
                ' The cancel id is not the apply id, so ToResult reports this command as
                ' cancelled, with empty key and item lists.
                panelOptions.Footer.AddSecondary(SafeText(options.CancelButtonText, "Cancel"), DRAVOLIOSelectionPanelRequestBuilder.CancelCommandId)
            End If
        End Sub

        Private Shared Sub BuildContent(host As DRAVOLIOPanelShellContentHost,
                                        contentBounds As SKRect,
                                        options As DRAVOLIOSelectionPanelOptions,
                                        items As IReadOnlyList(Of DRAVOLIOSelectionPanelItem),
                                        state As DRAVOLIOSelectionPanelState)
            If host Is Nothing OrElse options Is Nothing OrElse items Is Nothing OrElse state Is Nothing Then Return

            ' Both sizes are clamped to at least 1, so zero or negative bounds cannot produce
            ' inverted rectangles or a division by zero later on.
            Dim contentWidth As Single = Math.Max(1.0F, contentBounds.Width)
            Dim contentHeight As Single = Math.Max(1.0F, contentBounds.Height)
            Dim leftPad As Single = DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelContentLeftPad()
            ' headerY is a running cursor: the description plus its gap, then the count row plus
            ' the scroll gap. The scrollable area starts wherever the cursor ends.
            Dim headerY As Single = 0.0F

            Dim descriptionText = SafeText(options.DescriptionText, String.Empty)
            ' SafeText falls back to an empty string for whitespace-only text, so a blank
            ' description takes no space; the false flag is also passed to the height policy.
            Dim showDescription = descriptionText.Trim().Length > 0
            Dim descriptionHeight = DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelDescriptionHeight(contentWidth, showDescription)
            Dim countHeight = DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelCountRowHeight()
            Dim scrollTopGap = DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelScrollTopGap()

            If showDescription Then
                Dim description As New DRAVOLIOLabel(descriptionText) With {
                    .Name = "DRAVOLIOSelectionPanelDescription",
                    .LabelVariant = DRAVOLIOLabelVariant.Body,
                    .TextRole = DRAVOLIOLabelTextRole.Secondary,
                    .MultiLine = True,
                    .WordWrap = True,
                    .MaxLines = 2,
                    .VerticalAlignment = DRAVOLIOVerticalAlignment.Top
                }
                host.AddFixed(description, New SKRect(leftPad, headerY, contentWidth - leftPad, headerY + descriptionHeight))
                headerY += descriptionHeight + DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelDescriptionBottomGap()
            End If

            Dim countLabel As New DRAVOLIOLabel(String.Empty) With {
                .Name = "DRAVOLIOSelectionPanelSelectionCount",
                .LabelVariant = DRAVOLIOLabelVariant.Caption,
                .TextRole = DRAVOLIOLabelTextRole.Secondary,
                .VerticalAlignment = DRAVOLIOVerticalAlignment.Center
            }
            host.AddFixed(countLabel, New SKRect(leftPad, headerY, contentWidth - leftPad, headerY + countHeight))
            headerY += countHeight + scrollTopGap

            ' Must run before any box is added. It drops entries from an earlier build and binds
            ' the new count label, which stays empty until RefreshCount runs after the loop.
            state.Reset(countLabel, options.SelectionSummaryFormat)

            ' The bottom edge is kept at least 1 below headerY, so the scroll rectangle has
            ' positive height even when the header fills the whole content area.
            Dim scrollBounds As New SKRect(0, headerY, contentWidth, Math.Max(headerY + 1.0F, contentHeight))
            Dim scrollableViewport = host.SetScrollableArea(scrollBounds)
            Dim viewportWidth As Single = Math.Max(1.0F, scrollableViewport.Width)

            ' The column count uses items.Count, which includes hidden and Nothing items, not just
            ' the boxes that end up visible.
            Dim columnCount As Integer = ResolveColumnCount(options, items.Count)
            Dim columnGap = DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelColumnGap()
            Dim rowHeight = DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelRowHeight()
            Dim rowGap = DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelRowGap()
            Dim scrollRailbarWidth = DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelEstimatedScrollRailWidth()
            Dim contentLeftPad = DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelContentLeftPad()

            Dim checkAreaWidth As Single = Math.Max(1.0F, viewportWidth - scrollRailbarWidth)
            ' Example: viewport 400, rail 12, pad 16, gap 8, two columns gives (388 − 16 − 8) / 2
            ' = 182 per column. The minimum width wins when it is larger, so columns can then
            ' extend past the viewport.
            Dim columnWidth As Single = Math.Max(DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelMinimumColumnWidth(), (checkAreaWidth - contentLeftPad - columnGap * (columnCount - 1)) / columnCount)

            ' declaredIndex counts only visible, non-Nothing items. Hidden items therefore leave
            ' no hole in the grid, and box names use the visible index.
            Dim declaredIndex As Integer = 0
            For i As Integer = 0 To items.Count - 1
                Dim item = items(i)
                If item Is Nothing OrElse Not item.Visible Then Continue For

                ' Checked is set here, before state.Add attaches the handler, so initial check
                ' states do not fire Box_CheckedChanged and multiple initial checks survive until
                ' normalization.
                Dim checkBox As New DRAVOLIOCheckBox() With {
                    .Name = BuildItemCheckName(item.Key, declaredIndex),
                    .Text = SafeText(item.Text, "Selection item"),
                    .Checked = item.Selected,
                    .Visible = True,
                    .Enabled = item.Enabled
                }

                state.Add(checkBox, item)

                ' Items fill rows left to right. Example: with 2 columns, visible index 5 goes to
                ' column 1 of row 2, at y = 2 × (rowHeight + rowGap).
                Dim col As Integer = declaredIndex Mod columnCount
                Dim rowIndex As Integer = declaredIndex \ columnCount
                Dim x As Single = contentLeftPad + col * (columnWidth + columnGap)
                Dim y As Single = rowIndex * (rowHeight + rowGap)

                host.AddScrollable(checkBox, New SKRect(x, y, x + columnWidth, y + rowHeight))
                declaredIndex += 1
            Next

            ' Runs after every box is added, so normalization sees all initial checks. The count
            ' refresh comes last and reflects the normalized state.
            EnforceInitialSingleSelection(state, options.SelectionMode)
            state.RefreshCount()
        End Sub

        Private Shared Sub EnforceInitialSingleSelection(state As DRAVOLIOSelectionPanelState, selectionMode As DRAVOLIOSelectionPanelSelectionMode)
            If state Is Nothing Then Return
            If selectionMode <> DRAVOLIOSelectionPanelSelectionMode.Single Then Return

            ' Single mode must enforce radio semantics even when a test or caller
            ' accidentally initializes multiple entries as checked in the panel template.
            ' The policy is: keep the first checked item; if nothing is checked by option,
            ' leave the panel unselected until the user or a caller chooses one item.
            state.NormalizeSingleSelection()
        End Sub

        Private Shared Function ResolveColumnCount(options As DRAVOLIOSelectionPanelOptions, itemCount As Integer) As Integer
            Dim result As Integer
            If options Is Nothing Then
                result = 1
            Else
                ' List always gives one column. Grid and any other layout kind both switch to the
                ' policy column count only when the item count is above the threshold; at or below
                ' it they use one column.
                Select Case options.LayoutKind
                    Case DRAVOLIOSelectionPanelLayoutKind.List
                        result = 1
                    Case DRAVOLIOSelectionPanelLayoutKind.Grid
                        result = If(itemCount <= DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelGridThresholdItemCount(), 1, DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelGridColumnCount())
                    Case Else
                        result = If(itemCount <= DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelGridThresholdItemCount(), 1, DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelGridColumnCount())
                End Select
            End If
            Return result
        End Function

        ''' <summary>
        ''' Every non-letter, non-digit character becomes "_", so "a b" and "a-b" yield the same
        ''' name. A blank key at visible index 3 becomes "DRAVOLIOSelectionPanelItem_Item3".
        ''' </summary>
        Private Shared Function BuildItemCheckName(key As String, index As Integer) As String
            ' The key is trimmed before characters are replaced, so leading or trailing spaces do
            ' not turn into underscores.
            Dim raw = SafeText(key, String.Empty).Trim()
            If raw.Length = 0 Then raw = "Item" & index.ToString()
            Dim chars = raw.ToCharArray()
            For i As Integer = 0 To chars.Length - 1
                If Not Char.IsLetterOrDigit(chars(i)) Then chars(i) = "_"c
            Next
            Return "DRAVOLIOSelectionPanelItem_" & New String(chars)
        End Function

        Private Shared Function SafeName(value As String, fallback As String) As String
            Dim text = SafeText(value, String.Empty).Trim()
            Return If(text.Length = 0, fallback, text)
        End Function

        ''' <summary>
        ''' A non-blank value is returned untrimmed. Only Nothing or whitespace-only text falls
        ''' back, and a Nothing fallback becomes an empty string. SafeName adds trimming on top.
        ''' </summary>
        Private Shared Function SafeText(value As String, fallback As String) As String
            Dim text = If(value, String.Empty)
            Return If(text.Trim().Length = 0, If(fallback, String.Empty), text)
        End Function

    End Class

    ''' <summary>
    ''' Holds every registered box with its item and enforces the selection mode. The Friend methods
    ''' are its only entry points; each bulk method ends by refreshing the count label once.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSelectionPanelState
        Private NotInheritable Class Entry
            Friend Property Box As DRAVOLIOCheckBox
            Friend Property Item As DRAVOLIOSelectionPanelItem
        End Class

        Private ReadOnly _entries As New List(Of Entry)()
        ''' <summary>
        ''' Recommended boxes are recorded by box reference at Add time from item.Recommended. Later
        ''' changes to the item do not move a box in or out of this set.
        ''' </summary>
        Private ReadOnly _recommendedBoxes As New HashSet(Of DRAVOLIOCheckBox)()
        Private ReadOnly _selectionMode As DRAVOLIOSelectionPanelSelectionMode
        Private _countLabel As DRAVOLIOLabel
        Private _summaryFormat As String = String.Empty
        ''' <summary>
        ''' While True, Box_CheckedChanged ignores events. Bulk changes made by this class therefore
        ''' do not trigger single-mode exclusion box by box or refresh the count once per box.
        ''' </summary>
        Private _updating As Boolean

        Friend Sub New(selectionMode As DRAVOLIOSelectionPanelSelectionMode)
            _selectionMode = selectionMode
        End Sub

        ''' <summary>
        ''' Clears the entry list and recommended set so a rebuilt content does not count old boxes
        ''' alongside new ones. A Nothing format is stored as empty, which later selects the default
        ''' text.
        ''' </summary>
        Friend Sub Reset(countLabel As DRAVOLIOLabel, summaryFormat As String)
            _entries.Clear()
            _recommendedBoxes.Clear()
            _countLabel = countLabel
            _summaryFormat = If(summaryFormat, String.Empty)
            _updating = False
        End Sub

        Friend Sub Add(box As DRAVOLIOCheckBox, item As DRAVOLIOSelectionPanelItem)
            If box Is Nothing OrElse item Is Nothing Then Return
            ' The entry keeps the object returned by item.Clone(), and ToResult reads keys and
            ' items from that stored object.
            _entries.Add(New Entry() With {.Box = box, .Item = item.Clone()})
            If item.Recommended Then _recommendedBoxes.Add(box)
            AddHandler box.CheckedChanged, AddressOf Box_CheckedChanged
        End Sub

        Friend Sub SelectRecommended()
            BeginUpdate()
            Try
                ' Multiple mode sets every box to exactly its recommended flag, including disabled
                ' or hidden boxes, and unchecks everything else. Single mode checks only the first
                ' recommended box that is enabled and visible.
                If _selectionMode = DRAVOLIOSelectionPanelSelectionMode.Single Then
                    SelectFirstRecommendedForSingleMode()
                Else
                    For Each entry In _entries
                        If entry Is Nothing OrElse entry.Box Is Nothing Then Continue For
                        entry.Box.Checked = _recommendedBoxes.Contains(entry.Box)
                    Next
                End If
            Finally
                EndUpdate()
            End Try
            RefreshCount()
        End Sub

        Friend Sub SelectAll()
            BeginUpdate()
            Try
                If _selectionMode = DRAVOLIOSelectionPanelSelectionMode.Single Then
                    SelectFirstEnabledVisibleBox()
                Else
                    ' Only enabled, visible boxes are checked. Boxes already checked but disabled
                    ' stay as they are; nothing is unchecked here.
                    For Each entry In _entries
                        If entry Is Nothing OrElse entry.Box Is Nothing Then Continue For
                        If entry.Box.Enabled AndAlso entry.Box.Visible Then
                            entry.Box.Checked = True
                        End If
                    Next
                End If
            Finally
                EndUpdate()
            End Try
            RefreshCount()
        End Sub

        Friend Sub UnselectAll()
            BeginUpdate()
            Try
                ' Disabled boxes are unchecked too, unlike SelectAll, which skips them.
                For Each entry In _entries
                    If entry Is Nothing OrElse entry.Box Is Nothing Then Continue For
                    entry.Box.Checked = False
                Next
            Finally
                EndUpdate()
            End Try
            RefreshCount()
        End Sub

        Friend Sub NormalizeSingleSelection()
            If _selectionMode <> DRAVOLIOSelectionPanelSelectionMode.Single Then Return

            BeginUpdate()
            Try
                Dim firstChecked As Boolean = False
                ' Keeps the first checked box in entry order and unchecks the rest. Example: A
                ' unchecked, B checked, C checked leaves only B checked. With no checked box,
                ' nothing changes.
                For Each entry In _entries
                    If entry Is Nothing OrElse entry.Box Is Nothing Then Continue For
                    If entry.Box.Checked AndAlso Not firstChecked Then
                        firstChecked = True
                    ElseIf entry.Box.Checked Then
                        entry.Box.Checked = False
                    End If
                Next
            Finally
                EndUpdate()
            End Try
            RefreshCount()
        End Sub

        Private Sub SelectFirstRecommendedForSingleMode()
            Dim selected As Boolean = False
            ' Boxes before the chosen one are unchecked as well. If no recommended box is enabled
            ' and visible, every box ends unchecked.
            For Each entry In _entries
                If entry Is Nothing OrElse entry.Box Is Nothing Then Continue For
                If Not selected AndAlso _recommendedBoxes.Contains(entry.Box) AndAlso entry.Box.Enabled AndAlso entry.Box.Visible Then
                    entry.Box.Checked = True
                    selected = True
                Else
                    entry.Box.Checked = False
                End If
            Next
        End Sub

        Private Sub SelectFirstEnabledVisibleBox()
            Dim selected As Boolean = False
            For Each entry In _entries
                If entry Is Nothing OrElse entry.Box Is Nothing Then Continue For
                If Not selected AndAlso entry.Box.Enabled AndAlso entry.Box.Visible Then
                    entry.Box.Checked = True
                    selected = True
                Else
                    entry.Box.Checked = False
                End If
            Next
        End Sub

        Friend Sub RefreshCount()
            If _countLabel Is Nothing Then Return

            Dim selectedCount As Integer = 0
            Dim totalCount As Integer = 0
            ' Hidden boxes count in neither total, even when checked. Example: five boxes with one
            ' hidden and two visible checked gives a selected count of 2 and a total of 4.
            For Each entry In _entries
                If entry Is Nothing OrElse entry.Box Is Nothing Then Continue For
                If entry.Box.Visible Then
                    totalCount += 1
                    If entry.Box.Checked Then selectedCount += 1
                End If
            Next

            _countLabel.Text = BuildSummaryText(selectedCount, totalCount)
        End Sub

        Friend Function ToResult(panelResult As DRAVOLIOApplicationPanelResult, options As DRAVOLIOSelectionPanelOptions) As DRAVOLIOSelectionPanelResult
            Dim commandId As String = String.Empty
            Dim cancelled As Boolean = True
            Dim userState As Object = Nothing

            If options IsNot Nothing Then userState = options.UserState
            ' When a panel result exists, its UserState replaces the options value even if it is
            ' Nothing. With no panel result, the command stays empty and the result is cancelled.
            If panelResult IsNot Nothing Then
                commandId = If(panelResult.CommandId, String.Empty)
                cancelled = panelResult.Cancelled
                userState = panelResult.UserState
            End If

            Dim isApply As Boolean = String.Equals(commandId, DRAVOLIOSelectionPanelRequestBuilder.ApplyCommandId, StringComparison.OrdinalIgnoreCase)
            ' Any command other than apply is forced to cancelled. An apply result that the shell
            ' already marked cancelled stays cancelled, yet its keys are still collected below.
            If Not isApply Then cancelled = True

            Dim selectedKeys As New List(Of String)()
            Dim selectedItems As New List(Of DRAVOLIOSelectionPanelItem)()

            If isApply Then
                For Each entry In _entries
                    If entry Is Nothing OrElse entry.Box Is Nothing OrElse entry.Item Is Nothing Then Continue For

                    If entry.Box.Checked Then
                        Dim raw = If(entry.Item.Key, String.Empty).Trim()
                        ' A checked item with a blank key is left out of both lists, so the keys
                        ' and items always line up one to one, in entry order.
                        If raw.Length = 0 Then Continue For
                        selectedKeys.Add(raw)
                        Dim selectedClone = entry.Item.Clone()
                        ' The returned clone is marked Selected, so each returned item reflects
                        ' the final check state rather than its initial Selected value.
                        selectedClone.Selected = True
                        selectedItems.Add(selectedClone)
                    End If
                Next
            End If

            Return New DRAVOLIOSelectionPanelResult(commandId, cancelled, selectedKeys, selectedItems, userState)
        End Function

        Private Sub Box_CheckedChanged(sender As Object, e As EventArgs)
            If _updating Then Return

            Dim changedBox = TryCast(sender, DRAVOLIOCheckBox)

            ' Only a box becoming checked in Single mode clears the others. Unchecking the only
            ' checked box leaves none selected, which Single mode allows.
            If _selectionMode = DRAVOLIOSelectionPanelSelectionMode.Single _
               AndAlso changedBox IsNot Nothing _
               AndAlso changedBox.Checked Then
                BeginUpdate()
                Try
                    For Each entry In _entries
                        If entry Is Nothing OrElse entry.Box Is Nothing Then Continue For
                        ' Comparison is by reference, so the clicked box keeps its check. The
                        ' other boxes are cleared under _updating, so their own change events
                        ' return early instead of recursing.
                        If Not Object.ReferenceEquals(entry.Box, changedBox) Then
                            entry.Box.Checked = False
                        End If
                    Next
                Finally
                    EndUpdate()
                End Try
            End If

            RefreshCount()
        End Sub

        Private Function BuildSummaryText(selectedCount As Integer, totalCount As Integer) As String
            Dim format As String = If(_summaryFormat, String.Empty)
            ' Placeholder {0} receives the selected count and {1} the total. A blank format uses
            ' the default text, and a malformed format is logged and replaced by the same default
            ' wording.
            If format.Trim().Length = 0 Then format = "{0} of {1} items selected"
            Try
                Return String.Format(format, selectedCount, totalCount)
            Catch ex As FormatException
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                Return selectedCount.ToString() & " of " & totalCount.ToString() & " items selected"
            End Try
        End Function

        Private Sub BeginUpdate()
            _updating = True
        End Sub

        Private Sub EndUpdate()
            _updating = False
        End Sub

    End Class
End Namespace
