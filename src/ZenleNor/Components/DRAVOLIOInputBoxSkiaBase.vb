' Implements an abstract Skia-drawn text box that owns a text-input controller and a set of helper
' controllers, and routes pointer, keyboard, text and IME input through them. Each handler asks
' the editing pipeline or the controller for a change and then runs a shared follow-up: invalidate
' the cached layout, scroll the caret into view, restart the caret blink, request a repaint, and
' for edits raise the text-changed event. All editing state is read through _state, which returns
' the controller's State, and every geometry query builds a fresh text paint and layout from the
' current content rectangle. Render draws the shadow, surface, validation marks and subclass icon
' and adornment, then a clipped text layer from a cached snapshot. Multiline mode switches caret
' navigation, scrolling, hit testing and drawing to a paragraph layout.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports ZenleNor.Composition
Imports ZenleNor.Layout
Imports ZenleNor.RuntimeEnvironment
Imports ZenleNor.TextInput
Imports ZenleNor.TextRendering
Imports SkiaSharp

Namespace ZenleNor.Components
    ''' <summary>
    '''   Text-input families are assembled from composable control roles instead
    '''   of one broad inheritance tree.
    '''
    ''' Core state and editing behavior should flow through the shared text-input
    '''   controller, state, and validation APIs so role variants remain
    '''   behavioral adapters only.
    ''' </summary>
    Public MustInherit Class DRAVOLIOInputBoxSkiaBase
        Inherits ZenleNor.Controls.DRAVOLIOControlBase
        Implements ZenleNor.Controls.IMASTextInputControl
        Implements ZenleNor.Controls.IMASDefaultFocusProvider
        Implements ZenleNor.Composition.IMASLayoutParticipant
        Implements ZenleNor.Layout.IMASIntrinsicSizeContract
        ''' <summary>
        ''' Holds the text, caret, selection, scroll offset and read-only and password settings; the
        ''' _state property returns its State, so every read and change of editing state in this
        ''' class goes through this one instance.
        ''' </summary>
        Private ReadOnly _controller As New ZenleNor.TextInput.DRAVOLIOTextInputController()
        ''' <summary>
        ''' Shared by every geometry query: pointer hit tests, caret movement in visual order,
        ''' paragraph layout for multiline navigation and scrolling, and the render snapshot.
        ''' </summary>
        Private ReadOnly _layoutEngine As New ZenleNor.TextInput.DRAVOLIOTextInputLayoutEngine()
        ''' <summary>
        ''' Computes the vertical scroll offset in multiline mode, both to bring the caret into view
        ''' and to keep the offset in range after text or size changes.
        ''' </summary>
        Private ReadOnly _multilineViewport As New ZenleNor.TextInput.DRAVOLIOTextMultilineViewport()
        ''' <summary>
        ''' Owns the caret blink state, the shadow and surface painters and the four text renderers
        ''' chosen in DrawTextLayer; it is disposed in Dispose.
        ''' </summary>
        Private ReadOnly _renderResources As New ZenleNor.TextInput.DRAVOLIOTextInputRenderResources()
        ''' <summary>
        ''' Its Service is mirrored onto _controller.Clipboard in the constructor and in the
        ''' ClipboardService setter, so copy, cut and paste here and clipboard use inside the
        ''' controller share one service.
        ''' </summary>
        Private ReadOnly _clipboardController As New ZenleNor.TextInput.DRAVOLIOTextInputClipboardController()
        ''' <summary>
        ''' Keeps pointer gesture state (hover, pressed, drag-selecting, last click for double-click
        ''' detection), kept apart from the text selection stored in _controller.
        ''' </summary>
        Private ReadOnly _selectionController As New ZenleNor.TextInput.DRAVOLIOTextInputSelectionController()
        ''' <summary>
        ''' Turns key presses, typed text and IME composition commands into pipeline results, using
        ''' the callbacks that CreateTextInputContext builds for each call.
        ''' </summary>
        Private ReadOnly _editingController As New ZenleNor.TextInput.DRAVOLIOTextInputEditingController()
        Private ReadOnly _imeController As New ZenleNor.TextInput.DRAVOLIOTextInputImeController()
        ''' <summary>
        ''' Shown only while the text is empty and the box is unfocused; the Placeholder setter
        ''' turns Nothing into an empty string, which hides it.
        ''' </summary>
        Private _placeholder As String = "Search icons..."
        Private ReadOnly _validationVisuals As New ZenleNor.TextInput.DRAVOLIOTextInputValidationVisualState()
        ''' <summary>
        ''' Invalidated in two ways: layout for text, caret, selection and scroll changes, and theme
        ''' for font and rendering changes; DrawTextLayer reads it through GetOrBuildTextSnapshot.
        ''' </summary>
        Private ReadOnly _layoutCache As New ZenleNor.TextInput.DRAVOLIOTextInputLayoutCache()
        ''' <summary>
        ''' The text paint the cached layout snapshot was built with and draws with while it is
        ''' reused; it is freed when a rebuilt snapshot takes a newer paint, or at dispose.
        ''' </summary>
        Private _snapshotTextPaint As SKPaint
        ''' <summary>
        ''' Carries the multiline flag, word-wrap flag and vertical scroll offset; when its Enabled
        ''' flag is False, all caret, scroll and hit-test paths use the single-line layout instead.
        ''' </summary>
        Private ReadOnly _multilineController As New ZenleNor.TextInput.DRAVOLIOTextInputMultilineController()
        ''' <summary>
        ''' Never left as Nothing by the FontProfile setter; the family setters mutate this object
        ''' in place, so any other holder of the same instance sees those changes.
        ''' </summary>
        Private _fontProfile As ZenleNor.TextInput.DRAVOLIOTextInputFontProfile = ZenleNor.TextInput.DRAVOLIOTextInputFontProfile.CreateDefault()
        ''' <summary>
        ''' Zero means the typography style's own size is kept; a positive value is multiplied by
        ''' the DPI in CreateTextPaint and replaces that size.
        ''' </summary>
        Private _textFontSizeDip As Single
        ''' <summary>
        ''' When True, CreateTextPaint snaps the text size and configures the paint for crisp
        ''' output; the flag is also passed to the layout engine and the cache, so it is part of the
        ''' snapshot key.
        ''' </summary>
        Private _textCrispRendering As Boolean = True
        ''' <summary>
        ''' Used for drawing only when _syntaxHighlightingEnabled is also True; either one alone
        ''' leaves the plain renderers in use.
        ''' </summary>
        Private _syntaxHighlighter As ZenleNor.TextInput.IMASTextSyntaxHighlighter
        Private _syntaxHighlightingEnabled As Boolean

#Region "Constructor / Public State"
        Protected Sub New()
            MyBase.New()
            ' Links the controller to the same clipboard service the clipboard controller holds,
            ' so both see one service from construction on.
            _controller.Clipboard = _clipboardController.Service
        End Sub

        ''' <summary>
        ''' Marks the cached snapshot stale after text, caret, selection or scroll changes so the
        ''' next render rebuilds it.
        ''' </summary>
        Private Sub InvalidateTextLayout()
            _layoutCache.InvalidateLayout()
        End Sub

        ''' <summary>
        ''' Marks the cached snapshot stale after font, size or crisp-rendering changes, which alter
        ''' the paint rather than only the positions.
        ''' </summary>
        Private Sub InvalidateTextTheme()
            _layoutCache.InvalidateTheme()
        End Sub

        ''' <summary>
        ''' Passes the multiline flags, vertical scroll offset and crisp flag along with the
        ''' caller's values, so a change to any of them can lead the cache to rebuild; a reused
        ''' snapshot keeps the paint it was built with, which DrawTextLayer detects by reference.
        ''' </summary>
        Private Function GetOrBuildTextSnapshot(
    state As ZenleNor.TextInput.DRAVOLIOTextInputState,
    layout As ZenleNor.TextInput.DRAVOLIOTextInputLayoutEngine,
    paint As SKPaint,
    contentR As SKRect,
    scrollOffsetPx As Single,
    environmentStamp As ZenleNor.RuntimeEnvironment.DRAVOLIORuntimeEnvironmentStamp) As ZenleNor.TextInput.DRAVOLIOTextInputLayoutSnapshot
            Return _layoutCache.GetOrBuild(
        state,
        layout,
        paint,
        contentR,
        scrollOffsetPx,
        _multilineController.Enabled,
        _multilineController.WordWrap,
        _multilineController.VerticalScrollOffsetPx,
        _textCrispRendering,
        environmentStamp)
        End Function

        ''' <summary>
        ''' False here; when a subclass returns True the left icon slot is subtracted from the
        ''' content inset in MeasureIntrinsicSize and from the legacy content rectangle, and
        ''' DrawLeftIcon is called during Render.
        ''' </summary>
        Protected Overridable ReadOnly Property HasLeftIcon As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Zero means no right accessory; a positive width is reserved in MeasureIntrinsicSize and
        ''' the legacy content rectangle, and DrawRightAdornment is called when the computed
        ''' rectangle is larger than one pixel each way.
        ''' </summary>
        Protected Overridable ReadOnly Property RightReservedWidthDip As Single
            Get
                Return 0.0F
            End Get
        End Property

        ''' <summary>
        '''   Draw any leading icon. Only called when <see cref="HasLeftIcon"/>
        '''   is True. Coordinates are in physical pixels. Icon rect is pre-sized
        '''   to <see cref="DRAVOLIOInputLayoutBase.InputIconSizeDip"/>.
        '''   Override in <see cref="DRAVOLIOInputIconSkiaBox"/> and
        '''   <see cref="DRAVOLIOInputButtonSkiaBox"/> lanes.
        ''' </summary>
        Protected Overridable Sub DrawLeftIcon(canvas As SKCanvas, iconRect As SKRect, dpi As Single)
            ' Default: no icon. Overridden by icon and button lanes.
        End Sub

        ''' <summary>
        '''   Draw the reserved right accessory surface. Only called when
        '''   <see cref="RightReservedWidthDip"/> is greater than zero.
        '''   Coordinates are in physical pixels. The right rect is already
        '''   inset from the bounds so callers should not re-inset.
        '''   Override in <see cref="DRAVOLIOInputButtonSkiaBox"/>.
        ''' </summary>
        Protected Overridable Sub DrawRightAdornment(canvas As SKCanvas, ctx As ZenleNor.Theming.JalriRexContext, rightRect As SKRect, dpi As Single)
            ' Default: no adornment. Overridden by the actionable box lane.
        End Sub

        Protected Overridable ReadOnly Property InteractionKindValue As Integer
            Get
                Return 16
            End Get
        End Property

        ''' <summary>
        ''' Defaults to the controller's read-only flag; a subclass may return True to make the box
        ''' read-only regardless of that flag. It gates cut, paste, Enter in multiline, the editing
        ''' context and the surface and text colour.
        ''' </summary>
        Protected Overridable ReadOnly Property IsReadOnlyBox As Boolean
            Get
                Return _state.ReadOnly
            End Get
        End Property

        ''' <summary>
        ''' Hook applied to assigned, typed and pasted text. For pieces it is called on the text
        ''' before the insertion point both alone and joined with the piece, so an override should
        ''' give a result for the prefix that is a prefix of its result for the whole; otherwise the
        ''' piece is filtered on its own.
        ''' </summary>
        Protected Overridable Function FilterIncomingText(value As String) As String
            Return If(value, String.Empty)
        End Function

        ''' <summary>
        ''' A disabled box always reports None here, so validation colours are not drawn for it even
        ''' when a state is stored.
        ''' </summary>
        Protected Overridable ReadOnly Property EffectiveValidationState As ZenleNor.TextInput.DRAVOLIOTextValidationState
            Get
                If Not Enabled Then Return ZenleNor.TextInput.DRAVOLIOTextValidationState.None
                Return _validationVisuals.State
            End Get
        End Property

        ''' <summary>
        ''' Applies the size intent and returns the same instance so calls can be chained.
        ''' </summary>
        Public Function WithSize(sizeIntent As ZenleNor.Layout.DRAVOLIOSize) As DRAVOLIOInputBoxSkiaBase
            SetSize(sizeIntent)
            Return Me
        End Function

#End Region

#Region "Pointer Interaction Helpers"
        ''' <summary>
        ''' Repaints only when the hover flag actually changes; drag selection is extended only
        ''' while the box has keyboard focus, so a drag that lost focus stops extending.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As ZenleNor.Theming.JalriRexContext, ptPx As SKPoint)
            Dim hovering As Boolean = HitTestPx(ctx, ptPx)
            If _selectionController.SetHover(hovering) Then
                InvalidateVisual()
            End If

            If _selectionController.DragSelecting AndAlso HasKeyboardFocus Then
                HandleDragSelectionMove(ctx, ptPx)
            End If
        End Sub

        ''' <summary>
        ''' Hover and pressed are cleared only if no gesture is running, so leaving the bounds
        ''' during a drag keeps the selection gesture alive.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As ZenleNor.Theming.JalriRexContext)
            If _selectionController.ClearHoverAndPressIfIdle() Then
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Any other button value returns False and leaves the event unhandled; focus is requested
        ''' before the hit test so the caret blink and focus visuals start with this click.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As ZenleNor.Theming.JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If Not Enabled Then Return False
            If button <> &H100000 Then Return False
            If Not HasKeyboardFocus Then RequestFocus()
            ResetCaretBlink()

            Dim idx = GetIndexFromPoint(ctx, ptPx)
            ' The check compares against the click remembered by the previous press; both paths
            ' remember this click, so a third quick click is compared with the second one.
            If IsDoubleClick(ptPx, idx) Then
                ' Ending the pointer gesture here means no drag follows the double click, and the
                ' matching mouse-up finds no gesture and returns False.
                _selectionController.EndPointerGesture()

                Dim changed = _controller.SelectWordAt(idx)
                RememberClick(ptPx, idx)
                If changed Then
                    AfterCaretMove(ctx)
                Else
                    ResetCaretBlink()
                    InvalidateVisual()
                End If
                Return True
            End If

            ' A single click starts a drag gesture in the selection controller and anchors the
            ' selection at the hit index in the text controller; later moves extend from that
            ' anchor.
            _selectionController.BeginTextSelectionGesture()

            Dim selectionChanged = _controller.BeginSelection(idx)
            RememberClick(ptPx, idx)

            If selectionChanged Then
                AfterCaretMove(ctx)
            Else
                ResetCaretBlink()
                InvalidateVisual()
            End If

            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As ZenleNor.Theming.JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> &H100000 Then Return False

            ' Read before EndPointerGesture, which ends the gesture and may clear this flag.
            Dim wasDragSelecting = _selectionController.DragSelecting

            ' When EndPointerGesture returns False, as after the double-click path, the release is
            ' left unhandled.
            If Not _selectionController.EndPointerGesture() Then
                Return False
            End If

            If wasDragSelecting Then
                Dim idx = GetIndexFromPoint(ctx, ptPx)

                Dim selectionChanged As Boolean
                ' Extends the selection to the release point while the controller's gesture is
                ' active; otherwise only the caret moves there.
                If _controller.HasActiveSelectionGesture Then
                    selectionChanged = _controller.ExtendSelectionTo(idx)
                Else
                    selectionChanged = _controller.SetCaret(idx)
                End If

                ' EndSelectionGesture is on the left of OrElse so it always runs; putting
                ' selectionChanged first would skip ending the gesture whenever the selection had
                ' already changed.
                selectionChanged = _controller.EndSelectionGesture() OrElse selectionChanged

                If selectionChanged Then
                    AfterCaretMove(ctx)
                Else
                    ResetCaretBlink()
                    InvalidateVisual()
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Wheel events are claimed only by an enabled multiline box; a single-line box never
        ''' scrolls on the wheel.
        ''' </summary>
        Friend Overrides Function WantsPointerWheel(ctx As ZenleNor.Theming.JalriRexContext, ptPx As SKPoint) As Boolean
            If ctx Is Nothing OrElse Not Enabled Then Return False
            Return _multilineController.Enabled
        End Function

        ''' <summary>
        ''' Runs the same step computation as OnMouseWheel without changing anything and returns
        ''' True only when the clamped offset would move by more than 0.01 px. Example: total height
        ''' 300 px in a 100 px viewport gives a maximum of 200; at offset 200 a negative delta adds
        ''' the step, clamps back to 200 and returns False.
        ''' </summary>
        Friend Overrides Function CanHandlePointerWheel(
    ctx As ZenleNor.Theming.JalriRexContext,
    delta As Integer,
    ptPx As SKPoint) As Boolean
            If Not WantsPointerWheel(ctx, ptPx) Then Return False
            If delta = 0 Then Return False

            Dim contentR = GetContentRectPx(ctx)
            ' Content narrower or shorter than three pixels cannot scroll, so the wheel is not
            ' claimed.
            If contentR.Width <= 2 OrElse contentR.Height <= 2 Then Return False

            Dim paragraphLayout = BuildCurrentParagraphLayout(ctx)
            If paragraphLayout Is Nothing Then Return False

            Dim maxOffset As Single = Math.Max(0.0F, paragraphLayout.TotalHeight - contentR.Height)
            ' Text that fits in the viewport has no scroll range, so the wheel stays with whoever
            ' else wants it.
            If maxOffset <= 0.01F Then Return False

            Dim stepPx As Single = ResolveMultilineWheelStepPx(ctx)
            Dim nextOffset As Single = _multilineController.VerticalScrollOffsetPx

            ' A positive delta scrolls toward the top by lowering the offset and a negative delta
            ' scrolls down; OnMouseWheel uses the same sign rule.
            If delta > 0 Then
                nextOffset -= stepPx
            ElseIf delta < 0 Then
                nextOffset += stepPx
            Else
                Return False
            End If

            ' Clamping to the range 0 to maxOffset mirrors the scroll limits so the answer matches
            ' what a real scroll would do at either edge.
            If nextOffset < 0 Then nextOffset = 0
            If nextOffset > maxOffset Then nextOffset = maxOffset

            Return Math.Abs(nextOffset - _multilineController.VerticalScrollOffsetPx) > 0.01F
        End Function

        ''' <summary>
        ''' Takes focus on any wheel event; in multiline mode it scrolls by three line heights and
        ''' invalidates the layout even when the offset is already at an end.
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(
    ctx As ZenleNor.Theming.JalriRexContext,
    delta As Integer,
    ptPx As SKPoint)
            If Not HasKeyboardFocus Then RequestFocus()

            If _multilineController.Enabled Then
                Dim stepPx = ResolveMultilineWheelStepPx(ctx)

                If delta > 0 Then
                    _multilineController.ScrollVerticalBy(-stepPx)
                ElseIf delta < 0 Then
                    _multilineController.ScrollVerticalBy(stepPx)
                End If

                InvalidateTextLayout()
                InvalidateVisual()
            End If

            ResetCaretBlink()
        End Sub
        ''' <summary>
        ''' One wheel step is three line heights of the current text paint with a floor of 16 px, or
        ''' 48 px when no context or paint is available. Example: a 20 px line height gives 60 px; a
        ''' 5 px line height gives 15, raised to 16.
        ''' </summary>
        Private Function ResolveMultilineWheelStepPx(ctx As ZenleNor.Theming.JalriRexContext) As Single
            Dim lineAdvancePx As Single = 48.0F

            If ctx IsNot Nothing Then
                ' The paint is created only to read font metrics and is disposed when the block
                ' ends.
                Using textPaint = CreateTextPaint(ctx)

                    If textPaint IsNot Nothing Then
                        Dim metrics = ZenleNor.TextRendering.DRAVOLIOTextMetrics.ResolveFontMetrics(textPaint)
                        lineAdvancePx = Math.Max(16.0F, ZenleNor.TextRendering.DRAVOLIOTextMetrics.ResolveLineHeight(metrics, textPaint) * 3.0F)
                    End If
                End Using
            End If

            Return lineAdvancePx
        End Function
        ''' <summary>
        ''' Caret and selection fields are copied into locals first because _state returns live
        ''' controller state, so a comparison after the change needs values taken before it.
        ''' </summary>
        Private Sub HandleDragSelectionMove(ctx As ZenleNor.Theming.JalriRexContext, ptPx As SKPoint)
            If ctx Is Nothing Then Return

            Dim before = _state
            Dim caret = before.CaretIndex
            Dim oldSelectionStart = before.SelectionStart
            Dim oldSelectionLength = before.SelectionLength
            Dim selectionAnchor = before.SelectionAnchor

            Dim idx = GetIndexFromPoint(ctx, ptPx)
            Dim changed = _controller.ExtendSelectionTo(idx)
            ' When the pointer is left or right of the content, the caret follow-up runs even
            ' without a change, so the caret-visibility pass can scroll the line toward the
            ' pointer while it is held outside.
            If changed OrElse IsPointerOutsideContentHorizontally(ctx, ptPx) Then
                AfterCaretMove(ctx)
                Return
            End If

            Dim after = _state
            ' Second change check in case ExtendSelectionTo reports no change while the caret,
            ' selection or anchor did move.
            If caret <> after.CaretIndex OrElse
               oldSelectionStart <> after.SelectionStart OrElse
               oldSelectionLength <> after.SelectionLength OrElse
               selectionAnchor <> after.SelectionAnchor Then
                AfterCaretMove(ctx)
            End If
        End Sub

        ''' <summary>
        ''' Only horizontal position counts; a content width of two pixels or less reports False so
        ''' a collapsed box does not trigger scrolling.
        ''' </summary>
        Private Function IsPointerOutsideContentHorizontally(ctx As ZenleNor.Theming.JalriRexContext, ptPx As SKPoint) As Boolean
            If ctx Is Nothing Then Return False

            Dim contentR = GetContentRectPx(ctx)
            If contentR.Width <= 2 Then
                Return False
            End If

            Return ptPx.X < contentR.Left OrElse ptPx.X > contentR.Right
        End Function
#End Region

#Region "Keyboard Input"
        ''' <summary>
        ''' In multiline mode, Enter without Ctrl, Up, Down, and Home or End without Ctrl are
        ''' handled here with paragraph-aware navigation; every other key, and Ctrl with Home, End
        ''' or Enter, goes to the editing pipeline. Shift and Ctrl are read from the live modifier
        ''' state, not from keyCode.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As ZenleNor.Theming.JalriRexContext, keyCode As Keys) As Boolean
            If _multilineController.Enabled Then
                Dim extend As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift
                Dim ctrl As Boolean = (Control.ModifierKeys And Keys.Control) = Keys.Control

                If keyCode = Keys.Enter AndAlso Not ctrl Then
                    ' A read-only box still consumes Enter: it returns True and repaints with a
                    ' fresh blink but leaves the text unchanged.
                    If IsReadOnlyBox Then
                        HandleConsumedInput()
                        Return True
                    End If
                    ' Only a line feed is inserted, matching NormalizeLineEndings, which turns CR
                    ' and CRLF into LF, so the text holds one line-break form.
                    Dim changed = _controller.InsertText(vbLf)
                    HandleTextMutationResult(ctx, changed)
                    Return True
                End If

                If keyCode = Keys.Up Then
                    HandleCaretMutationResult(ctx, MoveCaretMultilineVertical(ctx, -1, extend))
                    Return True
                ElseIf keyCode = Keys.Down Then
                    HandleCaretMutationResult(ctx, MoveCaretMultilineVertical(ctx, 1, extend))
                    Return True
                ElseIf keyCode = Keys.Home AndAlso Not ctrl Then
                    HandleCaretMutationResult(ctx, MoveCaretMultilineLineEdge(ctx, moveToEnd:=False, extendSelection:=extend))
                    Return True
                ElseIf keyCode = Keys.End AndAlso Not ctrl Then
                    HandleCaretMutationResult(ctx, MoveCaretMultilineLineEdge(ctx, moveToEnd:=True, extendSelection:=extend))
                    Return True
                End If
            End If

            ' The result reports both what changed and whether the key was handled; the handled
            ' flag is returned so unhandled keys can reach other handlers.
            Dim input = _editingController.ProcessKey(CreateTextInputContext(ctx), keyCode, Control.ModifierKeys)
            ApplyInputPipelineResult(ctx, input)
            Return input.Handled
        End Function

        Protected Overrides Function OnTextInput(ctx As ZenleNor.Theming.JalriRexContext, inputText As String) As Boolean
            Dim input = _editingController.ProcessTextInput(CreateTextInputContext(ctx), inputText)
            ApplyInputPipelineResult(ctx, input)
            Return input.Handled
        End Function

        ''' <summary>
        ''' A new context is built for each input event, so the enabled, focus and read-only flags
        ''' are the values at that moment; the callbacks bind back to this instance, and
        ''' MoveVisualCaret also captures the theming context passed in.
        ''' </summary>
        Private Function CreateTextInputContext(ctx As ZenleNor.Theming.JalriRexContext) As ZenleNor.TextInput.DRAVOLIOTextInputContext
            Return New ZenleNor.TextInput.DRAVOLIOTextInputContext() With {
                .Controller = _controller,
                .IsEnabled = Enabled,
                .HasKeyboardFocus = HasKeyboardFocus,
                .IsReadOnly = IsReadOnlyBox,
                .RequestFocus = Sub()
                                    If Not HasKeyboardFocus Then
                                        RequestFocus()
                                    End If
                                End Sub,
                .GetRemainingCapacity = AddressOf GetRemainingCapacity,
                .NormalizeIncomingText = AddressOf NormalizeIncomingText,
                .CopySelection = AddressOf CopySelection,
                .CutSelection = AddressOf CutSelection,
                .PasteClipboard = AddressOf PasteClipboard,
                .MoveVisualCaret = Function(direction, extendSelection) MoveCaretVisual(ctx, direction, extendSelection),
                .BeginComposition = Function(value, start, length) _controller.BeginComposition(value, start, length),
                .UpdateComposition = Function(value, start, length) _controller.UpdateComposition(value, start, length),
                .CommitComposition = Function(value) _controller.CommitComposition(value),
                .CancelComposition = Function() _controller.CancelComposition()
            }
        End Function

        ''' <summary>
        ''' Results that are Nothing or unhandled cause no follow-up; each handled kind maps to one
        ''' follow-up routine, and any other kind is ignored.
        ''' </summary>
        Private Sub ApplyInputPipelineResult(ctx As ZenleNor.Theming.JalriRexContext, result As ZenleNor.TextInput.DRAVOLIOTextInputPipelineResult)
            If result Is Nothing OrElse Not result.Handled Then
                Return
            End If

            Select Case result.Kind
                Case ZenleNor.TextInput.DRAVOLIOTextInputPipelineResultKind.CaretChanged
                    HandleCaretMutationResult(ctx, result.Changed)

                Case ZenleNor.TextInput.DRAVOLIOTextInputPipelineResultKind.TextChanged
                    HandleTextMutationResult(ctx, result.Changed)

                Case ZenleNor.TextInput.DRAVOLIOTextInputPipelineResultKind.Consumed
                    HandleConsumedInput()

                Case ZenleNor.TextInput.DRAVOLIOTextInputPipelineResultKind.VisualChanged
                    HandleCompositionVisualResult(ctx, result.Changed)
            End Select
        End Sub

        ''' <summary>
        ''' Requires an enabled box with a host context; composition commands decoded from the
        ''' message enter the same editing pipeline as keys, and the candidate window point is
        ''' computed only when the IME controller asks for it.
        ''' </summary>
        Public Function ProcessWin32ImeMessage(
    hwnd As IntPtr,
    message As Integer,
    wParam As IntPtr,
    lParam As IntPtr) As Boolean Implements ZenleNor.Controls.IMASTextInputControl.ProcessWin32ImeMessage
            If Not Enabled Then Return False

            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False

            Return _imeController.ProcessWin32Message(
        hwnd,
        message,
        wParam,
        lParam,
        Enabled,
        Function(command) ProcessImeCompositionCommand(ctx, command),
        Function() GetImeCandidatePointPx(ctx))
        End Function
        ''' <summary>
        ''' A Nothing command is rejected before reaching the pipeline, and True is returned only
        ''' for a result that is present and handled.
        ''' </summary>
        Private Function ProcessImeCompositionCommand(
    ctx As ZenleNor.Theming.JalriRexContext,
    command As ZenleNor.TextInput.DRAVOLIOTextCompositionCommand) As Boolean
            If command Is Nothing Then Return False

            Dim result = _editingController.ProcessComposition(CreateTextInputContext(ctx), command)
            ApplyInputPipelineResult(ctx, result)
            Return result IsNot Nothing AndAlso result.Handled
        End Function

        ''' <summary>
        ''' Falls back to the origin when there is no context; otherwise the point is resolved from
        ''' the single-line layout at the current horizontal scroll offset.
        ''' </summary>
        Private Function GetImeCandidatePointPx(ctx As ZenleNor.Theming.JalriRexContext) As SKPoint
            If ctx Is Nothing Then Return New SKPoint(0.0F, 0.0F)

            Dim contentR = GetContentRectPx(ctx)
            Using textPaint = CreateTextPaint(ctx)
                Dim displayText = GetDisplayText()
                Return _imeController.ResolveCandidatePoint(
            ctx,
            contentR,
            textPaint,
            _layoutEngine,
            _state,
            _controller.ScrollOffsetPx,
            displayText,
            ResolveIsRtl(displayText))
            End Using
        End Function

        Private Function GetSelectedText() As String
            Return _state.SelectedText
        End Function

        Private Function CopySelection() As Boolean
            ' Copies the selection held in the current state; the result reports whether anything
            ' was copied.
            Return _clipboardController.CopySelection(_state)
        End Function

        Private Function CutSelection() As Boolean
            ' Passes the read-only flag so the clipboard controller can decline to remove text
            ' from a read-only box.
            Return _clipboardController.CutSelection(_state, _controller, IsReadOnlyBox)
        End Function

        Private Function PasteClipboard() As Boolean
            ' Capacity and normalization are passed as callbacks so they are evaluated against the
            ' state at paste time, after any selection the paste replaces is known.
            Return _clipboardController.PasteClipboard(
        _controller,
        IsReadOnlyBox,
        Function() GetRemainingCapacity(),
        AddressOf NormalizeIncomingText)
        End Function

        ''' <summary>
        ''' Moves in visual order, using the inline layout's next visual caret index, so arrows
        ''' follow on-screen direction in right-to-left text. The change is detected by comparing
        ''' the four caret and selection fields before and after, not from the controller's return
        ''' value.
        ''' </summary>
        Private Function MoveCaretVisual(ctx As ZenleNor.Theming.JalriRexContext, direction As Integer, extendSelection As Boolean) As Boolean
            If ctx Is Nothing Then Return False

            Dim oldCaret = _state.CaretIndex
            Dim oldSelectionStart = _state.SelectionStart
            Dim oldSelectionLength = _state.SelectionLength
            Dim oldAnchor = _state.SelectionAnchor

            Dim contentR = GetContentRectPx(ctx)
            ' A content width of two pixels or less gives no usable layout, so the move is
            ' reported as no change.
            If contentR.Width <= 2 Then Return False

            Using pText = CreateTextPaint(ctx)
                If pText Is Nothing Then Return False

                Dim displayText = GetDisplayText()
                Dim isRtl = ResolveIsRtl(displayText)
                Dim layout = _layoutEngine.BuildInlineLayout(
            contentR,
            pText,
            _controller.ScrollOffsetPx,
            isRtl,
            displayText,
            _textCrispRendering)
                Dim nextIndex = layout.GetNextVisualCaretIndex(_state.CaretIndex, direction)

                If extendSelection Then
                    _controller.ExtendSelectionTo(nextIndex)
                Else
                    _controller.SetCaret(nextIndex)
                End If

                Return oldCaret <> _state.CaretIndex OrElse
               oldSelectionStart <> _state.SelectionStart OrElse
               oldSelectionLength <> _state.SelectionLength OrElse
               oldAnchor <> _state.SelectionAnchor
            End Using
        End Function

        ''' <summary>
        ''' The preferred X is taken from the current caret on every call with a new navigation
        ''' object, so it is not kept between presses; moving through a short line can shift the
        ''' column for the following press.
        ''' </summary>
        Private Function MoveCaretMultilineVertical(ctx As ZenleNor.Theming.JalriRexContext, direction As Integer, extendSelection As Boolean) As Boolean
            If ctx Is Nothing Then Return False

            Dim paragraphLayout = BuildCurrentParagraphLayout(ctx)
            If paragraphLayout Is Nothing Then Return False

            Dim navigation As New DRAVOLIOTextMultilineVisualNavigation()
            Dim currentCaret As Integer = _state.CaretIndex
            Dim preferredX As Single? = navigation.GetPreferredX(paragraphLayout, currentCaret)

            Dim resolvedIndex As Integer
            If direction < 0 Then
                resolvedIndex = navigation.MoveVisualLineUp(paragraphLayout, currentCaret, preferredX)
            Else
                resolvedIndex = navigation.MoveVisualLineDown(paragraphLayout, currentCaret, preferredX)
            End If

            If extendSelection Then
                Return _controller.ExtendSelectionTo(resolvedIndex)
            End If

            Return _controller.SetCaret(resolvedIndex)
        End Function

        ''' <summary>
        ''' Moves to the start or end of the visual line holding the caret, which in wrapped text
        ''' can differ from the start or end of the logical line.
        ''' </summary>
        Private Function MoveCaretMultilineLineEdge(ctx As ZenleNor.Theming.JalriRexContext, moveToEnd As Boolean, extendSelection As Boolean) As Boolean
            If ctx Is Nothing Then Return False

            Dim paragraphLayout = BuildCurrentParagraphLayout(ctx)
            If paragraphLayout Is Nothing Then Return False

            Dim navigation As New DRAVOLIOTextMultilineVisualNavigation()
            Dim resolvedIndex As Integer
            If moveToEnd Then
                resolvedIndex = navigation.MoveToVisualLineEnd(paragraphLayout, _state.CaretIndex)
            Else
                resolvedIndex = navigation.MoveToVisualLineStart(paragraphLayout, _state.CaretIndex)
            End If

            If extendSelection Then
                Return _controller.ExtendSelectionTo(resolvedIndex)
            End If

            Return _controller.SetCaret(resolvedIndex)
        End Function

        ''' <summary>
        ''' Returns Nothing when there is no context, when the content is two pixels or less in
        ''' either direction, or when no paint can be created; callers treat Nothing as "no move" or
        ''' "cannot scroll".
        ''' </summary>
        Private Function BuildCurrentParagraphLayout(ctx As ZenleNor.Theming.JalriRexContext) As ZenleNor.TextInput.DRAVOLIOTextParagraphLayout
            If ctx Is Nothing Then Return Nothing

            Dim contentR = GetContentRectPx(ctx)
            If contentR.Width <= 2 OrElse contentR.Height <= 2 Then Return Nothing

            Using pText = CreateTextPaint(ctx)
                If pText Is Nothing Then Return Nothing

                Return _layoutEngine.BuildParagraphLayout(
            contentR,
            pText,
            GetDisplayText(),
            _multilineController.WordWrap,
            _multilineController.VerticalScrollOffsetPx,
            _multilineController.ResolveHorizontalScrollOffset(_controller.ScrollOffsetPx),
            normalizeLineEndings:=True,
            crispRendering:=True)
            End Using
        End Function

        ''' <summary>
        ''' A changed caret gets the full follow-up including scroll-into-view; an unchanged one
        ''' only restarts the blink and repaints so the key still feels acknowledged.
        ''' </summary>
        Private Sub HandleCaretMutationResult(ctx As ZenleNor.Theming.JalriRexContext, changed As Boolean)
            If changed Then
                AfterCaretMove(ctx)
            Else
                HandleConsumedInput()
            End If
        End Sub

        ''' <summary>
        ''' Only a real change runs the edit follow-up and raises TextChanged; a refused edit, such
        ''' as one blocked by read-only or capacity, is treated as consumed input.
        ''' </summary>
        Private Sub HandleTextMutationResult(ctx As ZenleNor.Theming.JalriRexContext, changed As Boolean)
            If changed Then
                AfterTextEdit(ctx, True)
            Else
                HandleConsumedInput()
            End If
        End Sub

        Private Sub HandleConsumedInput()
            ResetCaretBlink()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' The layout is invalidated only when the composition visuals changed, but the box always
        ''' repaints so the blink reset shows.
        ''' </summary>
        Private Sub HandleCompositionVisualResult(ctx As ZenleNor.Theming.JalriRexContext, changed As Boolean)
            ResetCaretBlink()

            If changed Then
                InvalidateTextLayout()
            End If

            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' The layout is invalidated before EnsureCaretVisible, which may then change the scroll
        ''' offset and invalidate again, so the next render uses both the new caret and the new
        ''' scroll.
        ''' </summary>
        Private Sub AfterCaretMove(ctx As ZenleNor.Theming.JalriRexContext)
            InvalidateTextLayout()
            EnsureCaretVisible(ctx)
            ResetCaretBlink()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' With changed False nothing happens, including no TextChanged event; the callers in this
        ''' class pass True.
        ''' </summary>
        Private Sub AfterTextEdit(ctx As ZenleNor.Theming.JalriRexContext, changed As Boolean)
            If changed Then
                InvalidateTextLayout()
                EnsureCaretVisible(ctx)
                ResetCaretBlink()
                InvalidateVisual()
                RaiseTextChanged()
            End If
        End Sub

#End Region

#Region "TextInput - Public Text API"
        ''' <summary>
        ''' The setter filters, normalizes line breaks for the current mode and cuts to MaxLength
        ''' before comparing. Example: single-line with MaxLength 5 and value "ab" CRLF "cdefg"
        ''' gives "abcdefg", then "abcde"; no event is raised when that equals the current text or
        ''' the controller reports no change.
        ''' </summary>
        <Browsable(True)>
        Public Overridable Property Text As String
            Get
                Return _state.Text
            End Get
            Set(value As String)
                Dim normalized As String = NormalizeAssignedText(value)
                If Not String.Equals(_state.Text, normalized, StringComparison.Ordinal) AndAlso _controller.SetText(normalized) Then
                    InvalidateTextLayout()
                    EnsureCaretVisible(TryGetContext())
                    ResetCaretBlink()
                    InvalidateVisual()
                    RaiseTextChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Internal injection point for non-public composite/test consumers.
        ''' Public app-facing API for clipboard is exposed from DRAVOLIOControlBase.
        ''' </summary>
        Friend Property ClipboardService As ZenleNor.Services.IMASClipboardService
            Get
                Return _clipboardController.Service
            End Get
            Set(value As ZenleNor.Services.IMASClipboardService)
                ' The controller is given the clipboard controller's Service after assignment,
                ' keeping the two in step as the constructor does.
                _clipboardController.Service = value
                _controller.Clipboard = _clipboardController.Service
            End Set
        End Property

        ''' <summary>
        ''' Changing the placeholder only repaints, because it is drawn directly by
        ''' DrawPlaceholderIfNeeded and is not part of the cached snapshot.
        ''' </summary>
        Public Overridable Property Placeholder As String
            Get
                Return _placeholder
            End Get
            Set(value As String)
                Dim v As String = If(value, "")
                If Not String.Equals(_placeholder, v, StringComparison.Ordinal) Then
                    _placeholder = v
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Validation changes only repaint; they affect the surface marks drawn by
        ''' DrawValidationIndicator, not the text layout.
        ''' </summary>
        <Browsable(True)>
        Public Overridable Property ValidationState As ZenleNor.TextInput.DRAVOLIOTextValidationState
            Get
                Return _validationVisuals.State
            End Get
            Set(value As ZenleNor.TextInput.DRAVOLIOTextValidationState)
                If _validationVisuals.State <> value Then
                    _validationVisuals.State = value
                    InvalidateVisual()
                End If
            End Set
        End Property

        <Browsable(True)>
        Public Overridable Property ValidationMessage As String
            Get
                Return _validationVisuals.Message
            End Get
            Set(value As String)
                Dim v As String = If(value, String.Empty)
                If Not String.Equals(_validationVisuals.Message, v, StringComparison.Ordinal) Then
                    _validationVisuals.Message = v
                    InvalidateVisual()
                End If
            End Set
        End Property

        <Browsable(True)>
        Public Overridable Property ShowValidationIndicator As Boolean
            Get
                Return _validationVisuals.ShowIndicator
            End Get
            Set(value As Boolean)
                If _validationVisuals.ShowIndicator <> value Then
                    _validationVisuals.ShowIndicator = value
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Sub ClearValidation()
            ' Clear and SetValidation report whether anything changed, so repeated calls with the
            ' same values cause no repaint.
            If _validationVisuals.Clear() Then
                InvalidateVisual()
            End If
        End Sub

        Public Sub SetValidation(state As ZenleNor.TextInput.DRAVOLIOTextValidationState, Optional message As String = Nothing)
            If _validationVisuals.SetValidation(state, message) Then
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Toggling the mode invalidates the layout and re-runs caret visibility, since the scroll
        ''' model switches between horizontal and vertical.
        ''' </summary>
        <Browsable(True)>
        Public Overridable Property Multiline As Boolean
            Get
                Return _multilineController.Enabled
            End Get
            Set(value As Boolean)
                If _multilineController.SetEnabled(value) Then
                    InvalidateTextLayout()
                    EnsureCaretVisible(TryGetContext())
                    ResetCaretBlink()
                    InvalidateVisual()
                End If
            End Set
        End Property

        <Browsable(True)>
        Public Overridable Property MultilineWordWrap As Boolean
            Get
                Return _multilineController.WordWrap
            End Get
            Set(value As Boolean)
                If _multilineController.SetWordWrap(value) Then
                    InvalidateTextLayout()
                    EnsureCaretVisible(TryGetContext())
                    ResetCaretBlink()
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Internal typography profile surfaced through the text-input control family.
        ''' Public app-facing API for font configuration is exposed from DRAVOLIOControlBase.
        ''' </summary>
        <Browsable(False)>
        Friend Overridable Property FontProfile As ZenleNor.TextInput.DRAVOLIOTextInputFontProfile
            Get
                Return _fontProfile
            End Get
            Set(value As ZenleNor.TextInput.DRAVOLIOTextInputFontProfile)
                ' The comparison is by reference, so assigning the same profile object after
                ' mutating it does not invalidate; Nothing is replaced with a new default profile.
                If Not ReferenceEquals(_fontProfile, value) Then
                    _fontProfile = If(value, ZenleNor.TextInput.DRAVOLIOTextInputFontProfile.CreateDefault())
                    InvalidateTextTheme()
                    EnsureCaretVisible(TryGetContext())
                    ResetCaretBlink()
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Logical DIP size for text shaping. Zero means "use the control
        ''' family's contextual default" from the enclosing theme.
        ''' </summary>
        <Browsable(True)>
        Public Overridable Property TextFontSizeDip As Single
            Get
                Return _textFontSizeDip
            End Get
            Set(value As Single)
                ' NaN and infinity become 0 and negatives are raised to 0, so invalid input falls
                ' back to the theme size; changes under 0.01 DIP are ignored, so 12.004 after 12.0
                ' does nothing.
                Dim resolved As Single = If(Single.IsNaN(value) OrElse Single.IsInfinity(value), 0.0F, value)
                If resolved < 0.0F Then resolved = 0.0F

                If Math.Abs(_textFontSizeDip - resolved) < 0.01F Then Exit Property

                _textFontSizeDip = resolved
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
                ' Only the paint and snapshot change, so the theme cache is invalidated and the
                ' box repaints without a caret-visibility pass.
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
                ' Makes sure a profile exists before it is mutated in place below.
                EnsureFontProfile()

                ' Surrounding whitespace is trimmed and Nothing becomes an empty family name,
                ' which is then stored as is.
                Dim family As String = If(value, String.Empty).Trim()
                If String.Equals(_fontProfile.DefaultFamily, family, StringComparison.Ordinal) Then Exit Property

                ' Setting the general family also sets the Latin and Arabic families, turns off
                ' the monospace preference and rebuilds the fallback chain with this family first,
                ' so it overrides earlier per-script choices.
                _fontProfile.DefaultFamily = family
                _fontProfile.LatinFamily = family
                _fontProfile.ArabicFamily = family
                _fontProfile.PreferMonospace = False
                _fontProfile.ResetFallbacks(family, "Segoe UI", "Tahoma", "Arial", "Noto Sans", "Noto Sans Arabic")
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
                ' Appends the family to the existing fallbacks rather than resetting them, so
                ' families set earlier stay available for other scripts.
                _fontProfile.AddFallbacks(family)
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
                _fontProfile.AddFallbacks(family)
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
                _fontProfile.AddFallbacks(family)
                InvalidateTextTheme()
                EnsureCaretVisible(TryGetContext())
                ResetCaretBlink()
                InvalidateVisual()
            End Set
        End Property

        <Browsable(True)>
        Public Overridable Property PreferMonospaceFont As Boolean
            Get
                ' Reports False when there is no profile, so reading never fails even before
                ' EnsureFontProfile has run.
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
        ''' A size of zero or less leaves the current size unchanged, so this method cannot reset an
        ''' explicit size to the theme default.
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
            ' Builds a new profile and assigns it through FontProfile, which triggers the theme
            ' invalidation and repaint; the monospace preference starts off.
            FontProfile = ZenleNor.TextInput.DRAVOLIOTextInputFontProfile.CreateCustom(
            defaultFamily,
            latinFamily,
            arabicFamily,
            monospaceFamily,
            preferMonospace:=False)
            If sizeDip > 0.0F Then TextFontSizeDip = sizeDip
        End Sub

        Public Sub UseArabicModernFontProfile(Optional sizeDip As Single = 0.0F)
            ' Each preset replaces the whole profile through FontProfile, discarding family
            ' changes made by the property setters; a positive size is applied afterward.
            FontProfile = ZenleNor.TextInput.DRAVOLIOTextInputFontProfile.CreateArabicModern()
            If sizeDip > 0.0F Then TextFontSizeDip = sizeDip
        End Sub

        Public Sub UseArabicReadingFontProfile(Optional sizeDip As Single = 0.0F)
            FontProfile = ZenleNor.TextInput.DRAVOLIOTextInputFontProfile.CreateArabicReading()
            If sizeDip > 0.0F Then TextFontSizeDip = sizeDip
        End Sub

        Public Sub UseArabicClassicFontProfile(Optional sizeDip As Single = 0.0F)
            FontProfile = ZenleNor.TextInput.DRAVOLIOTextInputFontProfile.CreateArabicClassic()
            If sizeDip > 0.0F Then TextFontSizeDip = sizeDip
        End Sub

        Public Sub UseLatinModernFontProfile(Optional sizeDip As Single = 0.0F)
            FontProfile = ZenleNor.TextInput.DRAVOLIOTextInputFontProfile.CreateLatinModern()
            If sizeDip > 0.0F Then TextFontSizeDip = sizeDip
        End Sub

        Public Sub UseLatinSerifFontProfile(Optional sizeDip As Single = 0.0F)
            FontProfile = ZenleNor.TextInput.DRAVOLIOTextInputFontProfile.CreateLatinSerif()
            If sizeDip > 0.0F Then TextFontSizeDip = sizeDip
        End Sub

        Public Sub UseLatinCodeFontProfile(Optional sizeDip As Single = 0.0F)
            FontProfile = ZenleNor.TextInput.DRAVOLIOTextInputFontProfile.CreateLatinCode()
            If sizeDip > 0.0F Then TextFontSizeDip = sizeDip
        End Sub

        Private Sub EnsureFontProfile()
            If _fontProfile Is Nothing Then
                _fontProfile = ZenleNor.TextInput.DRAVOLIOTextInputFontProfile.CreateDefault()
            End If
        End Sub

        ''' <summary>
        ''' Only a repaint is requested, because the highlighter is handed to the styled renderers
        ''' at draw time rather than stored in the cached snapshot.
        ''' </summary>
        <Browsable(False)>
        Friend Overridable Property SyntaxHighlighter As ZenleNor.TextInput.IMASTextSyntaxHighlighter
            Get
                Return _syntaxHighlighter
            End Get
            Set(value As ZenleNor.TextInput.IMASTextSyntaxHighlighter)
                If Not ReferenceEquals(_syntaxHighlighter, value) Then
                    _syntaxHighlighter = value
                    InvalidateVisual()
                End If
            End Set
        End Property

        <Browsable(True)>
        Public Overridable Property SyntaxHighlightingEnabled As Boolean
            Get
                Return _syntaxHighlightingEnabled
            End Get
            Set(value As Boolean)
                ' Switching highlighting picks between the styled and plain renderers in
                ' DrawTextLayer and needs only a repaint.
                If _syntaxHighlightingEnabled <> value Then
                    _syntaxHighlightingEnabled = value
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Sub UseDefaultFontProfile()
            FontProfile = ZenleNor.TextInput.DRAVOLIOTextInputFontProfile.CreateDefault()
        End Sub

        Public Sub UseArabicFriendlyFontProfile()
            UseArabicModernFontProfile(0.0F)
        End Sub

        Public Sub UseCodeFontProfile()
            UseLatinCodeFontProfile(0.0F)
        End Sub

        Public Overridable Property [ReadOnly] As Boolean
            Get
                Return _state.ReadOnly
            End Get
            Set(v As Boolean)
                ' The read-only change affects text colour and surface drawing but not glyph
                ' positions, so only a repaint follows.
                If _controller.SetReadOnly(v) Then InvalidateVisual()
            End Set
        End Property

#End Region

        Public Overridable Property UseSystemPasswordChar As Boolean
            Get
                Return _state.UseSystemPasswordChar
            End Get
            Set(v As Boolean)
                ' Password masking changes the display text and its width, so the layout is
                ' invalidated and the caret is brought back into view.
                If _controller.SetUseSystemPasswordChar(v) Then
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
            Set(v As Char)
                ' A different mask character can change glyph widths, so the same follow-up as
                ' UseSystemPasswordChar runs.
                If _controller.SetPasswordChar(v) Then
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
            Set(v As Integer)
                ' The old text is captured first because the controller may shorten the current
                ' text to the new limit; TextChanged is raised only when the text really differs.
                Dim old As String = _state.Text
                Dim changed = _controller.SetMaxLength(v)
                If changed Then
                    InvalidateTextLayout()
                    EnsureCaretVisible(TryGetContext())
                    ResetCaretBlink()
                    InvalidateVisual()
                    If Not String.Equals(old, _state.Text, StringComparison.Ordinal) Then RaiseTextChanged()
                End If
            End Set
        End Property

#Region "TextInput - Public Read Only API"

        Public ReadOnly Property CaretIndex As Integer
            Get
                Return _state.CaretIndex
            End Get
        End Property

        ''' <summary>
        ''' Setting the start keeps the current length and setting the length keeps the current
        ''' start; both go through SetSelection and its follow-up.
        ''' </summary>
        Public Property SelectionStart As Integer
            Get
                Return _state.SelectionStart
            End Get
            Set(value As Integer)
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

        ''' <summary>
        ''' A disabled box is left alone; otherwise focus is requested if missing and the caret
        ''' blink restarts.
        ''' </summary>
        Public Sub FocusText()
            If Not Enabled Then Exit Sub
            If Not HasKeyboardFocus Then RequestFocus()
            ResetCaretBlink()
            InvalidateVisual()
        End Sub

#End Region

        Public Sub SelectAll()
            ' The layout is invalidated and the box repainted on every call, whether or not the
            ' selection changed.
            _controller.SelectAll()
            EnsureCaretVisible(TryGetContext())
            ResetCaretBlink()
            InvalidateTextLayout()
            InvalidateVisual()
        End Sub

        Public Sub Clear()
            ' Nothing happens for text that is already empty; otherwise the scroll is reset to the
            ' start, so no caret-visibility pass is needed, and TextChanged is raised.
            If Not _controller.Clear() Then Exit Sub
            _controller.ResetScroll()
            ResetCaretBlink()
            InvalidateTextLayout()
            InvalidateVisual()
            RaiseTextChanged()
        End Sub

        Public Sub AppendText(value As String)
            ' The caret moves to the end and the selection is cleared before normalizing, even
            ' when nothing is appended afterward; this makes the filter's prefix the whole text
            ' and keeps the append from replacing a selection.
            _controller.MoveCaretTo(_state.Text.Length, False)
            _controller.ClearSelection()
            ' Text is filtered and cut to the remaining capacity; with 2 characters of room,
            ' "hello" becomes "he", and with no room nothing is appended.
            Dim normalized As String = NormalizeIncomingText(value, GetRemainingCapacity())
            If normalized.Length = 0 Then Exit Sub

            Dim ctx = TryGetContext()
            Dim changed = _controller.InsertText(normalized)
            If Not changed Then Exit Sub

            EnsureCaretVisible(ctx)
            ResetCaretBlink()
            InvalidateTextLayout()
            InvalidateVisual()
            RaiseTextChanged()
        End Sub

        Public Sub SetSelection(start As Integer, length As Integer)
            ' The controller applies the range; the follow-up scrolls to the caret and repaints
            ' unconditionally.
            _controller.SetSelection(start, length)
            EnsureCaretVisible(TryGetContext())
            ResetCaretBlink()
            InvalidateTextLayout()
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As ZenleNor.Theming.JalriRexContext)
            MyBase.OnMouseCancel(ctx)
            ' Pointer state is cancelled and the controller's gesture ended, so a later release or
            ' move cannot keep extending a cancelled selection.
            Dim stateChanged = _selectionController.CancelPointerState()

            _controller.EndSelectionGesture()
            If stateChanged Then InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As ZenleNor.Theming.JalriRexContext)
            MyBase.OnHostLostFocus(ctx)
            Dim stateChanged = _selectionController.CancelPointerState()

            _controller.EndSelectionGesture()
            ' Losing host focus also hides the caret at once instead of waiting for the next blink
            ' update.
            _renderResources.Caret.Hide()
            If stateChanged Then InvalidateVisual()
        End Sub

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        Protected Overrides Function ExcludeFromPointerRouting() As Boolean
            Return False
        End Function

        Protected Overrides Sub OnGotKeyboardFocus()
            MyBase.OnGotKeyboardFocus()
            ResetCaretBlink()
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnLostKeyboardFocus()
            MyBase.OnLostKeyboardFocus()
            ' Focus gesture state is cleared and the caret hidden; the box repaints without a
            ' condition so the focus visuals are removed.
            _selectionController.ClearFocusGestureState()

            _controller.EndSelectionGesture()
            _renderResources.Caret.Hide()
            InvalidateVisual()
        End Sub

        Public ReadOnly Property PreferredFocusControl As ZenleNor.Controls.DRAVOLIOControlBase Implements ZenleNor.Controls.IMASDefaultFocusProvider.PreferredFocusControl
            Get
                Return Me
            End Get
        End Property

        Public Function FocusDefaultInput() As Boolean Implements ZenleNor.Controls.IMASDefaultFocusProvider.FocusDefaultInput
            FocusText()
            Return True
        End Function

        ''' <summary>
        ''' Frees the render resources and the paint retained by the latest snapshot, which
        ''' DrawTextLayer keeps alive between frames.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                _renderResources.Dispose()
                If _snapshotTextPaint IsNot Nothing Then _snapshotTextPaint.Dispose()
            End If

            MyBase.Dispose(disposing)
        End Sub

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements ZenleNor.Composition.IMASLayoutParticipant.GetPreferredLayoutSize
            ' Both layout sizes come from the same intrinsic measurement using the control's own
            ' size intent.
            Return MeasureIntrinsicSize(CreateSizeContextFromLayoutContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements ZenleNor.Composition.IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContextFromLayoutContext(context), SizeIntent).MinSize
        End Function

        Private Shared Function CreateSizeContextFromLayoutContext(context As DRAVOLIOLayoutMeasureContext) As ZenleNor.Layout.DRAVOLIOSizeContext
            ' Without a layout context the measurement uses the default context that EnsureContext
            ' builds for Nothing.
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return New ZenleNor.Layout.DRAVOLIOSizeContext(context.AvailableSize)
        End Function

        ''' <summary>
        ''' Desired and minimum sizes depend only on the available size and the multiline flag, not
        ''' on the text; the maximum is unbounded, and the icon and right accessory widths enter
        ''' only as content inset.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(
    context As ZenleNor.Layout.DRAVOLIOSizeContext,
    intent As ZenleNor.Layout.DRAVOLIOSize) As ZenleNor.Layout.DRAVOLIOSizeResult Implements ZenleNor.Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim measureContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim isMultiline As Boolean = _multilineController.Enabled
            Dim desired = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTextInputDesiredSize(measureContext.AvailableSize, isMultiline)

            Dim minimum = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTextInputMinimumSize(isMultiline)
            Dim contentInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateTextInputContentInset(HasLeftIcon, RightReservedWidthDip)

            Return DRAVOLIOSizeResolver.FromMeasured(
        desired,
        minimum,
        New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
        intent,
        measureContext,
        contentInset:=contentInset,
        visualOverflowInset:=DRAVOLIOIntrinsicControlSizeMetrics.InputVisualOverflowInset,
        hitOverflowInset:=DRAVOLIOIntrinsicControlSizeMetrics.CreateVerticalTouchHitOverflowInset(desired, measureContext.Density))
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As ZenleNor.Theming.JalriRexContext, pixelBounds As SKRect)
            ' Nothing is drawn without a canvas and context or when the bounds are one pixel or
            ' smaller in either direction.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1 OrElse pixelBounds.Height <= 1 Then Return

            ' The contract is resolved by runtime type on every frame; ResolveContractOrThrow
            ' throws when none is registered for the type.
            Dim inputContract = ResolveInputContract()
            If inputContract Is Nothing Then Return

            ZenleNor.Architecture.DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(
        "DRAVOLIOInputBoxSkiaBase",
        inputContract,
        Me.GetType(),
        ZenleNor.Architecture.DRAVOLIORenderLayer.Surface,
        ZenleNor.Architecture.DRAVOLIORenderLayer.Shadow,
        ZenleNor.Architecture.DRAVOLIORenderLayer.Text,
        ZenleNor.Architecture.DRAVOLIORenderLayer.Focus,
        ZenleNor.Architecture.DRAVOLIORenderLayer.Hover,
        ZenleNor.Architecture.DRAVOLIORenderLayer.Pressed,
        ZenleNor.Architecture.DRAVOLIORenderLayer.Border).RequireAnyLayer(
        ZenleNor.Architecture.DRAVOLIORenderLayer.Surface,
        ZenleNor.Architecture.DRAVOLIORenderLayer.Shadow,
        ZenleNor.Architecture.DRAVOLIORenderLayer.Text,
        ZenleNor.Architecture.DRAVOLIORenderLayer.Focus,
        ZenleNor.Architecture.DRAVOLIORenderLayer.Hover,
        ZenleNor.Architecture.DRAVOLIORenderLayer.Pressed,
        ZenleNor.Architecture.DRAVOLIORenderLayer.Border)

            ' Caret blink is animation housekeeping, not a layer command.  It
            ' must not operate inside the component render contract scope even
            ' though the contract itself creates and disposes an architecture
            ' render scope for this input-family render method.
            UpdateCaretBlink()

            Dim dpi = ZenleNor.General.PixelSnap.SafeDpi(ctx.Dpi)

            Dim th = ctx.InputTheme
            ' Without an input theme the frame stops after the blink update, leaving the surface
            ' undrawn.
            If th Is Nothing Then Return

            Dim hasFocus = HasKeyboardFocus
            Dim isDisabled = Not Enabled

            ' DRAVOLIOInputBox coordinate-space strategy
            ' -------------------------------------
            ' The declarative layout slot owns the logical control bounds that
            ' participate in layout, hit testing, Render(canvas, ctx, pixelBounds),
            ' and coordinate mapping with the host/owner surface.
            '
            ' The input face itself is deliberately drawn inside an inset
            ' focus-ring path shell.  The shell absorbs the Focus layer and keeps
            ' the ring away from layout inflation, while keeping text-input rows
            ' visually aligned with the other input surfaces.
            '
            ' Therefore surface rendering, text rendering, validation dots, icons,
            ' adornments, caret, selection, and IME/composition anchors all derive
            ' from this same inset pixelBounds.
            Dim ringMetrics = ZenleNor.General.DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi)
            Dim baseRect = ZenleNor.General.DRAVOLIOSurfaceInteractionRing.SnapBaseRect(pixelBounds, ringMetrics)
            ' The inset shell can collapse on tiny bounds, in which case nothing is drawn.
            If baseRect.Width <= 1 OrElse baseRect.Height <= 1 Then Return
            ' The layered shadow needs an enabled box and a theme foundation surface; disabled
            ' boxes are drawn flat.
            If Not isDisabled AndAlso ctx.Theme IsNot Nothing AndAlso
               ZenleNor.Theming.DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Surface IsNot Nothing Then
                _renderResources.Shadow.DrawLayeredShadow(
            canvas,
            baseRect,
            inputContract,
            dpi,
            ZenleNor.Theming.DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Surface)
            End If

            ' Hover and pressed come from the pointer gesture state, and read-only changes the
            ' surface look, so these flags have to be current before this call.
            _renderResources.Surface.DrawInputSurface(
        canvas, ctx, baseRect, dpi,
        _selectionController.Hover, _selectionController.Pressed, hasFocus, isDisabled,
        inputContract, IsReadOnlyBox)

            ' Validation marks are drawn on the base rectangle before icons and text, so those
            ' draw over them.
            DrawValidationIndicator(canvas, ctx, baseRect, dpi, hasFocus, isDisabled)

            ' Left icon — delegated to subclass
            If HasLeftIcon Then
                Dim iconRect = InputLayoutPrimitives.ComputeInputIconSlotRect(baseRect, dpi)
                DrawLeftIcon(canvas, iconRect, dpi)
            End If

            ' Right accessory — delegated to subclass
            If RightReservedWidthDip > 0.0F Then
                Dim rightRect = InputLayoutPrimitives.ComputeInputRightAccessoryRect(baseRect, dpi, RightReservedWidthDip)
                If rightRect.Width > 1.0F AndAlso rightRect.Height > 1.0F Then
                    DrawRightAdornment(canvas, ctx, rightRect, dpi)
                End If
            End If

            ' Text content area
            Dim contentR = GetContentRectPx(ctx)
            ' The text area comes from GetContentRectPx rather than baseRect, so it follows the
            ' layout slot when one is present.
            If contentR.Width <= 2 OrElse contentR.Height <= 2 Then Return
            DrawTextLayer(canvas, ctx, th, contentR, dpi, hasFocus, isDisabled)
        End Sub

        Private Function ResolveInputContract() As ZenleNor.Architecture.DRAVOLIOResolvedComponentContract
            Return ZenleNor.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(Me.GetType())
        End Function

        Private Sub DrawTextLayer(
    canvas As SKCanvas,
    ctx As ZenleNor.Theming.JalriRexContext,
    th As ZenleNor.Theming.IMASInputTheme,
    contentR As SKRect,
    dpi As Single,
    hasFocus As Boolean,
    isDisabled As Boolean)
            ' Guards the same conditions as Render so the method can be called on its own.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse th Is Nothing Then Return
            If contentR.Width <= 2 OrElse contentR.Height <= 2 Then Return

            ' A new paint is built every frame; below it is either kept as the snapshot paint or
            ' disposed.
            Dim pText = CreateTextPaint(ctx)

            If pText Is Nothing Then Return

            Dim displayText = GetDisplayText()
            Dim isRtl = ResolveIsRtl(displayText)
            ' The stamp includes text direction and the theme context, so switching between
            ' left-to-right and right-to-left text or changing theme leads to a snapshot rebuild.
            Dim environmentStamp = ZenleNor.RuntimeEnvironment.DRAVOLIORuntimeEnvironmentStampBuilder.
        FromThemeContextAndTextDirection(ctx, isRtl).Build()

            ' Scroll is clamped before the snapshot is built, because clamping can change the
            ' vertical offset and invalidate the layout used below.
            EnsureScrollInRange(contentR, pText, displayText, isRtl)

            ' The clip is undone in Finally, so an exception in a renderer cannot leave the canvas
            ' clipped for later controls.
            Dim saved = canvas.Save()
            Try
                canvas.ClipRect(contentR, SKClipOperation.Intersect, antialias:=False)

                Dim snapshot = GetOrBuildTextSnapshot(_state, _layoutEngine, pText, contentR, _controller.ScrollOffsetPx, environmentStamp)
                ' A reused snapshot keeps its own paint, so the new one is disposed; a rebuilt
                ' snapshot took the new paint, so the previously kept one is disposed and the new
                ' one is held until the next rebuild or Dispose.
                If snapshot.Paint IsNot pText Then
                    pText.Dispose()
                Else
                    If _snapshotTextPaint IsNot Nothing Then _snapshotTextPaint.Dispose()
                    _snapshotTextPaint = pText
                End If
                ' The placeholder is drawn under the renderer, which still runs so the caret can
                ' appear in an empty box.
                If String.IsNullOrEmpty(snapshot.DisplayText) Then
                    DrawPlaceholderIfNeeded(canvas, ctx, th, contentR, dpi, hasFocus)
                End If

                ' Multiline drawing needs a paragraph layout in the snapshot; without one the
                ' single-line renderers below are used.
                If _multilineController.Enabled AndAlso snapshot.ParagraphLayout IsNot Nothing Then
                    If _syntaxHighlightingEnabled AndAlso _syntaxHighlighter IsNot Nothing Then
                        _renderResources.MultilineStyledRenderer.DrawFromSnapshot(
                    canvas,
                    snapshot,
                    th,
                    hasFocus AndAlso _renderResources.Caret.IsVisible,
                    _syntaxHighlighter,
                    _fontProfile)
                    Else
                        _renderResources.MultilineRenderer.DrawFromSnapshot(
                    canvas,
                    snapshot,
                    th,
                    hasFocus AndAlso _renderResources.Caret.IsVisible)
                    End If
                    Return
                End If

                If _syntaxHighlightingEnabled AndAlso _syntaxHighlighter IsNot Nothing Then
                    _renderResources.StyledRenderer.DrawFromSnapshot(
                canvas,
                snapshot,
                th,
                hasFocus AndAlso _renderResources.Caret.IsVisible,
                _syntaxHighlighter,
                _fontProfile)
                Else
                    _renderResources.SingleLineRenderer.DrawFromSnapshot(
                canvas,
                snapshot,
                th,
                hasFocus AndAlso _renderResources.Caret.IsVisible)
                End If
            Finally
                canvas.RestoreToCount(saved)
            End Try
        End Sub

        Private Sub DrawPlaceholderIfNeeded(
            canvas As SKCanvas,
            ctx As ZenleNor.Theming.JalriRexContext,
            th As ZenleNor.Theming.IMASInputTheme,
            contentR As SKRect,
            dpi As Single,
            hasFocus As Boolean)
            ' A focused box hides the placeholder so only the caret shows in an empty field.
            If hasFocus OrElse String.IsNullOrEmpty(_placeholder) Then Return

            Dim isRtlPh As Boolean
            ' A failure to detect direction is swallowed and the placeholder is aligned left, so a
            ' shaping error never stops the frame.
            Try
                isRtlPh = ZenleNor.TextRendering.DRAVOLIOShapedText.IsRtl(_placeholder)
            Catch ex As System.Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
                isRtlPh = False
            End Try

            ZenleNor.Values.TypographyTextPrimitives.DrawSingleLineText(
    canvas, ctx, _placeholder, contentR, dpi,
    ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.FieldPlaceholder,
    th.Text.Placeholder,
    If(isRtlPh, Values.TypographyTextPrimitives.TextAlign.Right, Values.TypographyTextPrimitives.TextAlign.Left),
    truncateWithEllipsis:=False)

        End Sub

        Private Sub DrawValidationIndicator(
            canvas As SKCanvas,
            ctx As ZenleNor.Theming.JalriRexContext,
            bounds As SKRect,
            dpi As Single,
            hasFocus As Boolean,
            isDisabled As Boolean)
            ' Nothing is drawn while disabled, when the indicator is switched off, or for state
            ' None.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If isDisabled OrElse Not _validationVisuals.ShowIndicator Then Return

            Dim state = EffectiveValidationState
            If state = DRAVOLIOTextValidationState.None Then Return
            If bounds.Width <= 2 OrElse bounds.Height <= 2 Then Return

            Dim color = ResolveValidationColor(ctx, state)
            ' The bar is 2.25 DIP high when focused and 1.65 DIP otherwise, at least one pixel,
            ' and inset 6 DIP on each side. Example: at DPI 1.5 and focused it is 3.375 px high
            ' with 9 px insets.
            Dim strokeWidthPx = If(hasFocus, 2.25F, 1.65F) * ZenleNor.General.PixelSnap.SafeDpi(dpi)
            strokeWidthPx = Math.Max(1.0F, strokeWidthPx)

            Dim insetPx = 6.0F * dpi
            Dim indicatorRect As New SKRect(
            bounds.Left + insetPx,
            bounds.Bottom - strokeWidthPx,
            bounds.Right - insetPx,
            bounds.Bottom)

            ' On a box narrower than the two insets the bar has no width and is skipped.
            If indicatorRect.Right <= indicatorRect.Left Then Return

            Using p As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = color
        }
                canvas.DrawRoundRect(indicatorRect, strokeWidthPx, strokeWidthPx, p)
            End Using

            ' Only Error and Warning add a corner dot; Success and Information show the bar alone.
            If state = DRAVOLIOTextValidationState.Error OrElse state = DRAVOLIOTextValidationState.Warning Then
                DrawValidationDot(canvas, bounds, dpi, color)
            End If
        End Sub

        ''' <summary>
        ''' The dot sits 10 DIP in from the top-right corner with a radius of 2.4 DIP and at least 2
        ''' px. Example: at DPI 2 the centre is 20 px from the right and top edges with radius 4.8
        ''' px.
        ''' </summary>
        Private Shared Sub DrawValidationDot(
    canvas As SKCanvas,
    bounds As SKRect,
    dpi As Single,
    color As SKColor)
            Dim safeDpi = ZenleNor.General.PixelSnap.SafeDpi(dpi)
            Dim radius = Math.Max(2.0F, 2.4F * safeDpi)

            Dim cx = bounds.Right - (10.0F * safeDpi)
            Dim cy = bounds.Top + (10.0F * safeDpi)

            ' A box too small to hold the dot inside its bounds skips it.
            If cx <= bounds.Left OrElse cy >= bounds.Bottom Then Return

            Using p As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = color
        }
                canvas.DrawCircle(cx, cy, radius, p)
            End Using
        End Sub

        Private Shared Function ResolveValidationColor(
            ctx As ZenleNor.Theming.JalriRexContext,
            state As ZenleNor.TextInput.DRAVOLIOTextValidationState) As SKColor
            ' Without a semantic theme every state is transparent, so the bar and dot are drawn
            ' invisibly.
            If ctx Is Nothing OrElse ctx.SemanticTheme Is Nothing Then Return SKColors.Transparent

            Select Case state
                Case ZenleNor.TextInput.DRAVOLIOTextValidationState.Success
                    Return ctx.SemanticTheme.Success.WithAlpha(230)
                Case ZenleNor.TextInput.DRAVOLIOTextValidationState.Warning
                    Return ctx.SemanticTheme.Warning.WithAlpha(235)
                Case ZenleNor.TextInput.DRAVOLIOTextValidationState.Error
                    Return ctx.SemanticTheme.Danger.WithAlpha(235)
                Case ZenleNor.TextInput.DRAVOLIOTextValidationState.Information
                    Return ctx.SemanticTheme.Info.WithAlpha(220)
                Case Else
                    Return SKColors.Transparent
            End Select
        End Function

        ''' <summary>
        ''' Returns index 0 when there is no context or paint, placing the caret at the start;
        ''' multiline mode hit-tests against the wrapped paragraph with both scroll offsets.
        ''' </summary>
        Private Function GetIndexFromPoint(ctx As ZenleNor.Theming.JalriRexContext, ptPx As SKPoint) As Integer
            If ctx Is Nothing Then Return 0

            Dim contentR = GetContentRectPx(ctx)
            Using pText = CreateTextPaint(ctx)
                If pText Is Nothing Then Return 0
                Dim displayText = GetDisplayText()

                If _multilineController.Enabled Then
                    Return _layoutEngine.GetMultilineIndexFromPoint(
                contentR,
                pText,
                ptPx,
                displayText,
                _multilineController.WordWrap,
                _multilineController.VerticalScrollOffsetPx,
                _multilineController.ResolveHorizontalScrollOffset(_controller.ScrollOffsetPx),
                _textCrispRendering)
                End If

                Dim isRtl = ResolveIsRtl(displayText)
                Return _layoutEngine.GetIndexFromPoint(contentR, pText, _controller.ScrollOffsetPx, ptPx, isRtl, displayText, _textCrispRendering)
            End Using
        End Function

        Private Function GetCaretX(contentR As SKRect, pText As SKPaint, isRtl As Boolean, drawText As String) As Single
            Return _layoutEngine.GetCaretX(contentR, pText, _controller.ScrollOffsetPx, _state.CaretIndex, isRtl, drawText, _textCrispRendering)
        End Function

        Private Function GetCaretXForIndex(contentR As SKRect, pText As SKPaint, index As Integer, isRtl As Boolean, drawText As String) As Single
            Return _layoutEngine.GetCaretXForIndex(contentR, pText, _controller.ScrollOffsetPx, index, isRtl, drawText, _textCrispRendering)
        End Function

        ''' <summary>
        ''' A content width of two pixels or less resets the scroll, since no caret position can be
        ''' shown; multiline adjusts only the vertical offset and invalidates the layout when it
        ''' moves, while single-line lets the controller adjust its horizontal offset.
        ''' </summary>
        Private Sub EnsureCaretVisible(ctx As ZenleNor.Theming.JalriRexContext)
            If ctx Is Nothing Then Return

            Dim contentR = GetContentRectPx(ctx)
            If contentR.Width <= 2 Then
                _controller.ResetScroll()
                Return
            End If

            Using pText = CreateTextPaint(ctx)
                If pText Is Nothing Then Return

                Dim displayText = GetDisplayText()
                If _multilineController.Enabled Then
                    Dim paragraphLayout = _layoutEngine.BuildParagraphLayout(
                        contentR,
                        pText,
                        displayText,
                        _multilineController.WordWrap,
                        _multilineController.VerticalScrollOffsetPx,
                        _multilineController.ResolveHorizontalScrollOffset(_controller.ScrollOffsetPx),
                        normalizeLineEndings:=True,
                        crispRendering:=_textCrispRendering)
                    Dim resolvedVerticalScroll = _multilineViewport.EnsureCaretVisible(
                        contentR,
                        paragraphLayout,
                        _state.CaretIndex,
                        _multilineController.VerticalScrollOffsetPx)
                    If _multilineController.SetVerticalScrollOffset(resolvedVerticalScroll) Then
                        InvalidateTextLayout()
                    End If
                    Return
                End If

                Dim isRtl = ResolveIsRtl(displayText)
                _controller.EnsureCaretVisible(
                _layoutEngine,
                contentR,
                pText,
                isRtl,
                displayText,
                _textCrispRendering)
            End Using
        End Sub

        ''' <summary>
        ''' Unlike EnsureCaretVisible this keeps the offset valid without chasing the caret, so
        ''' Render can call it each frame without undoing a wheel scroll.
        ''' </summary>
        Private Sub EnsureScrollInRange(contentR As SKRect, pText As SKPaint, drawText As String, isRtl As Boolean)
            If _multilineController.Enabled Then
                Dim paragraphLayout = _layoutEngine.BuildParagraphLayout(
                    contentR,
                    pText,
                    drawText,
                    _multilineController.WordWrap,
                    _multilineController.VerticalScrollOffsetPx,
                    _multilineController.ResolveHorizontalScrollOffset(_controller.ScrollOffsetPx),
                    normalizeLineEndings:=True,
                    crispRendering:=_textCrispRendering)
                Dim resolvedVerticalScroll = _multilineViewport.EnsureScrollInRange(
                    contentR,
                    paragraphLayout,
                    _multilineController.VerticalScrollOffsetPx)
                If _multilineController.SetVerticalScrollOffset(resolvedVerticalScroll) Then
                    InvalidateTextLayout()
                End If
                Return
            End If

            _controller.EnsureScrollInRange(_layoutEngine, contentR, pText, isRtl, drawText)
        End Sub

        Private Function IsDoubleClick(ptPx As SKPoint, idx As Integer) As Boolean
            Return _selectionController.IsDoubleClick(ptPx, idx)
        End Function

        Private Sub RememberClick(ptPx As SKPoint, idx As Integer)
            _selectionController.RememberClick(ptPx, idx)
        End Sub

        Private Function NormalizeAssignedText(value As String) As String
            ' A MaxLength of zero or less means no cut here; otherwise the normalized text is cut
            ' to that many characters.
            Dim normalized = NormalizeTextForInputMode(FilterIncomingText(If(value, String.Empty)))
            If _state.MaxLength > 0 AndAlso normalized.Length > _state.MaxLength Then
                normalized = normalized.Substring(0, _state.MaxLength)
            End If

            Return normalized
        End Function

        Private Function NormalizeIncomingText(value As String, allowedSpace As Integer) As String
            ' The filter sees the text before the insertion point as well, so whole-text rules (one
            ' decimal separator, a leading minus) also hold for typed and pasted pieces.
            Dim head = _state.Text.Substring(0, Math.Min(_state.Text.Length, If(_state.SelectionLength > 0, _state.SelectionStart, _state.CaretIndex)))
            ' The head is the text before the selection start, or before the caret when nothing is
            ' selected, so a selection's own text is not part of the prefix it replaces.
            Dim filteredHead = FilterIncomingText(head)
            Dim filtered = FilterIncomingText(head & If(value, String.Empty))
            ' Example with a filter that keeps one decimal separator: head "1.5" and piece ".2"
            ' filter to "1.52", which starts with "1.5", so the piece becomes "2"; when the
            ' filtered whole does not start with the filtered head, the piece is filtered alone.
            Dim piece = If(filtered.StartsWith(filteredHead, StringComparison.Ordinal), filtered.Substring(filteredHead.Length), FilterIncomingText(If(value, String.Empty)))
            Dim normalized = NormalizeTextForInputMode(piece)

            ' Capacity is applied last, after filtering and line-break normalization, so only the
            ' characters that survive count against it.
            If allowedSpace <= 0 Then Return ""
            If normalized.Length > allowedSpace Then normalized = normalized.Substring(0, allowedSpace)
            Return normalized
        End Function

        Private Function GetRemainingCapacity() As Integer
            Return _state.GetRemainingCapacity()
        End Function

        Private Function GetDisplayText() As String
            Return _state.DisplayText
        End Function

        Private Function GetContentRectPx(ctx As ZenleNor.Theming.JalriRexContext) As SKRect
            ' The context must not be Nothing here; every caller checks that first. The slot
            ' rectangle wins when it is larger than one pixel each way.
            Dim dpi = ZenleNor.General.PixelSnap.SafeDpi(ctx.Dpi)
            Dim slotRectPx = ResolveSlotContentRectPx(ctx, dpi)
            If slotRectPx.Width > 1 AndAlso slotRectPx.Height > 1 Then
                Return slotRectPx
            End If

            ' Legacy safety path for reused/non-scene drawing contexts.
            Return ResolveLegacyContentRectPx(ctx, dpi)
        End Function

        ''' <summary>
        ''' Converts the slot's logical content bounds to pixels and removes the focus-ring inset
        ''' from every side. Example: a 200 by 40 slot at DPI 1.5 is 300 by 60 px; a 3 px inset
        ''' leaves 294 by 54 px, then half-pixel snapped.
        ''' </summary>
        Private Function ResolveSlotContentRectPx(ctx As ZenleNor.Theming.JalriRexContext, dpi As Single) As SKRect
            Dim slotContentLogical = GetLayoutContentBoundsLogicalInternal()
            If slotContentLogical.IsEmpty OrElse slotContentLogical.Width <= 1 OrElse slotContentLogical.Height <= 1 Then
                Return SKRect.Empty
            End If

            Dim slotContentPx = New SKRect(
        slotContentLogical.Left * dpi,
        slotContentLogical.Top * dpi,
        slotContentLogical.Right * dpi,
        slotContentLogical.Bottom * dpi)

            Dim ringMetrics = ZenleNor.General.DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi)
            Dim focusInset = Math.Max(0.0F, ringMetrics.RingPathInsetPx)
            Dim contentMinusRing = New SKRect(
        slotContentPx.Left + focusInset,
        slotContentPx.Top + focusInset,
        slotContentPx.Right - focusInset,
        slotContentPx.Bottom - focusInset)
            If contentMinusRing.Width <= 1 OrElse contentMinusRing.Height <= 1 Then
                Return SKRect.Empty
            End If

            ' Declarative text-input slots already contain the control chrome;
            ' only the focus-ring inset is removed here.
            Return ZenleNor.General.PixelSnap.SnapRectHalf(contentMinusRing)
        End Function

        ''' <summary>
        ''' Without a slot the pixel bounds are inset by the ring shell and then by the icon and
        ''' right accessory reservations.
        ''' </summary>
        Private Function ResolveLegacyContentRectPx(ctx As ZenleNor.Theming.JalriRexContext, dpi As Single) As SKRect
            Dim legacyRect = GetPixelBounds(ctx)
            Dim ringMetrics = ZenleNor.General.DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi)
            Return InputLayoutPrimitives.ComputeInputContentRect(
        ZenleNor.General.DRAVOLIOSurfaceInteractionRing.SnapBaseRect(legacyRect, ringMetrics), dpi,
        HasLeftIcon, RightReservedWidthDip)
        End Function

        ''' <summary>
        ''' The caller owns the returned paint and must dispose it; colour comes from the enabled
        ''' and read-only state, the profile may choose families from the text, an explicit size
        ''' replaces the style size, and crisp mode snaps the final size. Example: 14 DIP at DPI
        ''' 1.25 gives 17.5 px before snapping.
        ''' </summary>
        Private Function CreateTextPaint(ctx As ZenleNor.Theming.JalriRexContext) As SKPaint
            If ctx Is Nothing OrElse ctx.Typography Is Nothing OrElse ctx.InputTheme Is Nothing Then Return Nothing

            Dim textColor = ResolveTextColor(
            ctx.InputTheme,
            Not Enabled,
            IsReadOnlyBox,
            _state.Text)

            Dim pText = ctx.Typography.CreatePaint(ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.FieldText, textColor)
            If pText Is Nothing Then Return Nothing

            If _fontProfile IsNot Nothing Then
                _fontProfile.ApplyToPaint(pText, _state.Text)
            End If

            If _textFontSizeDip > 0.0F Then
                Dim scale As Single = ZenleNor.General.PixelSnap.SafeDpi(ctx.Dpi)
                pText.TextSize = Math.Max(1.0F, _textFontSizeDip * scale)
            End If

            If _textCrispRendering Then
                pText.TextSize = ZenleNor.TextInput.DRAVOLIOTextCrispRendering.SnapTextSize(pText.TextSize)
                ZenleNor.TextInput.DRAVOLIOTextCrispRendering.ConfigurePaint(pText)
            End If

            Return pText
        End Function

        ''' <summary>
        ''' A shaping failure is swallowed and treated as left-to-right, so layout and hit testing
        ''' keep working.
        ''' </summary>
        Private Shared Function ResolveIsRtl(value As String) As Boolean
            Try
                Return ZenleNor.TextRendering.DRAVOLIOShapedText.IsRtl(value)
            Catch ex As System.Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Multiline keeps line breaks in one form, while single-line removes them, so pasted
        ''' multi-line text joins into one line.
        ''' </summary>
        Private Function NormalizeTextForInputMode(value As String) As String
            If _multilineController.Enabled Then
                Return NormalizeLineEndings(value)
            End If

            Return NormalizeSingleLine(value)
        End Function

        Private Shared Function NormalizeLineEndings(value As String) As String
            ' CRLF is replaced first so each pair becomes a single LF instead of two; "a" CRLF "b"
            ' CR "c" becomes "a" LF "b" LF "c".
            Return (If(value, String.Empty)).Replace(ChrW(13) & ChrW(10), ChrW(10)).Replace(ChrW(13), ChrW(10))
        End Function

        Private Shared Function NormalizeSingleLine(value As String) As String
            ' Breaks are removed without adding a space, so "a" CRLF "b" becomes "ab".
            Return (If(value, "")).Replace(ChrW(13) & ChrW(10), "").Replace(ChrW(13), "").Replace(ChrW(10), "")
        End Function

        Private Sub ClampCaretAndSelection()
            _controller.ClampState()
        End Sub

        Private Function ResolveTextColor(th As ZenleNor.Theming.IMASInputTheme,
                                          isDisabled As Boolean,
                                          isReadOnly As Boolean,
                                          rawText As String) As SKColor
            ' Disabled takes precedence over read-only, which takes precedence over normal;
            ' without a theme the colour is black.
            If th Is Nothing Then Return SKColors.Black

            If isDisabled Then Return th.Text.Disabled
            If isReadOnly Then Return th.Text.ReadOnlyText

            Return th.Text.Normal
        End Function

        ''' <summary>
        ''' Returns Nothing when no host is attached or the host call throws; callers such as
        ''' EnsureCaretVisible then skip their work.
        ''' </summary>
        Protected Function TryGetContext() As ZenleNor.Theming.JalriRexContext
            If Not HasHost OrElse Host Is Nothing Then Return Nothing
            Try
                Return Host.TryGetContext()
            Catch ex As System.Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex)
                Return Nothing
            End Try
        End Function
        ' ---------------------------------
        ' Caret Blink
        ' ---------------------------------
        Private Sub ResetCaretBlink()
            ' Restarts the blink cycle so the caret shows at once after any input.
            _renderResources.Caret.Reset()
        End Sub

        Private Sub UpdateCaretBlink()
            ' Called at the start of Render; a repaint is requested only when the blink phase
            ' changes.
            If _renderResources.Caret.Update(HasKeyboardFocus) Then
                InvalidateVisual()
            End If
        End Sub

        ' ---------------------------------
        ' TextInput - State Adapter
        ' ---------------------------------
        Private ReadOnly Property _state As ZenleNor.TextInput.DRAVOLIOTextInputState
            Get
                ' A property rather than a field, so each read returns the controller's current
                ' State; code that compares before and after copies the values it needs into
                ' locals.
                Return _controller.State
            End Get
        End Property

        ' ---------------------------------
        ' Debug Validation
        ' ---------------------------------
        <System.Diagnostics.Conditional("DEBUG")>
        Private Sub ValidateUIContract()
            If _controller Is Nothing Then Return
        End Sub
    End Class

End Namespace
