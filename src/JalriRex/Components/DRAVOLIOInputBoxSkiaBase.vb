' Implements a Skia-drawn text box base class that turns pointer, keyboard and IME input into
' edits on a shared text controller, then repaints from a cached layout snapshot. Keys, text and
' composition commands go through the input pipeline with a context of delegates back into this
' class. Each result is mapped to a fixed refresh order: invalidate the layout, keep the caret in
' view, restart the caret blink, redraw and, for edits, raise TextChanged. Render paints the
' shadow, surface, validation bar, subclass icon hooks and then the text, using one of four
' renderers. Multiline mode keeps its own vertical pixel offset, which the wheel, caret tracking
' and range clamping all update.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports SkiaSharp
Imports JalriRex
Imports JalriRex.Architecture
Imports JalriRex.Rendering
Imports JalriRex.Theming
Imports JalriRex.TextRendering
Imports JalriRex.General
Imports JalriRex.Layout
Imports JalriRex.TextInput
Imports JalriRex.Values.Typography
Imports JalriRex.Controls

Namespace JalriRex.Components

    ''' <summary>
    ''' Must be subclassed. Derived types change the layout and behaviour only through the
    ''' overridable hooks near the end: icon slot, right accessory width, drawing callbacks,
    ''' read-only override, text filter and validation state.
    ''' </summary>
    Public MustInherit Class DRAVOLIOInputBoxSkiaBase
        Inherits ControlsBase
        Implements IMASTextInputControl
        Implements IMASDefaultFocusProvider
        Implements JalriRex.Composition.IMASLayoutParticipant
        ' Unified text-input state machine.
        Private ReadOnly _inputPipeline As New DRAVOLIOTextInputPipeline()
        ''' <summary>
        ''' Owns the editable state: text, caret, selection, limits and horizontal scroll. The
        ''' `_state` property always reads from it. Its Boolean results mean "something changed",
        ''' and every caller here uses that to decide whether to relayout or only redraw.
        ''' </summary>
        Private ReadOnly _controller As New DRAVOLIOTextInputController()
        ''' <summary>
        ''' Shared geometry service for hit-testing, caret X positions, inline layouts and paragraph
        ''' layouts. Every call receives the same content rect and paint that rendering uses, so a
        ''' click lands on the character that is drawn there.
        ''' </summary>
        Private ReadOnly _layoutEngine As New DRAVOLIOTextInputLayoutEngine()
        ''' <summary>
        ''' One of four renderers. DrawTextLayer picks one from two things: whether a multiline
        ''' paragraph layout exists, and whether syntax highlighting is on and has a highlighter.
        ''' </summary>
        Private ReadOnly _textRenderer As New DRAVOLIOTextInputRenderer()
        Private ReadOnly _multilineRenderer As New DRAVOLIOTextMultilineRenderer()
        Private ReadOnly _styledRenderer As New DRAVOLIOTextInputStyledRenderer()
        Private ReadOnly _multilineStyledRenderer As New DRAVOLIOTextMultilineStyledRenderer()
        ''' <summary>
        ''' Computes the multiline vertical scroll offset that keeps the caret visible, or that
        ''' keeps the offset within the content's range. This class only stores the result when it
        ''' moves by more than 0.01 px.
        ''' </summary>
        Private ReadOnly _multilineViewport As New DRAVOLIOTextMultilineViewport()
        ''' <summary>
        ''' Starts as the WinForms clipboard service. The constructor and the ClipboardService
        ''' setter both pass the current instance to the controller so the two never disagree.
        ''' </summary>
        Private _clipboard As JalriRex.Services.IMASClipboardService = New JalriRex.Services.DRAVOLIOWinFormsClipboardService()
        ''' <summary>
        ''' Builds the base snapshot that all four renderers draw from. GetOrBuildTextSnapshot then
        ''' adds the multiline paragraph layout and version stamps to it.
        ''' </summary>
        Private ReadOnly _snapshotBuilder As New DRAVOLIOTextInputLayoutSnapshotBuilder()

        ' Control-specific state.
        Private _placeholder As String = "Search icons..."
        ''' <summary>
        ''' Stored even while the control is disabled. EffectiveValidationState masks it to None
        ''' when disabled, so the indicator comes back once the control is enabled again.
        ''' </summary>
        Private _validationState As DRAVOLIOTextValidationState = DRAVOLIOTextValidationState.None
        Private _validationMessage As String = String.Empty
        Private _showValidationIndicator As Boolean = True
        ''' <summary>
        ''' Pointer flags. `_hover` follows hit-testing, `_pressed` drives the pressed surface look,
        ''' and `_dragSelecting` marks an active mouse selection. Mouse leave does not clear
        ''' `_pressed` while `_dragSelecting` is set. Mouse up, cancel and focus loss clear all
        ''' three.
        ''' </summary>
        Private _hover As Boolean
        Private _pressed As Boolean
        Private _dragSelecting As Boolean

        ''' <summary>
        ''' Both painters are disposed in Dispose, each inside its own try block.
        ''' </summary>
        Private ReadOnly _prims As New SurfacePrimitivesPainter()
        Private ReadOnly _shadow As New SurfaceShadowPainter()

        ''' <summary>
        ''' Blink engine. Input handlers call Reset so the caret shows at once after any action,
        ''' Render calls Update every frame to advance the blink, and focus loss calls Hide.
        ''' </summary>
        Private ReadOnly _caret As New DRAVOLIOTextCaretEngine()

        ''' <summary>
        ''' Cached render snapshot. It is rebuilt when the dirty flag is set, when either version
        ''' counter moves, when the paint signature changes, or when the rect, scroll, caret or
        ''' selection differ from what was cached.
        ''' </summary>
        Private _textLayoutSnapshot As DRAVOLIOTextInputLayoutSnapshot
        Private _textLayoutDirty As Boolean = True
        ''' <summary>
        ''' Bumped by InvalidateTextLayout for caret, scroll and mode changes. `_textThemeVersion`
        ''' is bumped by InvalidateTextTheme for font changes. Both also set the dirty flag.
        ''' </summary>
        Private _textLayoutVersion As Integer
        Private _textThemeVersion As Integer
        Private _multiline As Boolean
        Private _multilineWordWrap As Boolean = True
        ''' <summary>
        ''' Vertical scroll in device pixels, used only in multiline mode. The wheel keeps it at 0
        ''' or more, and the viewport pulls it back into range during render. Switching Multiline
        ''' resets it to 0.
        ''' </summary>
        Private _multilineVerticalScrollOffsetPx As Single
        ''' <summary>
        ''' The property setter and EnsureFontProfile replace Nothing with a default profile, so the
        ''' font setters can dereference it directly.
        ''' </summary>
        Private _fontProfile As DRAVOLIOTextInputFontProfile = DRAVOLIOTextInputFontProfile.CreateDefault()
        ''' <summary>
        ''' A value of 0 means "use the typography style's own size". A positive value overrides the
        ''' paint size in CreateTextPaint.
        ''' </summary>
        Private _textFontSizeDip As Single
        Private _textCrispRendering As Boolean = True
        Private _syntaxHighlighter As IMASTextSyntaxHighlighter
        Private _syntaxHighlightingEnabled As Boolean
        Private _lastClickTick As Integer
        ''' <summary>
        ''' Set to -1 until the first click. IsDoubleClick needs a non-negative value, so the very
        ''' first click can never count as a double-click.
        ''' </summary>
        Private _lastClickIndex As Integer = -1
        Private _lastClickPt As SKPoint

        Protected Overrides Sub OnMouseMove(ctx As ThemeContext, ptPx As SKPoint)
            Dim b = HitTestPx(ctx, ptPx)

            ' Repaints only when hover actually flips, so plain pointer motion does not cause a
            ' redraw.
            If b <> _hover Then
                _hover = b
                InvalidateVisual()
            End If

            ' Drag extension runs only while this control holds keyboard focus. A drag started on
            ' a control that failed to take focus does not move the selection.
            If _dragSelecting AndAlso HasKeyboardFocus Then
                HandleDragSelectionMove(ctx, ptPx)
            End If
        End Sub

        Protected Overrides Sub OnMouseLeave(ctx As ThemeContext)
            Dim redraw = False

            If _hover Then
                _hover = False
                redraw = True
            End If

            ' A press that is part of a drag selection keeps its pressed state when the pointer
            ' leaves, so the drag can continue and end in OnMouseUp. A plain press without a drag
            ' is dropped here.
            If Not _dragSelecting AndAlso _pressed Then
                _pressed = False
                redraw = True
            End If

            If redraw Then
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' A click either selects a word (double-click) or starts a selection gesture anchored at
        ''' the hit character. Any button other than code &amp;H100000, or a disabled control,
        ''' returns False so the event stays unconsumed.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If Not Enabled Then Return False
            If button <> &H100000 Then Return False
            If Not HasKeyboardFocus Then RequestFocus()
            ' Restarts the blink before hit-testing so the caret is solid right after the click,
            ' whatever the controller reports.
            ResetCaretBlink()

            Dim idx = GetIndexFromPoint(ctx, ptPx)

            ' The double-click path clears both pointer flags, so later mouse moves do not replace
            ' the word selection with a drag. The click is remembered again, so a quick third
            ' click near the same spot selects the word again.
            If IsDoubleClick(ptPx, idx) Then
                _pressed = False
                _dragSelecting = False
                Dim selected = _controller.SelectWordAt(idx)
                RememberClick(ptPx, idx)

                ' When the controller reports no change, the blink is still restarted and a redraw
                ' requested, so the click shows feedback without a relayout.
                If selected Then
                    AfterCaretMove(ctx)
                Else
                    ResetCaretBlink()
                    InvalidateVisual()
                End If

                Return True
            End If

            _pressed = True
            _dragSelecting = True

            ' Anchors the gesture at the clicked index. Later moves call ExtendSelectionTo and
            ' mouse up closes it with EndSelectionGesture.
            Dim startedSelection = _controller.BeginSelection(idx)
            RememberClick(ptPx, idx)

            If startedSelection Then
                AfterCaretMove(ctx)
            Else
                ResetCaretBlink()
                InvalidateVisual()
            End If

            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> &H100000 Then Return False

            ' The old flags are captured before clearing, and both flags are cleared before any
            ' early return, so a release can never leave the control stuck pressed or dragging.
            Dim wasDragSelecting = _dragSelecting
            Dim wasPressed = _pressed OrElse _dragSelecting

            _pressed = False
            _dragSelecting = False

            If Not wasPressed Then Return False

            If wasDragSelecting Then
                Dim idx = GetIndexFromPoint(ctx, ptPx)
                Dim changed As Boolean

                ' The release point gets a final extension if the controller still has a gesture
                ' open. Otherwise the caret is placed there directly.
                If _controller.HasActiveSelectionGesture Then
                    changed = _controller.ExtendSelectionTo(idx)
                Else
                    changed = _controller.SetCaret(idx)
                End If

                ' EndSelectionGesture sits on the left of OrElse so it is always called. Putting
                ' `changed` first would skip closing the gesture whenever the extension already
                ' reported a change.
                changed = _controller.EndSelectionGesture() OrElse changed

                If changed Then
                    AfterCaretMove(ctx)
                Else
                    ResetCaretBlink()
                    InvalidateVisual()
                End If
            End If

            Return True
        End Function
        ''' <summary>
        ''' Takes focus, and in multiline mode scrolls by three line heights per notch in the sign
        ''' direction of `delta`. The notch size is ignored.
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(ctx As ThemeContext, delta As Integer, ptPx As SKPoint)
            If Not HasKeyboardFocus Then RequestFocus()

            If _multiline Then
                ' Falls back to 48 px when there is no context or paint. Otherwise the step is
                ' three times (descent minus ascent), at least 16 px. Example: ascent −12 and
                ' descent 4 give a 16 px line and a 48 px step.
                Dim lineStepPx As Single = 48.0F

                If ctx IsNot Nothing Then
                    Dim paint = CreateTextPaint(ctx)
                    If paint IsNot Nothing Then
                        Dim metrics = paint.FontMetrics
                        lineStepPx = Math.Max(16.0F, (metrics.Descent - metrics.Ascent) * 3.0F)
                    End If
                End If

                If delta > 0 Then
                    _multilineVerticalScrollOffsetPx -= lineStepPx
                ElseIf delta < 0 Then
                    _multilineVerticalScrollOffsetPx += lineStepPx
                End If

                ' Only the lower bound is clamped here. The upper bound is applied on the next
                ' render, when EnsureScrollInRange asks the viewport for a valid offset.
                If _multilineVerticalScrollOffsetPx < 0.0F Then
                    _multilineVerticalScrollOffsetPx = 0.0F
                End If

                InvalidateTextLayout()
                InvalidateVisual()
            End If

            ResetCaretBlink()
        End Sub

        ''' <summary>
        ''' Extends the selection to the hovered index during a drag. The old caret and selection
        ''' are saved first so a change can be detected even when ExtendSelectionTo returns False.
        ''' </summary>
        Private Sub HandleDragSelectionMove(ctx As ThemeContext, ptPx As SKPoint)
            If ctx Is Nothing Then Return

            Dim oldCaret = _state.CaretIndex
            Dim oldSelectionStart = _state.SelectionStart
            Dim oldSelectionLength = _state.SelectionLength
            Dim oldSelectionAnchor = _state.SelectionAnchor

            Dim hoverIndex = GetIndexFromPoint(ctx, ptPx)
            ' When the pointer is past the content's left or right edge, AfterCaretMove runs even
            ' without a change. Its EnsureCaretVisible call then scrolls the single-line text
            ' toward the caret while the drag is held outside.
            If _controller.ExtendSelectionTo(hoverIndex) OrElse IsPointerOutsideContentHorizontally(ctx, ptPx) Then
                AfterCaretMove(ctx)
                Return
            End If

            If oldCaret <> _state.CaretIndex OrElse
               oldSelectionStart <> _state.SelectionStart OrElse
               oldSelectionLength <> _state.SelectionLength OrElse
               oldSelectionAnchor <> _state.SelectionAnchor Then

                AfterCaretMove(ctx)
            End If
        End Sub

        ''' <summary>
        ''' A content rect 2 px wide or less counts as having no content, and the result is False so
        ''' the drag does not force a scroll refresh.
        ''' </summary>
        Private Function IsPointerOutsideContentHorizontally(ctx As ThemeContext, ptPx As SKPoint) As Boolean
            If ctx Is Nothing Then Return False

            Dim contentR = GetContentRectPx(ctx)
            If contentR.Width <= 2.0F Then Return False

            Return ptPx.X < contentR.Left OrElse ptPx.X > contentR.Right
        End Function

        ''' <summary>
        ''' In multiline mode, Enter, Up, Down, Home and End are handled here, with the line
        ''' structure taken from the paragraph layout. Enter, Home and End with Ctrl, and all other
        ''' keys, go to the input pipeline.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As ThemeContext, keyCode As System.Windows.Forms.Keys) As Boolean
            If _multiline Then
                ' Modifier state is read from the global WinForms modifier keys at the moment of
                ' the event, not from the key code passed in.
                Dim extendSelection = (System.Windows.Forms.Control.ModifierKeys And System.Windows.Forms.Keys.Shift) = System.Windows.Forms.Keys.Shift
                Dim controlPressed = (System.Windows.Forms.Control.ModifierKeys And System.Windows.Forms.Keys.Control) = System.Windows.Forms.Keys.Control

                If keyCode = System.Windows.Forms.Keys.Enter AndAlso Not controlPressed Then
                    ' In a read-only box Enter is still consumed (returns True), so it does not
                    ' reach other handlers. Only the blink is restarted and a redraw requested.
                    If IsReadOnlyBox Then
                        HandleConsumedInput()
                        Return True
                    End If

                    ' Inserts a bare LF, the same line ending that NormalizeLineEndings produces,
                    ' so typed and pasted text share one format.
                    Dim inserted = _controller.InsertText(ControlChars.Lf)
                    HandleTextMutationResult(ctx, inserted)
                    Return True
                End If

                If keyCode = System.Windows.Forms.Keys.Up Then
                    HandleCaretMutationResult(ctx, MoveCaretMultilineVertical(ctx, -1, extendSelection))
                    Return True
                End If

                If keyCode = System.Windows.Forms.Keys.Down Then
                    HandleCaretMutationResult(ctx, MoveCaretMultilineVertical(ctx, 1, extendSelection))
                    Return True
                End If

                If keyCode = System.Windows.Forms.Keys.Home AndAlso Not controlPressed Then
                    HandleCaretMutationResult(ctx, MoveCaretMultilineLineEdge(ctx, False, extendSelection))
                    Return True
                End If

                If keyCode = System.Windows.Forms.Keys.End AndAlso Not controlPressed Then
                    HandleCaretMutationResult(ctx, MoveCaretMultilineLineEdge(ctx, True, extendSelection))
                    Return True
                End If
            End If

            ' The pipeline gets a fresh context built for this keystroke. The result's Kind and
            ' Changed values then choose the refresh path in ApplyInputPipelineResult.
            Dim result = _inputPipeline.ProcessKey(
                CreateTextInputContext(ctx),
                keyCode,
                System.Windows.Forms.Control.ModifierKeys)

            ApplyInputPipelineResult(ctx, result)
            Return result.Handled
        End Function

        ''' <summary>
        ''' Character input takes the same route as keys: a pipeline call with a new context, then
        ''' the shared result mapping.
        ''' </summary>
        Protected Overrides Function OnTextInput(ctx As ThemeContext, text As String) As Boolean
            Dim result = _inputPipeline.ProcessTextInput(CreateTextInputContext(ctx), text)
            ApplyInputPipelineResult(ctx, result)
            Return result.Handled
        End Function

        ''' <summary>
        ''' The context captures `ctx` so visual caret moves can build a layout. The enabled, focus
        ''' and read-only flags are copied as they are at creation, which is why a new context is
        ''' made for every event. Composition calls go straight to the controller.
        ''' </summary>
        Private Function CreateTextInputContext(ctx As ThemeContext) As DRAVOLIOTextInputContext
            Return New DRAVOLIOTextInputContext With {
                .Controller = _controller,
                .IsEnabled = Enabled,
                .HasKeyboardFocus = HasKeyboardFocus,
                .IsReadOnly = IsReadOnlyBox,
                .RequestFocus = Sub()
                                    If Not HasKeyboardFocus Then RequestFocus()
                                End Sub,
                .GetRemainingCapacity = Function() GetRemainingCapacity(),
                .NormalizeIncomingText = Function(value, allowedSpace) NormalizeIncomingText(value, allowedSpace),
                .CopySelection = Function() CopySelection(),
                .CutSelection = Function() CutSelection(),
                .PasteClipboard = Function() PasteClipboard(),
                .MoveVisualCaret = Function(direction, extendSelection) MoveCaretVisual(ctx, direction, extendSelection),
                .BeginComposition = Function(value, selectionStart, selectionLength) _controller.BeginComposition(value, selectionStart, selectionLength),
                .UpdateComposition = Function(value, selectionStart, selectionLength) _controller.UpdateComposition(value, selectionStart, selectionLength),
                .CommitComposition = Function(value) _controller.CommitComposition(value),
                .CancelComposition = Function() _controller.CancelComposition()
            }
        End Function

        ''' <summary>
        ''' Null or unhandled results do nothing. Each handled kind goes to its refresh helper, and
        ''' any kind not listed is ignored.
        ''' </summary>
        Private Sub ApplyInputPipelineResult(ctx As ThemeContext, result As DRAVOLIOTextInputPipelineResult)
            If result Is Nothing OrElse Not result.Handled Then Return

            Select Case result.Kind
                Case DRAVOLIOTextInputPipelineResultKind.CaretChanged
                    HandleCaretMutationResult(ctx, result.Changed)

                Case DRAVOLIOTextInputPipelineResultKind.TextChanged
                    HandleTextMutationResult(ctx, result.Changed)

                Case DRAVOLIOTextInputPipelineResultKind.Consumed
                    HandleConsumedInput()

                Case DRAVOLIOTextInputPipelineResultKind.VisualChanged
                    HandleCompositionVisualResult(ctx, result.Changed)
            End Select
        End Sub

        ''' <summary>
        ''' Requires the control to be enabled and a theme context from the host. The Win32 bridge
        ''' decodes the message, calls back with composition commands, and asks for the pixel point
        ''' at which to place the candidate window.
        ''' </summary>
        Public Function ProcessWin32ImeMessage(hwnd As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean _
                Implements IMASTextInputControl.ProcessWin32ImeMessage

            If Not Enabled Then Return False

            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False

            Return DRAVOLIOWin32IMEBridge.ProcessMessage(
                hwnd,
                message,
                wParam,
                lParam,
                Function(command) ProcessImeCompositionCommand(ctx, command),
                Function() GetImeCandidatePointPx(ctx))
        End Function

        ''' <summary>
        ''' Null commands are rejected. Otherwise the command goes through the pipeline like any
        ''' other input, and the Handled flag goes back to the bridge.
        ''' </summary>
        Private Function ProcessImeCompositionCommand(ctx As ThemeContext, command As DRAVOLIOTextCompositionCommand) As Boolean
            If command Is Nothing Then Return False

            Dim result = _inputPipeline.ProcessComposition(CreateTextInputContext(ctx), command)
            ApplyInputPipelineResult(ctx, result)
            Return result IsNot Nothing AndAlso result.Handled
        End Function

        ''' <summary>
        ''' Returns the caret's X at the bottom edge of the content rect, so the candidate window
        ''' opens just below the text line. Empty or collapsed content returns the origin. A missing
        ''' paint returns the content's bottom-left corner.
        ''' </summary>
        Private Function GetImeCandidatePointPx(ctx As ThemeContext) As SKPoint
            If ctx Is Nothing Then Return New SKPoint(0.0F, 0.0F)

            Dim contentR = GetContentRectPx(ctx)
            If contentR.Width <= 2.0F OrElse contentR.Height <= 2.0F Then
                Return New SKPoint(0.0F, 0.0F)
            End If

            Dim paint = CreateTextPaint(ctx)
            If paint Is Nothing Then Return New SKPoint(contentR.Left, contentR.Bottom)

            Dim drawText = GetDisplayText()
            Dim isRtl = ResolveIsRtl(drawText)
            Dim caretX = _layoutEngine.GetCaretX(contentR, paint, _controller.ScrollOffsetPx, _state.CaretIndex, isRtl, drawText)
            ' Clamps the X into the content rect. Example: content from 10 to 200 px with the
            ' caret scrolled to 250 gives 200.
            caretX = Math.Max(contentR.Left, Math.Min(contentR.Right, caretX))

            Return New SKPoint(caretX, contentR.Bottom)
        End Function

        Private Function GetSelectedText() As String
            Return _state.SelectedText
        End Function

        ''' <summary>
        ''' Writes the selection to the clipboard when there is one. Both paths return False, so the
        ''' pipeline sees a copy as a change to neither text nor caret.
        ''' </summary>
        Private Function CopySelection() As Boolean
            Dim selectedText = GetSelectedText()
            If String.IsNullOrEmpty(selectedText) Then Return False
            If _clipboard IsNot Nothing Then _clipboard.SetText(selectedText)
            Return False
        End Function

        ''' <summary>
        ''' An empty selection or a read-only box refuses the cut. The clipboard is written before
        ''' the controller deletes, so the text is stored even if the delete reports no change.
        ''' </summary>
        Private Function CutSelection() As Boolean
            Dim selectedText = GetSelectedText()
            If String.IsNullOrEmpty(selectedText) Then Return False
            If IsReadOnlyBox Then Return False

            If _clipboard IsNot Nothing Then _clipboard.SetText(selectedText)
            Return _controller.DeleteSelection()
        End Function

        ''' <summary>
        ''' Reads clipboard text, stops when there is no capacity left, then filters, normalizes
        ''' line endings for the current mode and truncates to the remaining space. Example: 3
        ''' characters free and "ab\r\ncd" in single-line mode become "abcd" and then "abc".
        ''' </summary>
        Private Function PasteClipboard() As Boolean
            If IsReadOnlyBox Then Return False

            Dim pasteText As String = String.Empty
            If _clipboard IsNot Nothing AndAlso _clipboard.HasText() Then pasteText = _clipboard.GetText()

            Dim remaining = GetRemainingCapacity()
            If remaining = 0 Then Return False

            pasteText = NormalizeIncomingText(pasteText, remaining)
            If pasteText.Length = 0 Then Return False

            Return _controller.PasteText(pasteText)
        End Function

        ''' <summary>
        ''' Moves the caret to its visual neighbour in an inline layout of the displayed text. For
        ''' right-to-left runs this can differ from the logical next index. The controller's return
        ''' values are ignored, so the result comes from comparing the saved caret and selection
        ''' fields.
        ''' </summary>
        Private Function MoveCaretVisual(ctx As ThemeContext, direction As Integer, extendSelection As Boolean) As Boolean
            If ctx Is Nothing Then Return False

            Dim oldCaret = _state.CaretIndex
            Dim oldSelectionStart = _state.SelectionStart
            Dim oldSelectionLength = _state.SelectionLength
            Dim oldSelectionAnchor = _state.SelectionAnchor

            Dim contentR = GetContentRectPx(ctx)
            If contentR.Width <= 2.0F Then Return False

            Dim paint = CreateTextPaint(ctx)
            If paint Is Nothing Then Return False

            Dim drawText = GetDisplayText()
            Dim isRtl = ResolveIsRtl(drawText)
            Dim layout = _layoutEngine.BuildInlineLayout(
                contentR,
                paint,
                _controller.ScrollOffsetPx,
                isRtl,
                drawText)

            Dim targetCaret = layout.GetNextVisualCaretIndex(_state.CaretIndex, direction)

            If extendSelection Then
                _controller.ExtendSelectionTo(targetCaret)
            Else
                _controller.SetCaret(targetCaret)
            End If

            Return oldCaret <> _state.CaretIndex OrElse
                   oldSelectionStart <> _state.SelectionStart OrElse
                   oldSelectionLength <> _state.SelectionLength OrElse
                   oldSelectionAnchor <> _state.SelectionAnchor
        End Function

        ''' <summary>
        ''' Moves the caret one visual line up or down, aiming for the caret's current X. The
        ''' preferred X is computed from the caret's present position on each press. With Shift the
        ''' selection is extended instead of the caret being set.
        ''' </summary>
        Private Function MoveCaretMultilineVertical(ctx As ThemeContext, direction As Integer, extendSelection As Boolean) As Boolean
            If ctx Is Nothing Then Return False

            Dim layout = BuildCurrentParagraphLayout(ctx)
            If layout Is Nothing Then Return False

            Dim navigation As New DRAVOLIOTextMultilineVisualNavigation()
            Dim currentIndex = _state.CaretIndex
            Dim preferredX As Single? = navigation.GetPreferredX(layout, currentIndex)
            Dim targetIndex As Integer

            If direction < 0 Then
                targetIndex = navigation.MoveVisualLineUp(layout, currentIndex, preferredX)
            Else
                targetIndex = navigation.MoveVisualLineDown(layout, currentIndex, preferredX)
            End If

            If extendSelection Then Return _controller.ExtendSelectionTo(targetIndex)

            Return _controller.SetCaret(targetIndex)
        End Function

        ''' <summary>
        ''' Moves to the start or end of the current visual (wrapped) line rather than the logical
        ''' line, using the same paragraph layout as rendering.
        ''' </summary>
        Private Function MoveCaretMultilineLineEdge(ctx As ThemeContext, moveToEnd As Boolean, extendSelection As Boolean) As Boolean
            If ctx Is Nothing Then Return False

            Dim layout = BuildCurrentParagraphLayout(ctx)
            If layout Is Nothing Then Return False

            Dim navigation As New DRAVOLIOTextMultilineVisualNavigation()
            Dim targetIndex As Integer

            If moveToEnd Then
                targetIndex = navigation.MoveToVisualLineEnd(layout, _state.CaretIndex)
            Else
                targetIndex = navigation.MoveToVisualLineStart(layout, _state.CaretIndex)
            End If

            If extendSelection Then Return _controller.ExtendSelectionTo(targetIndex)

            Return _controller.SetCaret(targetIndex)
        End Function

        ''' <summary>
        ''' Builds the paragraph layout used by keyboard navigation. Horizontal scroll is applied
        ''' only without word wrap, because wrapped lines are laid out to the content width and need
        ''' no horizontal offset. Returns Nothing for a collapsed rect or a missing paint.
        ''' </summary>
        Private Function BuildCurrentParagraphLayout(ctx As ThemeContext) As DRAVOLIOTextParagraphLayout
            If ctx Is Nothing Then Return Nothing

            Dim contentR = GetContentRectPx(ctx)
            If contentR.Width <= 2.0F OrElse contentR.Height <= 2.0F Then Return Nothing

            Dim paint = CreateTextPaint(ctx)
            If paint Is Nothing Then Return Nothing

            Return _layoutEngine.BuildParagraphLayout(
                contentR,
                paint,
                GetDisplayText(),
                _multilineWordWrap,
                _multilineVerticalScrollOffsetPx,
                If(_multilineWordWrap, 0.0F, _controller.ScrollOffsetPx),
                True)
        End Function

        ''' <summary>
        ''' A change goes through the full caret refresh. No change still counts as consumed input,
        ''' so the caret blinks anew and the control redraws.
        ''' </summary>
        Private Sub HandleCaretMutationResult(ctx As ThemeContext, changed As Boolean)
            If changed Then
                AfterCaretMove(ctx)
            Else
                HandleConsumedInput()
            End If
        End Sub

        ''' <summary>
        ''' Only a real change runs AfterTextEdit and so raises TextChanged. A rejected edit is
        ''' treated like consumed input.
        ''' </summary>
        Private Sub HandleTextMutationResult(ctx As ThemeContext, changed As Boolean)
            If changed Then
                AfterTextEdit(ctx, changed:=True)
            Else
                HandleConsumedInput()
            End If
        End Sub

        Private Sub HandleConsumedInput()
            ResetCaretBlink()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' A composition update always redraws. The layout is invalidated only when the pipeline
        ''' reports a change, so the preedit text gets laid out again.
        ''' </summary>
        Private Sub HandleCompositionVisualResult(ctx As ThemeContext, changed As Boolean)
            ResetCaretBlink()

            If changed Then InvalidateTextLayout()

            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' The layout is invalidated first, then the caret is brought into view, which may move the
        ''' scroll offsets, then the blink restarts and a redraw is queued.
        ''' </summary>
        Private Sub AfterCaretMove(ctx As ThemeContext)
            InvalidateTextLayout()
            EnsureCaretVisible(ctx)
            ResetCaretBlink()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Same steps as AfterCaretMove, followed by TextChanged, so handlers see the final state
        ''' with the caret already scrolled into view.
        ''' </summary>
        Private Sub AfterTextEdit(ctx As ThemeContext, changed As Boolean)
            If changed Then
                InvalidateTextLayout()
                EnsureCaretVisible(ctx)
                ResetCaretBlink()
                InvalidateVisual()
                RaiseTextChanged()
            End If
        End Sub

        ''' <summary>
        ''' Paints in a fixed order: shadow (not when disabled), input surface, validation bar, left
        ''' icon, right accessory, then clipped text. Each stage returns early when its rect
        ''' collapses below 1 px (or 2 px for content).
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As ThemeContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim contract = ResolveInputContract()
            If contract Is Nothing Then Return

            ' Declares the layers this component may draw and requires at least one of them, keyed
            ' by the component's resolved contract and runtime type.
            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(
                "DRAVOLIOInputBoxSkiaBase",
                contract,
                Me.GetType(),
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Focus,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed,
                DRAVOLIORenderLayer.Border
            ).RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Focus,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed,
                DRAVOLIORenderLayer.Border
            )

            ' Advances the blink on every render and requests another redraw when the phase flips,
            ' so the caret keeps blinking only as long as frames keep coming.
            UpdateCaretBlink()

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            Dim th = ctx.InputTheme
            If th Is Nothing Then Return

            Dim hasFocus = Me.HasKeyboardFocus
            Dim isDisabled = Not Me.Enabled

            Dim ringMetrics = SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            ' GetContentRectPx uses the same ring metrics and snapping, so hit-testing and caret
            ' tracking outside render use exactly the geometry drawn here.
            Dim baseR = SurfaceRing.SnapBaseRect(pixelBounds, ringMetrics)

            If baseR.Width <= 1.0F OrElse baseR.Height <= 1.0F Then Return

            If Not isDisabled Then
                Dim appTheme = ctx.Theme
                If appTheme IsNot Nothing AndAlso appTheme.Surface IsNot Nothing Then
                    _shadow.DrawLayeredShadow(canvas, baseR, contract, dpi, appTheme.Surface)
                End If
            End If

            _prims.DrawInputSurface(canvas, ctx, baseR, dpi,
                                        _hover, _pressed,
                                        hasFocus, isDisabled, contract, Me.IsReadOnlyBox)
            DrawValidationIndicator(canvas, ctx, baseR, dpi, hasFocus, isDisabled)

            If Me.HasLeftIcon Then
                Dim iconR = InputLayoutPrimitives.ComputeInputIconSlotRect(baseR, dpi)
                DrawLeftIcon(canvas, iconR, dpi)
            End If

            If Me.RightReservedWidthDip > 0F Then
                Dim rightR = InputLayoutPrimitives.ComputeInputRightAccessoryRect(baseR, dpi, Me.RightReservedWidthDip)
                If rightR.Width > 1.0F AndAlso rightR.Height > 1.0F Then
                    DrawRightAdornment(canvas, ctx, rightR, dpi)
                End If
            End If

            ' The content rect leaves out the icon slot when HasLeftIcon is True and the right
            ' reserved width, so text never overlaps the subclass adornments.
            Dim contentR = InputLayoutPrimitives.ComputeInputContentRect(baseR, dpi, Me.HasLeftIcon, Me.RightReservedWidthDip)
            If contentR.Width <= 2.0F OrElse contentR.Height <= 2.0F Then Return

            DrawTextLayer(canvas, ctx, th, contentR, dpi, hasFocus, isDisabled)
        End Sub

        Private Function ResolveInputContract() As DRAVOLIOResolvedComponentContract
            Return DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(Me.GetType())
        End Function

        ''' <summary>
        ''' Draws the placeholder or text inside a clip on the content rect. The canvas save count
        ''' is restored in Finally, so an exception in a renderer cannot leak the clip to later
        ''' drawing.
        ''' </summary>
        Private Sub DrawTextLayer(
            canvas As SKCanvas,
            ctx As ThemeContext,
            th As IInputTheme,
            contentR As SKRect,
            dpi As Single,
            hasFocus As Boolean,
            isDisabled As Boolean)

            If canvas Is Nothing OrElse ctx Is Nothing OrElse th Is Nothing Then Return
            If contentR.Width <= 2.0F OrElse contentR.Height <= 2.0F Then Return

            Dim pText = CreateTextPaint(ctx)
            If pText Is Nothing Then Return

            Dim drawText = GetDisplayText()
            Dim rtl = ResolveIsRtl(drawText)

            ' Runs before the snapshot is fetched, because bringing the scroll back into range can
            ' change offsets and invalidate the layout. The snapshot then reflects the corrected
            ' scroll.
            EnsureScrollInRange(contentR, pText, drawText, rtl)

            Dim prevSave = canvas.Save()
            Try
                canvas.ClipRect(contentR, SKClipOperation.Intersect, False)

                Dim snapshot = GetOrBuildTextSnapshot(_state, _layoutEngine, pText, contentR, _controller.ScrollOffsetPx)

                ' With no display text the placeholder is drawn, and the renderer below still runs
                ' so the caret can show in an empty box.
                If String.IsNullOrEmpty(snapshot.DisplayText) Then
                    DrawPlaceholderIfNeeded(canvas, ctx, th, contentR, dpi, hasFocus)
                End If

                ' The multiline renderers need a paragraph layout. If the snapshot has none,
                ' drawing falls back to the single-line renderers. The caret is passed as visible
                ' only when focused and in the blink's on phase.
                If _multiline AndAlso snapshot.ParagraphLayout IsNot Nothing Then
                    If _syntaxHighlightingEnabled AndAlso _syntaxHighlighter IsNot Nothing Then
                        _multilineStyledRenderer.DrawFromSnapshot(
                            canvas,
                            snapshot,
                            th,
                            hasFocus AndAlso _caret.IsVisible,
                            _syntaxHighlighter,
                            _fontProfile)
                    Else
                        _multilineRenderer.DrawFromSnapshot(
                            canvas,
                            snapshot,
                            th,
                            hasFocus AndAlso _caret.IsVisible)
                    End If
                ElseIf _syntaxHighlightingEnabled AndAlso _syntaxHighlighter IsNot Nothing Then
                    _styledRenderer.DrawFromSnapshot(
                        canvas,
                        snapshot,
                        th,
                        hasFocus AndAlso _caret.IsVisible,
                        _syntaxHighlighter,
                        _fontProfile)
                Else
                    _textRenderer.DrawFromSnapshot(
                        canvas,
                        snapshot,
                        th,
                        hasFocus AndAlso _caret.IsVisible)
                End If
            Finally
                canvas.RestoreToCount(prevSave)
            End Try
        End Sub

        ''' <summary>
        ''' The placeholder is hidden while the box has focus or when it is empty. A failure in
        ''' direction detection is treated as left-to-right. Right-to-left placeholders are
        ''' right-aligned.
        ''' </summary>
        Private Sub DrawPlaceholderIfNeeded(
            canvas As SKCanvas,
            ctx As ThemeContext,
            th As IInputTheme,
            contentR As SKRect,
            dpi As Single,
            hasFocus As Boolean)

            If hasFocus OrElse String.IsNullOrEmpty(_placeholder) Then Return

            Dim placeholderRtl As Boolean
            Try
                placeholderRtl = DRAVOLIOShapedText.IsRtl(_placeholder)
            Catch
                placeholderRtl = False
            End Try

            JalriRex.Values.TypographyTextPrimitives.DrawSingleLineText(canvas,
                ctx, _placeholder, contentR, dpi,
                JalriRex.Values.Typography.TextStyle.FieldPlaceholder,
                th.Text.Placeholder,
                If(placeholderRtl, JalriRex.Values.TypographyTextPrimitives.TextAlign.Right,
                   JalriRex.Values.TypographyTextPrimitives.TextAlign.Left),
                True,
                Nothing,
                0.6F,
                CByte(18),
                CByte(0),
                0.75F,
                Nothing,
                Nothing)
        End Sub

        ''' <summary>
        ''' Draws a rounded bar along the bottom of the surface, inset 6 dip on each side. It is
        ''' 2.25 dip thick when focused and 1.65 dip otherwise, never under 1 px. Example: scale 2
        ''' and unfocused gives a 3.3 px bar inset 12 px.
        ''' </summary>
        Private Sub DrawValidationIndicator(canvas As SKCanvas,
                                            ctx As ThemeContext,
                                            bounds As SKRect,
                                            dpi As Single,
                                            hasFocus As Boolean,
                                            isDisabled As Boolean)

            If canvas Is Nothing OrElse ctx Is Nothing OrElse isDisabled OrElse Not _showValidationIndicator Then
                Return
            End If

            Dim effectiveState = EffectiveValidationState
            If effectiveState = DRAVOLIOTextValidationState.None Then Return
            If bounds.Width <= 2.0F OrElse bounds.Height <= 2.0F Then Return

            Dim indicatorColor = ResolveValidationColor(ctx, effectiveState)

            Dim thickness = If(hasFocus, 2.25F, 1.65F) * PixelSnap.SafeDpi(dpi)
            thickness = Math.Max(1.0F, thickness)

            Dim indicatorRect As New SKRect(
                bounds.Left + (6.0F * dpi),
                bounds.Bottom - thickness,
                bounds.Right - (6.0F * dpi),
                bounds.Bottom)

            ' When the insets exceed the width the bar would invert, so nothing is drawn, and the
            ' dot is skipped as well.
            If indicatorRect.Right <= indicatorRect.Left Then Return

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = indicatorColor
            }
                canvas.DrawRoundRect(indicatorRect, thickness, thickness, paint)
            End Using

            ' Only Error and Warning add the corner dot. Success and Information show the bar
            ' alone.
            If effectiveState = DRAVOLIOTextValidationState.Error OrElse effectiveState = DRAVOLIOTextValidationState.Warning Then
                DrawValidationDot(canvas, bounds, dpi, indicatorColor)
            End If
        End Sub

        ''' <summary>
        ''' Places a dot 10 dip in from the top-right corner with a radius of 2.4 dip, at least 2
        ''' px. It is skipped when the bounds are too small to hold that centre.
        ''' </summary>
        Private Shared Sub DrawValidationDot(canvas As SKCanvas,
                                             bounds As SKRect,
                                             dpi As Single,
                                             color As SKColor)

            Dim safeDpi = PixelSnap.SafeDpi(dpi)
            Dim radius = Math.Max(2.0F, 2.4F * safeDpi)
            Dim cx = bounds.Right - (10.0F * safeDpi)
            Dim cy = bounds.Top + (10.0F * safeDpi)

            If cx <= bounds.Left OrElse cy >= bounds.Bottom Then Return

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = color
            }
                canvas.DrawCircle(cx, cy, radius, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Maps each state to a semantic theme colour with fixed alpha. None, unknown states and a
        ''' missing semantic theme give transparent.
        ''' </summary>
        Private Shared Function ResolveValidationColor(ctx As ThemeContext, state As DRAVOLIOTextValidationState) As SKColor
            If ctx Is Nothing OrElse ctx.SemanticTheme Is Nothing Then Return SKColors.Transparent

            Select Case state
                Case DRAVOLIOTextValidationState.Success
                    Return ctx.SemanticTheme.Success.WithAlpha(230)
                Case DRAVOLIOTextValidationState.Warning
                    Return ctx.SemanticTheme.Warning.WithAlpha(235)
                Case DRAVOLIOTextValidationState.Error
                    Return ctx.SemanticTheme.Danger.WithAlpha(235)
                Case DRAVOLIOTextValidationState.Information
                    Return ctx.SemanticTheme.Info.WithAlpha(220)
                Case Else
                    Return SKColors.Transparent
            End Select
        End Function

        ''' <summary>
        ''' Converts a pixel point to a text index. Returns 0 without a context or paint. Multiline
        ''' hit-testing uses the paragraph layout with vertical scroll, and horizontal scroll only
        ''' when wrapping is off.
        ''' </summary>
        Private Function GetIndexFromPoint(ctx As ThemeContext, ptPx As SKPoint) As Integer
            If ctx Is Nothing Then Return 0

            Dim contentR = GetContentRectPx(ctx)

            Dim paint = CreateTextPaint(ctx)
            If paint Is Nothing Then Return 0

            Dim drawText = GetDisplayText()

            If _multiline Then
                Return _layoutEngine.GetMultilineIndexFromPoint(
                    contentR,
                    paint,
                    ptPx,
                    drawText,
                    _multilineWordWrap,
                    _multilineVerticalScrollOffsetPx,
                    If(_multilineWordWrap, 0.0F, _controller.ScrollOffsetPx))
            End If

            Dim isRtl = ResolveIsRtl(drawText)

            Return _layoutEngine.GetIndexFromPoint(
                contentR,
                paint,
                _controller.ScrollOffsetPx,
                ptPx,
                isRtl,
                drawText)
        End Function

        Private Function GetCaretX(contentR As SKRect, pText As SKPaint, isRtl As Boolean, drawText As String) As Single
            Return _layoutEngine.GetCaretX(contentR, pText, _controller.ScrollOffsetPx, _state.CaretIndex, isRtl, drawText)
        End Function

        Private Function GetCaretXForIndex(contentR As SKRect, pText As SKPaint, index As Integer, isRtl As Boolean, drawText As String) As Single
            Return _layoutEngine.GetCaretXForIndex(contentR, pText, _controller.ScrollOffsetPx, index, isRtl, drawText)
        End Function

        ''' <summary>
        ''' Collapsed content resets the horizontal scroll. In multiline mode only the vertical
        ''' offset is adjusted, and the layout is invalidated only if it moved. Single-line mode
        ''' lets the controller adjust its horizontal offset.
        ''' </summary>
        Private Sub EnsureCaretVisible(ctx As ThemeContext)
            If ctx Is Nothing Then Return

            Dim contentR = GetContentRectPx(ctx)
            If contentR.Width <= 2.0F Then
                _controller.ResetScroll()
                Return
            End If

            Dim paint = CreateTextPaint(ctx)
            If paint Is Nothing Then Return

            Dim drawText = GetDisplayText()

            If _multiline Then
                Dim layout = _layoutEngine.BuildParagraphLayout(
                    contentR,
                    paint,
                    drawText,
                    _multilineWordWrap,
                    _multilineVerticalScrollOffsetPx,
                    If(_multilineWordWrap, 0.0F, _controller.ScrollOffsetPx),
                    True)

                Dim newOffset = _multilineViewport.EnsureCaretVisible(
                    contentR,
                    layout,
                    _state.CaretIndex,
                    _multilineVerticalScrollOffsetPx)

                ' The 0.01 px tolerance stops float noise from invalidating the snapshot on every
                ' call.
                If Math.Abs(newOffset - _multilineVerticalScrollOffsetPx) > 0.01F Then
                    _multilineVerticalScrollOffsetPx = newOffset
                    InvalidateTextLayout()
                    Return
                End If
            Else
                Dim isRtl = ResolveIsRtl(drawText)
                _controller.EnsureCaretVisible(_layoutEngine, contentR, paint, isRtl, drawText)
            End If
        End Sub

        ''' <summary>
        ''' Called during render to keep the offsets valid after a resize, text change or font
        ''' change. It uses the same tolerance and invalidation rule as EnsureCaretVisible.
        ''' </summary>
        Private Sub EnsureScrollInRange(contentR As SKRect, pText As SKPaint, drawText As String, isRtl As Boolean)
            If _multiline Then
                Dim layout = _layoutEngine.BuildParagraphLayout(
                    contentR,
                    pText,
                    drawText,
                    _multilineWordWrap,
                    _multilineVerticalScrollOffsetPx,
                    If(_multilineWordWrap, 0.0F, _controller.ScrollOffsetPx),
                    True)

                Dim newOffset = _multilineViewport.EnsureScrollInRange(
                    contentR,
                    layout,
                    _multilineVerticalScrollOffsetPx)

                If Math.Abs(newOffset - _multilineVerticalScrollOffsetPx) > 0.01F Then
                    _multilineVerticalScrollOffsetPx = newOffset
                    InvalidateTextLayout()
                End If
            Else
                _controller.EnsureScrollInRange(_layoutEngine, contentR, pText, isRtl, drawText)
            End If
        End Sub

        ''' <summary>
        ''' A double-click needs a previous click, a gap within the system double-click time,
        ''' movement of at most 6 px (36 is 6 squared) and an index within one of the last. Example:
        ''' clicks at (100,20) then (104,23) are 25 px² apart and qualify.
        ''' </summary>
        Private Function IsDoubleClick(ptPx As SKPoint, idx As Integer) As Boolean
            Dim dtMs As Long = CLng(Environment.TickCount) - CLng(_lastClickTick)
            ' A negative difference after TickCount wraps is treated as a very long gap, so a
            ' wrapped timer never produces a false double-click.
            If dtMs < 0 Then dtMs = Integer.MaxValue

            Dim dx = ptPx.X - _lastClickPt.X
            Dim dy = ptPx.Y - _lastClickPt.Y
            Dim dist2 = (dx * dx) + (dy * dy)

            Return _lastClickIndex >= 0 AndAlso
           dtMs <= System.Windows.Forms.SystemInformation.DoubleClickTime AndAlso
           dist2 <= 36.0F AndAlso
           Math.Abs(idx - _lastClickIndex) <= 1
        End Function

        Private Sub RememberClick(ptPx As SKPoint, idx As Integer)
            _lastClickTick = Environment.TickCount
            _lastClickIndex = idx
            _lastClickPt = ptPx
        End Sub

        ' -------------------------
        '   SECURITY/TEXT HELPERS
        ' -------------------------
        Private Function NormalizeAssignedText(value As String) As String
            ' Assigned text is filtered by the subclass hook, normalized for the current line
            ' mode, then cut to MaxLength. A MaxLength of 0 or less means no truncation here.
            Dim t As String = NormalizeTextForInputMode(FilterIncomingText(If(value, String.Empty)))

            If _state.MaxLength > 0 AndAlso t.Length > _state.MaxLength Then
                t = t.Substring(0, _state.MaxLength)
            End If

            Return t
        End Function

        Private Function NormalizeIncomingText(value As String, allowedSpace As Integer) As String
            Dim t As String = NormalizeTextForInputMode(FilterIncomingText(If(value, String.Empty)))

            ' Unlike assignment, incoming text is limited by the space the caller passes in. A
            ' value of 0 or less always yields an empty string, so callers must pass the remaining
            ' capacity.
            If allowedSpace <= 0 Then Return ""

            If t.Length > allowedSpace Then
                t = t.Substring(0, allowedSpace)
            End If

            Return t
        End Function

        Private Function GetRemainingCapacity() As Integer
            Return _state.GetRemainingCapacity()
        End Function

        Private Function GetDisplayText() As String
            Return _state.DisplayText
        End Function
        ''' <summary>
        ''' Reproduces Render's geometry from the control's pixel bounds. `ctx` must not be Nothing
        ''' because its DPI is read directly, and every caller checks for that first.
        ''' </summary>
        Private Function GetContentRectPx(ctx As ThemeContext) As SKRect
            Dim pixelBounds = GetPixelBounds(ctx)
            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)

            Dim ringMetrics = SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim baseR = SurfaceRing.SnapBaseRect(pixelBounds, ringMetrics)

            Return InputLayoutPrimitives.ComputeInputContentRect(
                     baseR,
                     dpi,
                     HasLeftIcon,
                     RightReservedWidthDip)
        End Function
        ''' <summary>
        ''' Builds a new paint for each call. The colour comes from the enabled/read-only state, the
        ''' font profile may pick typefaces from the actual text, an explicit dip size overrides the
        ''' style size, and crisp snapping is applied last. Example: 14 dip at scale 1.5 becomes 21
        ''' px before snapping.
        ''' </summary>
        Private Function CreateTextPaint(ctx As ThemeContext) As SKPaint
            If ctx Is Nothing Then Return Nothing

            Dim tp = ctx.Typography
            Dim th = ctx.InputTheme
            If tp Is Nothing OrElse th Is Nothing Then Return Nothing

            Dim baseCol = ResolveTextColor(th, isDisabled:=Not Enabled,
                                       isReadOnly:=IsReadOnlyBox,
                                       rawText:=_state.Text)

            Dim paint = tp.CreatePaint(TextStyle.FieldText, baseCol)
            If paint Is Nothing Then Return Nothing

            If _fontProfile IsNot Nothing Then
                _fontProfile.ApplyToPaint(paint, _state.Text)
            End If

            If _textFontSizeDip > 0.0F Then
                Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
                paint.TextSize = Math.Max(1.0F, _textFontSizeDip * dpi)
            End If

            If _textCrispRendering Then
                paint.TextSize = DRAVOLIOTextCrispRendering.SnapTextSize(paint.TextSize)
                DRAVOLIOTextCrispRendering.ConfigurePaint(paint)
            End If

            Return paint
        End Function

        ''' <summary>
        ''' Direction detection failures are treated as left-to-right, so layout and hit-testing
        ''' never fail on odd text.
        ''' </summary>
        Private Shared Function ResolveIsRtl(value As String) As Boolean
            Try
                Return DRAVOLIOShapedText.IsRtl(value)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Multiline keeps line breaks as LF. Single-line removes them. Example: "a\r\nb\rc"
        ''' becomes "a\nb\nc" in multiline mode and "abc" in single-line mode.
        ''' </summary>
        Private Function NormalizeTextForInputMode(value As String) As String
            If _multiline Then Return NormalizeLineEndings(value)

            Return NormalizeSingleLine(value)
        End Function

        Private Shared Function NormalizeLineEndings(value As String) As String
            ' CRLF is replaced before lone CR. The other order would turn each CRLF into two LFs.
            Return (If(value, String.Empty)).Replace(vbCrLf, ControlChars.Lf).Replace(ControlChars.Cr, ControlChars.Lf)
        End Function

        Private Shared Function NormalizeSingleLine(value As String) As String
            Return (If(value, "")).Replace(vbCrLf, "").Replace(vbCr, "").Replace(vbLf, "")
        End Function

        Private Sub ClampCaretAndSelection()
            _controller.ClampState()
        End Sub

        ' -------------------------
        ' PAINT / METRICS
        ' -------------------------
        Private Function ResolveTextColor(th As IInputTheme,
                                  isDisabled As Boolean,
                                  isReadOnly As Boolean,
                                  rawText As String) As SKColor

            ' Disabled takes precedence over read-only, and read-only over normal.
            If th Is Nothing Then Return SKColors.Black
            If isDisabled Then Return th.Text.Disabled
            If isReadOnly Then Return th.Text.ReadOnlyText
            Return th.Text.Normal
        End Function

        ' Safe context access
        Protected Function TryGetContext() As ThemeContext
            ' Returns Nothing with no host and turns host exceptions into Nothing. The property
            ' setters pass the result to EnsureCaretVisible, which returns early on Nothing.
            If Not HasHost OrElse Host Is Nothing Then Return Nothing
            Try
                Return Host.TryGetContext()
            Catch
                Return Nothing
            End Try
        End Function

        Private Sub ResetCaretBlink()
            _caret.Reset()
        End Sub

        ' -------------------------
        '   CARET BLINK
        ' -------------------------
        Private Sub UpdateCaretBlink()
            If _caret.Update(HasKeyboardFocus) Then InvalidateVisual()
        End Sub

        <Conditional("DEBUG")>
        Private Sub ValidateUIContract()
            Dim controller = _controller
        End Sub

        Private ReadOnly Property _state As DRAVOLIOTextInputState
            Get
                ' Always returns the controller's current state, so callers read fields through it
                ' rather than keeping a reference.
                Return _controller.State
            End Get
        End Property

        Protected Sub New()
            ' Gives the controller the same default clipboard this control uses, before any input
            ' can arrive.
            _controller.Clipboard = _clipboard
        End Sub

        Private Sub InvalidateTextLayout()
            ' Used when caret, scroll or text layout changes. Font changes use InvalidateTextTheme
            ' instead, which bumps a separate version that the snapshot also checks.
            _textLayoutDirty = True
            _textLayoutVersion += 1
        End Sub

        Private Sub InvalidateTextTheme()
            _textLayoutDirty = True
            _textThemeVersion += 1
        End Sub

        ''' <summary>
        ''' Returns the cached snapshot when nothing that affects drawing has changed. Otherwise it
        ''' rebuilds, attaches multiline data and stamps the current versions. Missing inputs give
        ''' an empty snapshot.
        ''' </summary>
        Private Function GetOrBuildTextSnapshot(state As DRAVOLIOTextInputState,
                                        layout As DRAVOLIOTextInputLayoutEngine,
                                        paint As SKPaint,
                                        contentR As SKRect,
                                        scrollOffsetPx As Single) As DRAVOLIOTextInputLayoutSnapshot
            If state Is Nothing OrElse layout Is Nothing OrElse paint Is Nothing Then
                Return New DRAVOLIOTextInputLayoutSnapshot()
            End If

            ' The paint signature catches font, size or style changes that did not go through the
            ' version counters, such as a theme typography change.
            Dim paintSignature = DRAVOLIOTextInputLayoutSnapshotBuilder.CreatePaintSignature(paint)
            If _textLayoutSnapshot IsNot Nothing AndAlso
               Not _textLayoutDirty AndAlso
               _textLayoutSnapshot.TextVersion = state.Version AndAlso
               _textLayoutSnapshot.LayoutVersion = _textLayoutVersion AndAlso
               _textLayoutSnapshot.ThemeVersion = _textThemeVersion AndAlso
               String.Equals(_textLayoutSnapshot.PaintSignature, paintSignature, StringComparison.Ordinal) Then

                If _textLayoutSnapshot.ContentRect.Equals(contentR) AndAlso
                      Math.Abs(_textLayoutSnapshot.ScrollOffsetPx - scrollOffsetPx) < 0.01F AndAlso
                      Math.Abs(_textLayoutSnapshot.VerticalScrollOffsetPx - _multilineVerticalScrollOffsetPx) < 0.01F AndAlso
                      _textLayoutSnapshot.CaretIndex = state.CaretIndex AndAlso
                      _textLayoutSnapshot.SelectionStart = state.SelectionStart AndAlso
                      _textLayoutSnapshot.SelectionLength = state.SelectionLength Then

                    Return _textLayoutSnapshot
                End If
            End If

            ' The snapshot is replaced, not updated, so renderers holding an older snapshot are
            ' not changed underneath them.
            _textLayoutSnapshot = _snapshotBuilder.Build(state, layout, paint, contentR, scrollOffsetPx)
            _textLayoutSnapshot.CrispRendering = _textCrispRendering

            If _multiline Then
                _textLayoutSnapshot.ParagraphLayout = _layoutEngine.BuildParagraphLayout(
                    contentR,
                    paint,
                    If(state.DisplayText, String.Empty),
                    _multilineWordWrap,
                    _multilineVerticalScrollOffsetPx,
                    If(_multilineWordWrap, 0.0F, scrollOffsetPx),
                    True)
                _textLayoutSnapshot.VerticalScrollOffsetPx = _multilineVerticalScrollOffsetPx

                If _textLayoutSnapshot.ParagraphLayout IsNot Nothing Then
                    ' In multiline mode the caret X from the paragraph layout replaces the
                    ' builder's value, so wrapped lines place the caret on the correct visual
                    ' line.
                    Dim caretPoint = _textLayoutSnapshot.ParagraphLayout.GetCaretPoint(_textLayoutSnapshot.CaretIndex)
                    _textLayoutSnapshot.CaretX = caretPoint.X
                End If
            Else
                _textLayoutSnapshot.VerticalScrollOffsetPx = 0.0F
            End If

            _textLayoutSnapshot.LayoutVersion = _textLayoutVersion
            _textLayoutSnapshot.ThemeVersion = _textThemeVersion
            _textLayoutDirty = False
            Return _textLayoutSnapshot
        End Function

        ''' <summary>
        ''' Subclass hooks. True reserves the icon slot in the content rect and makes Render call
        ''' DrawLeftIcon with that slot.
        ''' </summary>
        Protected Overridable ReadOnly Property HasLeftIcon As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' A positive width reserves space at the right of the content rect. Render calls
        ''' DrawRightAdornment only when the computed rect is larger than 1 px in both directions.
        ''' </summary>
        Protected Overridable ReadOnly Property RightReservedWidthDip As Single
            Get
                Return 0.0F
            End Get
        End Property

        Protected Overridable Sub DrawLeftIcon(canvas As SKCanvas, iconRect As SKRect, dpi As Single)
        End Sub

        Protected Overridable Sub DrawRightAdornment(canvas As SKCanvas, ctx As ThemeContext, rightRect As SKRect, dpi As Single)
        End Sub

        Protected Overridable ReadOnly Property InteractionKindValue As Integer
            Get
                Return 16
            End Get
        End Property

        ''' <summary>
        ''' Every read-only check in this class goes through this property: cut, paste, Enter,
        ''' pipeline context and text colour. An override can therefore make the box read-only
        ''' without changing the ReadOnly property.
        ''' </summary>
        Protected Overridable ReadOnly Property IsReadOnlyBox As Boolean
            Get
                Return _state.ReadOnly
            End Get
        End Property

        ''' <summary>
        ''' Runs first on all incoming and assigned text, before line-ending normalization and
        ''' length limits, so a filter sees raw input and its output is still truncated.
        ''' </summary>
        Protected Overridable Function FilterIncomingText(value As String) As String
            Return If(value, String.Empty)
        End Function

        Protected Overridable ReadOnly Property EffectiveValidationState As DRAVOLIOTextValidationState
            Get
                ' A disabled control reports no validation, which hides the indicator without
                ' clearing the stored state.
                If Not Enabled Then Return DRAVOLIOTextValidationState.None
                Return _validationState
            End Get
        End Property

        <Browsable(True)> _
        Public Overridable Property Text As String
            Get
                Return _state.Text
            End Get
            Set(value As String)
                ' The value is normalized before comparing. Assigning text that normalizes to the
                ' current text does nothing and raises no event. Example: MaxLength 5 and
                ' "abcdefg" store "abcde".
                Dim v = NormalizeAssignedText(value)
                If String.Equals(_state.Text, v, StringComparison.Ordinal) Then Exit Property

                If _controller.SetText(v) Then
                    InvalidateTextLayout()
                    EnsureCaretVisible(TryGetContext())
                    ResetCaretBlink()
                    InvalidateVisual()
                    RaiseTextChanged()
                End If
            End Set
        End Property

        Public Property ClipboardService As JalriRex.Services.IMASClipboardService
            Get
                Return _clipboard
            End Get
            Set(value As JalriRex.Services.IMASClipboardService)
                ' Assigning Nothing restores a new default WinForms service. Either way the
                ' controller gets the same instance.
                If value Is Nothing Then
                    _clipboard = New JalriRex.Services.DRAVOLIOWinFormsClipboardService()
                Else
                    _clipboard = value
                End If

                _controller.Clipboard = _clipboard
            End Set
        End Property

        Public Overridable Property Placeholder As String
            Get
                Return _placeholder
            End Get
            Set(value As String)
                Dim v = If(value, "")
                ' Placeholder changes only need a redraw. The text layout and caret are not
                ' affected.
                If String.Equals(_placeholder, v, StringComparison.Ordinal) Then Exit Property
                _placeholder = v
                InvalidateVisual()
            End Set
        End Property

        <Browsable(True)>
        Public Overridable Property ValidationState As DRAVOLIOTextValidationState
            Get
                Return _validationState
            End Get
            Set(value As DRAVOLIOTextValidationState)
                If _validationState = value Then Exit Property
                _validationState = value
                InvalidateVisual()
            End Set
        End Property

        <Browsable(True)>
        Public Overridable Property ValidationMessage As String
            Get
                Return _validationMessage
            End Get
            Set(value As String)
                Dim v = If(value, String.Empty)
                If String.Equals(_validationMessage, v, StringComparison.Ordinal) Then Exit Property
                _validationMessage = v
                InvalidateVisual()
            End Set
        End Property

        <Browsable(True)>
        Public Overridable Property ShowValidationIndicator As Boolean
            Get
                Return _showValidationIndicator
            End Get
            Set(value As Boolean)
                If _showValidationIndicator = value Then Exit Property
                _showValidationIndicator = value
                InvalidateVisual()
            End Set
        End Property

        Public Sub ClearValidation()
            ' Redraws only if a state or message was actually cleared.
            Dim hadValidation = (_validationState <> DRAVOLIOTextValidationState.None OrElse Not String.IsNullOrEmpty(_validationMessage))
            _validationState = DRAVOLIOTextValidationState.None
            _validationMessage = String.Empty
            If hadValidation Then InvalidateVisual()
        End Sub

        Public Sub SetValidation(state As DRAVOLIOTextValidationState, Optional message As String = Nothing)
            Dim m = If(message, String.Empty)
            ' Sets state and message together, with one redraw when either differs.
            Dim changed = (_validationState <> state) OrElse Not String.Equals(_validationMessage, m, StringComparison.Ordinal)
            _validationState = state
            _validationMessage = m
            If changed Then InvalidateVisual()
        End Sub

        <Browsable(True)>
        Public Overridable Property Multiline As Boolean
            Get
                Return _multiline
            End Get
            Set(value As Boolean)
                If _multiline = value Then Exit Property
                ' Resets the vertical offset and relayouts. Existing text is not normalized again,
                ' so line breaks already present stay until the next assignment or edit.
                _multiline = value
                _multilineVerticalScrollOffsetPx = 0.0F
                InvalidateTextLayout()
                EnsureCaretVisible(TryGetContext())
                ResetCaretBlink()
                InvalidateVisual()
            End Set
        End Property

        <Browsable(True)>
        Public Overridable Property MultilineWordWrap As Boolean
            Get
                Return _multilineWordWrap
            End Get
            Set(value As Boolean)
                If _multilineWordWrap = value Then Exit Property
                _multilineWordWrap = value
                InvalidateTextLayout()
                EnsureCaretVisible(TryGetContext())
                ResetCaretBlink()
                InvalidateVisual()
            End Set
        End Property

        <Browsable(False)>
        Public Overridable Property FontProfile As DRAVOLIOTextInputFontProfile
            Get
                Return _fontProfile
            End Get
            Set(value As DRAVOLIOTextInputFontProfile)
                ' Compared by reference. Changing the current profile object in place does not
                ' pass through here, which is why the family setters call InvalidateTextTheme
                ' themselves.
                If ReferenceEquals(_fontProfile, value) Then Exit Property
                _fontProfile = If(value, DRAVOLIOTextInputFontProfile.CreateDefault())
                InvalidateTextTheme()
                EnsureCaretVisible(TryGetContext())
                ResetCaretBlink()
                InvalidateVisual()
            End Set
        End Property

        <Browsable(True)>
        Public Overridable Property TextFontSizeDip As Single
            Get
                Return _textFontSizeDip
            End Get
            Set(value As Single)
                ' NaN, infinity and negative values become 0, meaning "use the style size".
                ' Changes under 0.01 dip are ignored.
                Dim v = If(Single.IsNaN(value) OrElse Single.IsInfinity(value), 0.0F, value)
                If v < 0 Then v = 0
                If Math.Abs(_textFontSizeDip - v) < 0.01F Then Exit Property
                _textFontSizeDip = v
                InvalidateTextTheme()
                EnsureCaretVisible(TryGetContext())
                ResetCaretBlink()
                InvalidateVisual()
            End Set
        End Property

        <Browsable(True)>
        Public Overridable Property TextCrispRendering As Boolean
            Get
                Return _textCrispRendering
            End Get
            Set(value As Boolean)
                ' Affects only text size snapping and paint setup, so the theme version is bumped
                ' but the caret is not scrolled again.
                If _textCrispRendering = value Then Exit Property
                _textCrispRendering = value
                InvalidateTextTheme()
                ResetCaretBlink()
                InvalidateVisual()
            End Set
        End Property

        Public Overridable Property TextFontFamily As String
            Get
                Return If(_fontProfile?.DefaultFamily, String.Empty)
            End Get
            Set(value As String)
                ' Makes one family the default, Latin and Arabic face, turns off the monospace
                ' preference and rebuilds the fallbacks with this family first, then a fixed list
                ' of common families. An empty or whitespace value is stored as an empty family.
                EnsureFontProfile()
                Dim family As String = If(value, String.Empty).Trim()
                If String.Equals(_fontProfile.DefaultFamily, family, StringComparison.Ordinal) Then Exit Property
                _fontProfile.DefaultFamily = family
                _fontProfile.LatinFamily = family
                _fontProfile.ArabicFamily = family
                _fontProfile.PreferMonospace = False
                _fontProfile.ResetFallbacks(New String() {family, "Segoe UI", "Tahoma", "Arial", "Noto Sans", "Noto Sans Arabic"})
                InvalidateTextTheme()
                EnsureCaretVisible(TryGetContext())
                ResetCaretBlink()
                InvalidateVisual()
            End Set
        End Property

        <Browsable(True)>
        Public Overridable Property LatinFontFamily As String
            Get
                Return If(_fontProfile?.LatinFamily, String.Empty)
            End Get
            Set(value As String)
                EnsureFontProfile()
                Dim family As String = If(value, String.Empty).Trim()
                If String.Equals(_fontProfile.LatinFamily, family, StringComparison.Ordinal) Then Exit Property
                _fontProfile.LatinFamily = family
                ' Adds the new Latin family to the fallbacks without resetting the others. The
                ' Arabic and monospace setters below follow the same pattern.
                _fontProfile.AddFallbacks(New String() {family})
                InvalidateTextTheme()
                EnsureCaretVisible(TryGetContext())
                ResetCaretBlink()
                InvalidateVisual()
            End Set
        End Property

        <Browsable(True)>
        Public Overridable Property ArabicFontFamily As String
            Get
                Return If(_fontProfile?.ArabicFamily, String.Empty)
            End Get
            Set(value As String)
                EnsureFontProfile()
                Dim family As String = If(value, String.Empty).Trim()
                If String.Equals(_fontProfile.ArabicFamily, family, StringComparison.Ordinal) Then Exit Property
                _fontProfile.ArabicFamily = family
                _fontProfile.AddFallbacks(New String() {family})
                InvalidateTextTheme()
                EnsureCaretVisible(TryGetContext())
                ResetCaretBlink()
                InvalidateVisual()
            End Set
        End Property

        <Browsable(True)>
        Public Overridable Property MonospaceFontFamily As String
            Get
                Return If(_fontProfile?.MonospaceFamily, String.Empty)
            End Get
            Set(value As String)
                EnsureFontProfile()
                Dim family As String = If(value, String.Empty).Trim()
                If String.Equals(_fontProfile.MonospaceFamily, family, StringComparison.Ordinal) Then Exit Property
                _fontProfile.MonospaceFamily = family
                _fontProfile.AddFallbacks(New String() {family})
                InvalidateTextTheme()
                EnsureCaretVisible(TryGetContext())
                ResetCaretBlink()
                InvalidateVisual()
            End Set
        End Property

        <Browsable(True)>
        Public Overridable Property PreferMonospaceFont As Boolean
            Get
                Return _fontProfile IsNot Nothing AndAlso _fontProfile.PreferMonospace
            End Get
            Set(value As Boolean)
                EnsureFontProfile()
                If _fontProfile.PreferMonospace = value Then Exit Property
                _fontProfile.PreferMonospace = value
                InvalidateTextTheme()
                EnsureCaretVisible(TryGetContext())
                ResetCaretBlink()
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' A size of 0 or less keeps the current TextFontSizeDip, so the method can change only the
        ''' family.
        ''' </summary>
        Public Sub SetTextFont(family As String, Optional sizeDip As Single = 0.0F)
            TextFontFamily = family

            If sizeDip > 0.0F Then TextFontSizeDip = sizeDip
        End Sub

        Public Sub SetTextFontFamilies(defaultFamily As String,
                                       Optional latinFamily As String = Nothing,
                                       Optional arabicFamily As String = Nothing,
                                       Optional monospaceFamily As String = Nothing,
                                       Optional sizeDip As Single = 0.0F)
            ' Replaces the whole profile with a new object, so the reference check in FontProfile
            ' always sees a change and the theme is invalidated.
            FontProfile = DRAVOLIOTextInputFontProfile.CreateCustom(defaultFamily, latinFamily, arabicFamily, monospaceFamily, False)

            If sizeDip > 0.0F Then TextFontSizeDip = sizeDip
        End Sub

        ''' <summary>
        ''' Preset profile methods. Each swaps in a factory-built profile and optionally sets a
        ''' positive size, with the same refresh path as assigning FontProfile.
        ''' </summary>
        Public Sub UseArabicModernFontProfile(Optional sizeDip As Single = 0.0F)
            FontProfile = DRAVOLIOTextInputFontProfile.CreateArabicModern()

            If sizeDip > 0.0F Then TextFontSizeDip = sizeDip
        End Sub

        Public Sub UseArabicReadingFontProfile(Optional sizeDip As Single = 0.0F)
            FontProfile = DRAVOLIOTextInputFontProfile.CreateArabicReading()

            If sizeDip > 0.0F Then TextFontSizeDip = sizeDip
        End Sub

        Public Sub UseArabicClassicFontProfile(Optional sizeDip As Single = 0.0F)
            FontProfile = DRAVOLIOTextInputFontProfile.CreateArabicClassic()

            If sizeDip > 0.0F Then TextFontSizeDip = sizeDip
        End Sub

        Public Sub UseLatinModernFontProfile(Optional sizeDip As Single = 0.0F)
            FontProfile = DRAVOLIOTextInputFontProfile.CreateLatinModern()

            If sizeDip > 0.0F Then TextFontSizeDip = sizeDip
        End Sub

        Public Sub UseLatinSerifFontProfile(Optional sizeDip As Single = 0.0F)
            FontProfile = DRAVOLIOTextInputFontProfile.CreateLatinSerif()

            If sizeDip > 0.0F Then TextFontSizeDip = sizeDip
        End Sub

        Public Sub UseLatinCodeFontProfile(Optional sizeDip As Single = 0.0F)
            FontProfile = DRAVOLIOTextInputFontProfile.CreateLatinCode()

            If sizeDip > 0.0F Then TextFontSizeDip = sizeDip
        End Sub

        Private Sub EnsureFontProfile()
            If _fontProfile Is Nothing Then
                _fontProfile = DRAVOLIOTextInputFontProfile.CreateDefault()
            End If
        End Sub

        ''' <summary>
        ''' The highlighter is passed to the styled renderers at draw time rather than stored in the
        ''' snapshot, so a redraw is enough after it changes.
        ''' </summary>
        <Browsable(False)>
        Public Overridable Property SyntaxHighlighter As IMASTextSyntaxHighlighter
            Get
                Return _syntaxHighlighter
            End Get
            Set(value As IMASTextSyntaxHighlighter)
                If ReferenceEquals(_syntaxHighlighter, value) Then Exit Property
                _syntaxHighlighter = value
                InvalidateVisual()
            End Set
        End Property

        <Browsable(True)>
        Public Overridable Property SyntaxHighlightingEnabled As Boolean
            Get
                Return _syntaxHighlightingEnabled
            End Get
            Set(value As Boolean)
                If _syntaxHighlightingEnabled = value Then Exit Property
                _syntaxHighlightingEnabled = value
                InvalidateVisual()
            End Set
        End Property

        Public Sub UseDefaultFontProfile()
            FontProfile = DRAVOLIOTextInputFontProfile.CreateDefault()
        End Sub

        Public Sub UseArabicFriendlyFontProfile()
            UseArabicModernFontProfile()
        End Sub

        Public Sub UseCodeFontProfile()
            UseLatinCodeFontProfile()
        End Sub

        Public Overridable Property [ReadOnly] As Boolean
            Get
                Return _state.ReadOnly
            End Get
            Set(value As Boolean)
                ' The controller decides whether the flag changed. Only then is a redraw needed,
                ' because read-only changes the text colour.
                If _controller.SetReadOnly(value) Then InvalidateVisual()
            End Set
        End Property

        Public Overridable Property UseSystemPasswordChar As Boolean
            Get
                Return _state.UseSystemPasswordChar
            End Get
            Set(value As Boolean)
                ' Password masking changes the display text and its width. The layout is
                ' invalidated before the caret is scrolled into view, so the new widths are used.
                If _controller.SetUseSystemPasswordChar(value) Then
                    InvalidateTextLayout()
                    ResetCaretBlink()
                    EnsureCaretVisible(TryGetContext())
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Overridable Property PasswordChar As Char
            Get
                Return _state.PasswordChar
            End Get
            Set(value As Char)
                If _controller.SetPasswordChar(value) Then
                    InvalidateTextLayout()
                    ResetCaretBlink()
                    EnsureCaretVisible(TryGetContext())
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Overridable Property MaxLength As Integer
            Get
                Return _state.MaxLength
            End Get
            Set(value As Integer)
                ' Lowering the limit can make the controller truncate the text. TextChanged is
                ' raised only when the stored text actually differs from the saved copy.
                Dim oldText = _state.Text

                If _controller.SetMaxLength(value) Then
                    InvalidateTextLayout()
                    EnsureCaretVisible(TryGetContext())
                    ResetCaretBlink()
                    InvalidateVisual()
                    If Not String.Equals(oldText, _state.Text, StringComparison.Ordinal) Then RaiseTextChanged()
                End If
            End Set
        End Property

        Public ReadOnly Property CaretIndex As Integer
            Get
                Return _state.CaretIndex
            End Get
        End Property

        Public Property SelectionStart As Integer
            Get
                Return _state.SelectionStart
            End Get
            Set(value As Integer)
                ' Setting one part keeps the other part of the current selection. Clamping is left
                ' to the controller.
                SetSelection(value, _state.SelectionLength)
            End Set
        End Property

        Public Property SelectionLength As Integer
            Get
                Return _state.SelectionLength
            End Get
            Set(value As Integer)
                SetSelection(_state.SelectionStart, value)
            End Set
        End Property

        Public ReadOnly Property SelectedText As String
            Get
                Return GetSelectedText()
            End Get
        End Property

        Public Sub FocusText()
            ' Takes focus only when enabled, and restarts the blink so the caret shows at once.
            If Not Enabled Then Return
            If Not HasKeyboardFocus Then RequestFocus()
            ResetCaretBlink()
            InvalidateVisual()
        End Sub

        Public Sub SelectAll()
            _controller.SelectAll()
            EnsureCaretVisible(TryGetContext())
            ResetCaretBlink()
            InvalidateTextLayout()
            InvalidateVisual()
        End Sub

        Public Sub Clear()
            If _controller.Clear() Then
                _controller.ResetScroll()
                ResetCaretBlink()
                InvalidateTextLayout()
                InvalidateVisual()
                RaiseTextChanged()
            End If
        End Sub

        Public Sub AppendText(value As String)
            ' The caret moves to the end and the selection is cleared even when nothing ends up
            ' appended. The inserted text is limited to the remaining capacity after filtering and
            ' normalization.
            _controller.MoveCaretTo(_state.Text.Length, False)
            _controller.ClearSelection()

            Dim inserted = NormalizeIncomingText(value, GetRemainingCapacity())
            If inserted.Length = 0 Then Return

            Dim ctx = TryGetContext()
            If _controller.InsertText(inserted) Then
                EnsureCaretVisible(ctx)
                ResetCaretBlink()
                InvalidateTextLayout()
                InvalidateVisual()
                RaiseTextChanged()
            End If
        End Sub

        Public Sub SetSelection(start As Integer, length As Integer)
            ' The range is passed as given. The controller normalizes it, and the caret is then
            ' scrolled into view.
            _controller.SetSelection(start, length)

            EnsureCaretVisible(TryGetContext())
            ResetCaretBlink()
            InvalidateTextLayout()
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As ThemeContext)
            ' Cancelling clears all pointer flags and always closes any selection gesture, even if
            ' no flag was set.
            MyBase.OnMouseCancel(ctx)

            Dim redraw = False

            If _hover Then
                _hover = False
                redraw = True
            End If

            If _pressed Then
                _pressed = False
                redraw = True
            End If

            If _dragSelecting Then
                _dragSelecting = False
                redraw = True
            End If

            _controller.EndSelectionGesture()

            If redraw Then InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As ThemeContext)
            ' Same cleanup as a pointer cancel, and the caret is also hidden because the host
            ' window lost focus.
            MyBase.OnHostLostFocus(ctx)

            Dim redraw = False

            If _hover Then
                _hover = False
                redraw = True
            End If

            If _pressed Then
                _pressed = False
                redraw = True
            End If

            If _dragSelecting Then
                _dragSelecting = False
                redraw = True
            End If

            _controller.EndSelectionGesture()
            _caret.Hide()

            If redraw Then InvalidateVisual()
        End Sub

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        Protected Overrides Function ExcludeFromPointerRouting() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Restarts the blink so the caret appears at once when focus arrives.
        ''' </summary>
        Protected Overrides Sub OnGotKeyboardFocus()
            MyBase.OnGotKeyboardFocus()
            ResetCaretBlink()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Drops any press or drag and closes the selection gesture. Otherwise a later mouse move
        ''' could keep extending a selection on an unfocused box.
        ''' </summary>
        Protected Overrides Sub OnLostKeyboardFocus()
            MyBase.OnLostKeyboardFocus()
            _pressed = False
            _dragSelecting = False
            _controller.EndSelectionGesture()
            _caret.Hide()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' The height is fixed at 120 in multiline mode and 44 otherwise. The width comes from
        ''' ResolvePreferredLayoutWidth.
        ''' </summary>
        Public Function GetPreferredLayoutSize(context As JalriRex.Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements JalriRex.Composition.IMASLayoutParticipant.GetPreferredLayoutSize
            Dim preferredW = ResolvePreferredLayoutWidth(context)
            Dim preferredH = If(_multiline, 120.0F, 44.0F)

            Return New SKSize(preferredW, preferredH)
        End Function

        Public Function GetMinLayoutSize(context As JalriRex.Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements JalriRex.Composition.IMASLayoutParticipant.GetMinLayoutSize
            If _multiline Then
                Return New SKSize(120.0F, 80.0F)
            End If

            Return New SKSize(80.0F, Math.Max(36.0F, 36.0F))
        End Function

        ''' <summary>
        ''' Starts from the larger of the mode default (240 or 180) and the current width, then caps
        ''' it at a finite positive available width. Example: default 180, current 300 and available
        ''' 250 give 250. Invalid results fall back to the default.
        ''' </summary>
        Private Function ResolvePreferredLayoutWidth(context As JalriRex.Composition.DRAVOLIOLayoutMeasureContext) As Single
            Dim preferredW = If(_multiline, 240.0F, 180.0F)
            Dim currentAvailable As Single = 0.0F

            If Not BoundsLogical.IsEmpty Then
                If BoundsLogical.Width > 0.0F Then
                    currentAvailable = BoundsLogical.Width
                End If
            End If

            Dim width = Math.Max(preferredW, currentAvailable)

            If context IsNot Nothing Then
                If context.AvailableSize.Width > 0.0F Then
                    If Not Single.IsInfinity(context.AvailableSize.Width) Then
                        width = Math.Min(width, context.AvailableSize.Width)
                    End If
                End If
            End If

            If Single.IsNaN(width) OrElse Single.IsInfinity(width) OrElse width <= 0.0F Then
                width = preferredW
            End If

            Return width
        End Function

        Public ReadOnly Property PreferredFocusControl As JalriRex.Controls.ControlsBase Implements JalriRex.Controls.IMASDefaultFocusProvider.PreferredFocusControl
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Always reports success, even when FocusText returns early for a disabled control.
        ''' </summary>
        Public Function FocusDefaultInput() As Boolean Implements JalriRex.Controls.IMASDefaultFocusProvider.FocusDefaultInput
            FocusText()
            Return True
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Each painter is disposed in its own try block, so a failure in one still lets the
            ' other and the base dispose run.
            If disposing Then
                Try
                    _shadow.Dispose()
                Catch ex As Exception
                    JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose))
                End Try

                Try
                    _prims.Dispose()
                Catch ex As Exception
                    JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose))
                End Try

            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
