' Implements text editing, drawing and placement for the in-place rename editor. The editing
' methods change the shared rename fields: text, caret index, selection start and selection
' length. They clamp every index to the current text length, clear the last error and request a
' repaint. Drawing resolves the editor rectangle from the current view mode's item geometry and
' caches it for the mouse handler's hit test. It then paints fill, border, selection, text and
' caret in that order. The geometry helpers recompute row and tile positions from the last
' viewport and scroll offset rather than from stored per-item rectangles.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Behaviors
Imports ZenleNor.Components.ListPopup
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.TextRendering
Imports ZenleNor.Values
Imports ZenleNor.Theming

Namespace ZenleNor.Components

Partial Public NotInheritable Class DRAVOLIOListView

#Region " Inline Rename Editing "

    ''' <summary>
    ''' Selects only the base name of file-like text. For "report.txt", GetExtension returns ".txt"
    ''' (4 characters), so 6 of the 10 characters are selected and the caret sits at 6. A name that
    ''' is only an extension, such as ".config", has an extension as long as the text, so the whole
    ''' text stays selected. If GetExtension throws, the whole text is selected.
    ''' </summary>
    Private Sub SelectInlineRenameInitialText(selectNameWithoutExtension As Boolean)
        Dim selectionLength As Integer = _inlineRenameText.Length

        If selectNameWithoutExtension AndAlso selectionLength > 0 Then
            Try
                Dim extension As String = System.IO.Path.GetExtension(_inlineRenameText)
                If Not String.IsNullOrEmpty(extension) AndAlso extension.Length < _inlineRenameText.Length Then
                    selectionLength = _inlineRenameText.Length - extension.Length
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, "SelectInlineRenameInitialText", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\List\ListView\InlineRename\DRAVOLIOListView.InlineRename.Editing.vb", 31)
                selectionLength = _inlineRenameText.Length
            End Try
        End If

        SelectInlineRenameRange(0, selectionLength)
        _inlineRenameCaretIndex = selectionLength
    End Sub

    ''' <summary>
    ''' Clamps the start into 0..length and the length to the characters that remain, so an
    ''' out-of-range request shrinks instead of throwing. An empty result is stored as start -1,
    ''' which HasInlineRenameSelection treats as no selection. The caret always ends at the range
    ''' end: range (2, 10) on "abcdef" becomes start 2, length 2... no, length 4, with the caret at
    ''' 6.
    ''' </summary>
    Private Sub SelectInlineRenameRange(start As Integer, length As Integer)
        Dim textLength As Integer = (If(_inlineRenameText, String.Empty)).Length
        Dim cleanStart As Integer = Math.Max(0, Math.Min(textLength, start))
        Dim cleanLength As Integer = Math.Max(0, Math.Min(textLength - cleanStart, length))

        If cleanLength <= 0 Then
            _inlineRenameSelectionStart = -1
            _inlineRenameSelectionLength = 0
        Else
            _inlineRenameSelectionStart = cleanStart
            _inlineRenameSelectionLength = cleanLength
        End If

        _inlineRenameCaretIndex = cleanStart + cleanLength
    End Sub

    Private Sub ClearInlineRenameSelection()
        _inlineRenameSelectionStart = -1
        _inlineRenameSelectionLength = 0
    End Sub

    ''' <summary>
    ''' Both conditions are needed. Start 0 with length 0 is the plain caret state, not a selection.
    ''' </summary>
    Private Function HasInlineRenameSelection() As Boolean
        Return _inlineRenameSelectionStart >= 0 AndAlso _inlineRenameSelectionLength > 0
    End Function

    ''' <summary>
    ''' The delta is relative to the caret, not to the selection edges. So Left without Shift drops
    ''' the selection and moves one step from the caret.
    ''' </summary>
    Private Sub MoveInlineRenameCaret(delta As Integer, extendSelection As Boolean)
        SetInlineRenameCaret(_inlineRenameCaretIndex + delta, extendSelection)
    End Sub

    ''' <summary>
    ''' Without Shift, the caret is clamped and any selection is dropped. With Shift, the selection
    ''' is rebuilt from an anchor to the new caret. SelectInlineRenameRange moves the caret to the
    ''' range end, so the caret is reassigned afterwards to keep it on the moving side. With anchor
    ''' 4 and target 1, the range becomes 1..4 and the caret is put back at 1.
    ''' </summary>
    Private Sub SetInlineRenameCaret(index As Integer, extendSelection As Boolean)
        Dim textLength As Integer = (If(_inlineRenameText, String.Empty)).Length
        Dim cleanIndex As Integer = Math.Max(0, Math.Min(textLength, index))

        If extendSelection Then
            ' The anchor is the selection end opposite the caret when a selection exists, otherwise
            ' the caret. In "abcdef" with the caret at 2, two Shift+Right steps select 2 to 4 and
            ' leave the caret at 4.
            Dim anchor As Integer = If(HasInlineRenameSelection(), If(_inlineRenameCaretIndex = _inlineRenameSelectionStart, _inlineRenameSelectionStart + _inlineRenameSelectionLength, _inlineRenameSelectionStart), _inlineRenameCaretIndex)
            Dim selectionStart As Integer = Math.Min(anchor, cleanIndex)
            Dim selectionEnd As Integer = Math.Max(anchor, cleanIndex)
            SelectInlineRenameRange(selectionStart, selectionEnd - selectionStart)
            _inlineRenameCaretIndex = cleanIndex
        Else
            _inlineRenameCaretIndex = cleanIndex
            ClearInlineRenameSelection()
        End If

        ' Any caret movement clears the pending error, which also turns the editor border back
        ' from the error color.
        _inlineRenameLastErrorText = String.Empty
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Uses the editor rectangle cached by the last draw, inset by the same text padding used for
    ''' painting, so clicks map to the positions where the text was drawn. Dpi falls back to 1 when
    ''' there is no context.
    ''' </summary>
    Private Sub MoveInlineRenameCaretFromPoint(ctx As JalriRexContext, ptPx As SKPoint)
        Dim textRect As SKRect = ResolveInlineRenameTextRectPx(_inlineRenameEditorRectPx, PixelSnap.SafeDpi(If(ctx Is Nothing, 1.0F, ctx.Dpi)))
        Dim index As Integer = ResolveInlineRenameIndexFromX(ctx, textRect, ptPx.X)
        SetInlineRenameCaret(index, False)
    End Sub

    ''' <summary>
    ''' With no selection the value is inserted at the caret; otherwise it replaces the selected
    ''' range. Both bounds are clamped again because the text may have changed since the selection
    ''' was stored. Replacing "cd" (start 2, length 2) in "abcdef" with "X" gives "abXef" with the
    ''' caret at 3.
    ''' </summary>
    Private Sub ReplaceInlineRenameSelection(value As String)
        Dim insertText As String = If(value, String.Empty)
        Dim currentText As String = If(_inlineRenameText, String.Empty)
        Dim replaceStart As Integer = _inlineRenameCaretIndex
        Dim replaceLength As Integer = 0

        If HasInlineRenameSelection() Then
            replaceStart = _inlineRenameSelectionStart
            replaceLength = _inlineRenameSelectionLength
        End If

        replaceStart = Math.Max(0, Math.Min(currentText.Length, replaceStart))
        replaceLength = Math.Max(0, Math.Min(currentText.Length - replaceStart, replaceLength))

        _inlineRenameText = currentText.
            Remove(replaceStart, replaceLength).
            Insert(replaceStart, insertText)
        _inlineRenameCaretIndex = replaceStart + insertText.Length
        ClearInlineRenameSelection()
        _inlineRenameLastErrorText = String.Empty
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Removes the character before the caret. The caret is first clamped to the text length, so a
    ''' caret beyond the end still removes the last character. A caret at 0 or an empty text leaves
    ''' everything unchanged.
    ''' </summary>
    Private Sub BackspaceInlineRenameText()
        If HasInlineRenameSelection() Then
            ReplaceInlineRenameSelection(String.Empty)
            Return
        End If

        Dim currentText As String = If(_inlineRenameText, String.Empty)
        If _inlineRenameCaretIndex <= 0 OrElse currentText.Length <= 0 Then
            Return
        End If

        Dim caretIndex As Integer = Math.Min(currentText.Length, _inlineRenameCaretIndex)
        _inlineRenameText = currentText.Remove(caretIndex - 1, 1)
        _inlineRenameCaretIndex = caretIndex - 1
        _inlineRenameLastErrorText = String.Empty
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Forward delete removes the character at the caret and leaves the caret where it is. At or
    ''' past the end of the text nothing happens.
    ''' </summary>
    Private Sub DeleteInlineRenameText()
        If HasInlineRenameSelection() Then
            ReplaceInlineRenameSelection(String.Empty)
            Return
        End If

        Dim currentText As String = If(_inlineRenameText, String.Empty)
        If _inlineRenameCaretIndex < 0 OrElse _inlineRenameCaretIndex >= currentText.Length Then
            Return
        End If

        _inlineRenameText = currentText.Remove(_inlineRenameCaretIndex, 1)
        _inlineRenameLastErrorText = String.Empty
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Only the clamped selected substring is copied. With no selection, copy and cut do nothing;
    ''' the whole text is never copied implicitly.
    ''' </summary>
    Private Sub CopyInlineRenameSelectionToClipboard(cutSelection As Boolean)
        If Not HasInlineRenameSelection() Then
            Return
        End If

        Dim currentText As String = If(_inlineRenameText, String.Empty)
        Dim selectionStart As Integer = Math.Max(0, Math.Min(currentText.Length, _inlineRenameSelectionStart))
        Dim selectionLength As Integer = Math.Max(0, Math.Min(currentText.Length - selectionStart, _inlineRenameSelectionLength))

        If selectionLength <= 0 Then
            Return
        End If

        ' Clipboard access throws when the clipboard is busy or the thread is not STA. The error
        ' is swallowed and editing continues, and a cut then leaves the text in place.
        Try
            Clipboard.SetText(currentText.Substring(selectionStart, selectionLength), TextDataFormat.UnicodeText)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex, Nothing, "CopyInlineRenameSelectionToClipboard", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\List\ListView\InlineRename\DRAVOLIOListView.InlineRename.Editing.vb", 156)
            Return
        End Try

        If cutSelection Then
            ReplaceInlineRenameSelection(String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Line breaks are stripped so multi-line clipboard content is pasted as one line, for example
    ''' "a", CR, LF, "b" becomes "ab". Content that is empty or contains only line breaks leaves the
    ''' text untouched. Every clipboard failure is swallowed.
    ''' </summary>
    Private Sub PasteInlineRenameTextFromClipboard()
        Try
            If Not Clipboard.ContainsText(TextDataFormat.UnicodeText) Then
                Return
            End If

            Dim clipboardText As String = Clipboard.GetText(TextDataFormat.UnicodeText)
            If String.IsNullOrEmpty(clipboardText) Then
                Return
            End If

            clipboardText = clipboardText.
                Replace(vbCr, String.Empty).
                Replace(vbLf, String.Empty)
            If clipboardText.Length <= 0 Then
                Return
            End If

            ReplaceInlineRenameSelection(clipboardText)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex, Nothing, "PasteInlineRenameTextFromClipboard", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\List\ListView\InlineRename\DRAVOLIOListView.InlineRename.Editing.vb", 176)
        End Try
    End Sub

#End Region

#Region " Inline Rename Rendering "

    ''' <summary>
    ''' Draws nothing when no rename is active, when the edited index no longer exists, or when the
    ''' resolved rectangle is 2 px or less in either direction. The normalized rectangle is stored
    ''' before the theme check, so mouse hit testing still works even if painting stops for a
    ''' missing theme. Theme groups that lack a surface, brand or semantic colors fall back to fixed
    ''' colors.
    ''' </summary>
    Private Sub DrawInlineRenameEditor(canvas As SKCanvas, ctx As JalriRexContext, dpi As Single)
        If Not _inlineRenameActive OrElse canvas Is Nothing OrElse ctx Is Nothing Then
            Return
        End If

        If _inlineRenameIndex < 0 OrElse _inlineRenameIndex >= _items.Count Then
            Return
        End If

        Dim editorRect As SKRect = SKRect.Empty
        Dim textAlign As TypographyTextPrimitives.TextAlign = TypographyTextPrimitives.TextAlign.Left

        If Not TryResolveInlineRenameTextRectPx(_inlineRenameIndex, dpi, editorRect, textAlign) Then
            Return
        End If

        If editorRect.Width <= 2.0F OrElse editorRect.Height <= 2.0F Then
            Return
        End If

        editorRect = NormalizeInlineRenameEditorRect(editorRect, dpi)
        _inlineRenameEditorRectPx = editorRect

        Dim appTheme As IMASAppTheme = ctx.Theme
        If appTheme Is Nothing Then
            Return
        End If

        Dim editorSurface As SKColor = If(DRAVOLIOAppThemeContracts.Families(appTheme).FrameSurface IsNot Nothing, DRAVOLIOAppThemeContracts.Families(appTheme).FrameSurface.SurfaceTop, SKColors.White)
        Dim primaryBrand As SKColor = If(DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand IsNot Nothing, DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandPrimary, New SKColor(0, 120, 215))
        Dim dangerColor As SKColor = If(DRAVOLIOAppThemeContracts.Foundation(appTheme).Semantics IsNot Nothing, DRAVOLIOAppThemeContracts.Foundation(appTheme).Semantics.Danger, New SKColor(220, 40, 40))
        Dim editorFill As SKColor = editorSurface.WithAlpha(245)
        Dim editorBorder As SKColor = primaryBrand.WithAlpha(220)
        Dim textColor As SKColor = ctx.TextColorTheme.PrimaryText
        Dim selectionColor As SKColor = primaryBrand.WithAlpha(80)
        Dim errorBorder As SKColor = dangerColor.WithAlpha(230)

        Using fill As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill,
            .Color = editorFill
        }
            canvas.DrawRoundRect(editorRect, 4.0F * dpi, 4.0F * dpi, fill)
        End Using

        ' The border uses the danger color while an error is pending, after an empty name or a
        ' rejected commit.
        Using border As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = False,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
            .Color = If(_inlineRenameLastErrorText.Length > 0, errorBorder, editorBorder)
        }
            canvas.DrawRoundRect(editorRect, 4.0F * dpi, 4.0F * dpi, border)
        End Using

        ' The selection is filled before the text so the translucent highlight stays behind the
        ' glyphs. The caret comes last and is only drawn when there is no selection.
        Dim textRect As SKRect = ResolveInlineRenameTextRectPx(editorRect, dpi)
        DrawInlineRenameSelection(canvas, ctx, textRect, dpi, selectionColor)

        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            _inlineRenameText,
            textRect,
            dpi,
            ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
            textColor,
            textAlign,
            False)

        DrawInlineRenameCaret(canvas, ctx, textRect, dpi, textColor)
    End Sub

    ''' <summary>
    ''' Grows the item's text rectangle by 3 dip horizontally and 2 dip vertically. In LargeIcon
    ''' view it is then recentered at a width between 40 and 220 dip. Finally it is clamped 2 dip
    ''' inside the rows viewport and snapped to half pixels. At dpi 1, a 30 px LargeIcon label
    ''' becomes 36 px after growing, then 40 px centered on its original midpoint.
    ''' </summary>
    Private Function NormalizeInlineRenameEditorRect(rect As SKRect, dpi As Single) As SKRect
        Dim result As SKRect = rect
        Dim horizontalGrow As Single = 3.0F * dpi
        Dim verticalGrow As Single = 2.0F * dpi

        result.Left -= horizontalGrow
        result.Right += horizontalGrow
        result.Top -= verticalGrow
        result.Bottom += verticalGrow

        If _viewMode = DRAVOLIOListViewMode.LargeIcon Then
            Dim editorWidth As Single = Math.Min(220.0F * dpi, Math.Max(40.0F * dpi, result.Width))
            Dim anchorX As Single = result.MidX
            result.Left = anchorX - editorWidth * 0.5F
            result.Right = anchorX + editorWidth * 0.5F
        End If

        result.Left = Math.Max(_lastRowsViewportPx.Left + 2.0F * dpi, result.Left)
        result.Right = Math.Min(_lastRowsViewportPx.Right - 2.0F * dpi, result.Right)
        result.Top = Math.Max(_lastRowsViewportPx.Top + 2.0F * dpi, result.Top)
        result.Bottom = Math.Min(_lastRowsViewportPx.Bottom - 2.0F * dpi, result.Bottom)

        Return PixelSnap.SnapRectHalf(result)
    End Function

    ''' <summary>
    ''' Insets 5 dip on the left and right only. Both drawing and click-to-caret mapping use this,
    ''' so the two agree on where the characters are.
    ''' </summary>
    Private Function ResolveInlineRenameTextRectPx(editorRect As SKRect, dpi As Single) As SKRect
        Dim padding As Single = 5.0F * dpi
        Return New SKRect(
            editorRect.Left + padding,
            editorRect.Top,
            editorRect.Right - padding,
            editorRect.Bottom)
    End Function

    ''' <summary>
    ''' Measures the text before each selection edge with the body text paint and fills the band
    ''' between the two x positions. The band is inset 3 dip vertically and clipped to the text
    ''' rectangle. A band 0.5 px wide or less is not drawn.
    ''' </summary>
    Private Sub DrawInlineRenameSelection(canvas As SKCanvas, ctx As JalriRexContext, textRect As SKRect, dpi As Single, color As SKColor)
        If Not HasInlineRenameSelection() Then
            Return
        End If

        Using paint As SKPaint = CreateInlineRenamePaint(ctx, color)
            If paint Is Nothing Then
                Return
            End If

            Dim startX As Single = ResolveInlineRenameXForIndex(textRect, paint, _inlineRenameSelectionStart)
            Dim endX As Single = ResolveInlineRenameXForIndex(textRect, paint, _inlineRenameSelectionStart + _inlineRenameSelectionLength)

            If endX < startX Then
                Dim swap As Single = startX
                startX = endX
                endX = swap
            End If

            Dim selectionRect As New SKRect(
                Math.Max(textRect.Left, startX),
                textRect.Top + 3.0F * dpi,
                Math.Min(textRect.Right, endX),
                textRect.Bottom - 3.0F * dpi)

            If selectionRect.Width <= 0.5F Then
                Return
            End If

            paint.Style = SKPaintStyle.Fill
            paint.Color = color
            canvas.DrawRoundRect(selectionRect, 3.0F * dpi, 3.0F * dpi, paint)
        End Using
    End Sub

    ''' <summary>
    ''' The caret line is clamped into the text rectangle, snapped to half pixels and inset 4 dip
    ''' from the top and bottom.
    ''' </summary>
    Private Sub DrawInlineRenameCaret(canvas As SKCanvas, ctx As JalriRexContext, textRect As SKRect, dpi As Single, color As SKColor)
        If HasInlineRenameSelection() Then
            Return
        End If

        Using paint As SKPaint = CreateInlineRenamePaint(ctx, color)
            If paint Is Nothing Then
                Return
            End If

            Dim caretX As Single = ResolveInlineRenameXForIndex(textRect, paint, _inlineRenameCaretIndex)
            caretX = Math.Max(textRect.Left, Math.Min(textRect.Right, caretX))
            paint.Style = SKPaintStyle.Stroke
            paint.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)
            paint.Color = color
            canvas.DrawLine(
                PixelSnap.SnapHalf(caretX),
                textRect.Top + 4.0F * dpi,
                PixelSnap.SnapHalf(caretX),
                textRect.Bottom - 4.0F * dpi,
                paint)
        End Using
    End Sub

    ''' <summary>
    ''' Builds a paint in the body text style from the context typography, so measuring matches the
    ''' style the editor text is drawn with. Returns Nothing when typography is missing, and every
    ''' caller treats that as unable to measure. The caller owns and disposes the paint.
    ''' </summary>
    Private Function CreateInlineRenamePaint(ctx As JalriRexContext, color As SKColor) As SKPaint
        If ctx Is Nothing OrElse ctx.Typography Is Nothing Then
            Return Nothing
        End If

        Dim paint As SKPaint = ctx.Typography.CreatePaint(ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body, color)
        If paint Is Nothing Then
            Return Nothing
        End If

        paint.IsAntialias = True
        paint.IsDither = False

        Return paint
    End Function

    ''' <summary>
    ''' Maps a character index to an x position by measuring the prefix before it. Index 3 in
    ''' "abcdef" gives textRect.Left plus the width of "abc". An index of 0 or less returns the left
    ''' edge without measuring, so the mapping assumes left-aligned text.
    ''' </summary>
    Private Function ResolveInlineRenameXForIndex(textRect As SKRect, paint As SKPaint, index As Integer) As Single
        If paint Is Nothing Then
            Return textRect.Left
        End If

        Dim currentText As String = If(_inlineRenameText, String.Empty)
        Dim cleanIndex As Integer = Math.Max(0, Math.Min(currentText.Length, index))
        If cleanIndex <= 0 Then
            Return textRect.Left
        End If

        Dim prefixText As String = currentText.Substring(0, cleanIndex)
        Dim width As Single = DRAVOLIOShapedText.MeasureWidth(prefixText, paint)
        Return textRect.Left + width
    End Function

    ''' <summary>
    ''' Measures growing prefixes until one extends past x, then returns whichever of the two
    ''' boundaries is nearer, using their midpoint. Example: prefix widths are 8 and 16 px and x
    ''' lies 13 px right of the text's left edge. At index 2 the width 16 exceeds 13, and the
    ''' midpoint 12 is below 13, so 2 is returned. Clicks left of the text give 0 and clicks past
    ''' its end give the text length.
    ''' </summary>
    Private Function ResolveInlineRenameIndexFromX(ctx As JalriRexContext, textRect As SKRect, x As Single) As Integer
        Using paint As SKPaint = CreateInlineRenamePaint(ctx, SKColors.Black)
            If paint Is Nothing Then
                ' Without a paint the caret stays where it was.
                Return _inlineRenameCaretIndex
            End If

            Dim currentText As String = If(_inlineRenameText, String.Empty)
            If currentText.Length <= 0 Then
                Return 0
            End If

            Dim targetX As Single = Math.Max(0.0F, x - textRect.Left)
            For insertIndex As Integer = 1 To currentText.Length
                Dim currentWidth As Single = DRAVOLIOShapedText.MeasureWidth(currentText.Substring(0, insertIndex), paint)
                If targetX < currentWidth Then
                    Dim previousWidth As Single = DRAVOLIOShapedText.MeasureWidth(currentText.Substring(0, insertIndex - 1), paint)
                    Return If(targetX < (previousWidth + currentWidth) * 0.5F, insertIndex - 1, insertIndex)
                End If
            Next

            Return currentText.Length
        End Using
    End Function

#End Region

#Region " Inline Rename Geometry "

    ''' <summary>
    ''' Shared entry for all view modes. It rejects missing or unselectable items and a viewport of
    ''' 1 px or less, then hands off to the resolver for the current mode. List view and any other
    ''' mode use the plain row text rectangle. Every branch reports left alignment.
    ''' </summary>
    Private Function TryResolveInlineRenameTextRectPx(index As Integer, dpi As Single, ByRef textRect As SKRect, ByRef align As TypographyTextPrimitives.TextAlign) As Boolean
        textRect = SKRect.Empty
        align = TypographyTextPrimitives.TextAlign.Left

        If index < 0 OrElse index >= _items.Count Then
            Return False
        End If

        If _items(index) Is Nothing OrElse Not _items(index).IsSelectable Then
            Return False
        End If

        If _lastRowsViewportPx.Width <= 1.0F OrElse _lastRowsViewportPx.Height <= 1.0F Then
            Return False
        End If

        Select Case _viewMode
            Case DRAVOLIOListViewMode.Details
                Return TryResolveDetailsInlineRenameTextRectPx(index, dpi, textRect, align)
            Case DRAVOLIOListViewMode.Tiles
                Return TryResolveTilesInlineRenameTextRectPx(index, dpi, textRect, align)
            Case DRAVOLIOListViewMode.LargeIcon
                Return TryResolveLargeIconInlineRenameTextRectPx(index, dpi, textRect, align)
            Case Else
                Return TryResolveListInlineRenameTextRectPx(index, dpi, textRect, align)
        End Select
    End Function

    ''' <summary>
    ''' The text area comes from ListRowLayout's row metrics for this row's position and height,
    ''' using the same row contract as the rest of the control.
    ''' </summary>
    Private Function TryResolveListInlineRenameTextRectPx(index As Integer, dpi As Single, ByRef textRect As SKRect, ByRef align As TypographyTextPrimitives.TextAlign) As Boolean
        Dim rowRect As SKRect = SKRect.Empty
        If Not TryResolveLinearRowRectPx(index, dpi, rowRect) Then
            Return False
        End If

        Dim rowMetrics As ListRowLayout.RowMetrics =
            ListRowLayout.BuildRowMetrics(_rowContract, _lastRowsViewportPx, rowRect.Top, rowRect.Height, dpi, index, _items.Count)
        textRect = rowMetrics.TextRect
        align = TypographyTextPrimitives.TextAlign.Left

        Return textRect.Width > 1.0F AndAlso textRect.Height > 1.0F
    End Function

    ''' <summary>
    ''' In Details view the editor covers only the first column. The column rectangle is inset by
    ''' the cell paddings and, when an icon rectangle resolves, starts after the icon plus the
    ''' icon-text gap. Column rectangles are rebuilt from the viewport here, not read from the
    ''' cached header rectangles.
    ''' </summary>
    Private Function TryResolveDetailsInlineRenameTextRectPx(index As Integer, dpi As Single, ByRef textRect As SKRect, ByRef align As TypographyTextPrimitives.TextAlign) As Boolean
        Dim rowRect As SKRect = SKRect.Empty
        If Not TryResolveLinearRowRectPx(index, dpi, rowRect) Then
            Return False
        End If

        Dim columnRects As List(Of SKRect) = BuildColumnRects(_lastRowsViewportPx, dpi)
        If columnRects Is Nothing OrElse columnRects.Count <= 0 Then
            Return False
        End If

        Dim nameColumnRect As SKRect = columnRects(0)
        Dim rowMetrics As ListRowLayout.RowMetrics =
            ListRowLayout.BuildRowMetrics(_rowContract, _lastRowsViewportPx, rowRect.Top, rowRect.Height, dpi, index, _items.Count)
        Dim body As SKRect = rowMetrics.BodyRect
        Dim cellRect As New SKRect(nameColumnRect.Left + CollectionTokens.DetailsCellPadLeftDip * dpi, body.Top, nameColumnRect.Right - CollectionTokens.DetailsCellPadRightDip * dpi, body.Bottom)
        Dim iconRect As SKRect = ResolveItemIconRect(cellRect, dpi)

        If iconRect.Width > 1.0F AndAlso iconRect.Height > 1.0F Then
            cellRect = New SKRect(iconRect.Right + CollectionTokens.IconTextGapDip * dpi, cellRect.Top, cellRect.Right, cellRect.Bottom)
        End If

        textRect = cellRect
        align = TypographyTextPrimitives.TextAlign.Left
        Return textRect.Width > 1.0F AndAlso textRect.Height > 1.0F
    End Function

    ''' <summary>
    ''' Rebuilds the tile's icon box, centered vertically on the row body, to find where the text
    ''' starts. The editor's height runs from the title's top offset to the subtitle's top offset,
    ''' so only the first text line is covered.
    ''' </summary>
    Private Function TryResolveTilesInlineRenameTextRectPx(index As Integer, dpi As Single, ByRef textRect As SKRect, ByRef align As TypographyTextPrimitives.TextAlign) As Boolean
        Dim rowRect As SKRect = SKRect.Empty
        If Not TryResolveLinearRowRectPx(index, dpi, rowRect) Then
            Return False
        End If

        Dim rowMetrics As ListRowLayout.RowMetrics =
            ListRowLayout.BuildRowMetrics(_rowContract, _lastRowsViewportPx, rowRect.Top, rowRect.Height, dpi, index, _items.Count)
        Dim body As SKRect = rowMetrics.BodyRect
        Dim iconSize As Single = CollectionTokens.TileIconSizeDip * dpi
        Dim iconRect As New SKRect(
            body.Left + CollectionTokens.TileIconLeftDip * dpi,
            body.MidY - iconSize * 0.5F,
            body.Left + CollectionTokens.TileIconLeftDip * dpi + iconSize,
            body.MidY + iconSize * 0.5F)

        textRect = New SKRect(
            iconRect.Right + CollectionTokens.TileTextGapDip * dpi,
            body.Top + CollectionTokens.TileTextTopDip * dpi,
            body.Right - CollectionTokens.TileTextGapDip * dpi,
            body.Top + CollectionTokens.TileSubTextTopDip * dpi)
        align = TypographyTextPrimitives.TextAlign.Left
        Return textRect.Width > 1.0F AndAlso textRect.Height > 1.0F
    End Function

    ''' <summary>
    ''' Each metric comes from the last layout plan when one exists, and otherwise from the dip
    ''' tokens scaled by dpi, so the editor matches the most recently laid-out tile. The text
    ''' rectangle starts below the icon plus the gap. It ends at whichever comes first: the text
    ''' height or the tile bottom minus its padding.
    ''' </summary>
    Private Function TryResolveLargeIconInlineRenameTextRectPx(index As Integer, dpi As Single, ByRef textRect As SKRect, ByRef align As TypographyTextPrimitives.TextAlign) As Boolean
        Dim tileRect As SKRect = SKRect.Empty
        If Not TryResolveLargeIconTileRectPx(index, dpi, tileRect) Then
            Return False
        End If

        Dim iconSize As Single = If(_lastLayoutPlan IsNot Nothing,
                                    _lastLayoutPlan.LargeIconIconSizePx,
                                    CollectionTokens.LargeIconViewIconSizeDip * dpi)
        Dim topPad As Single = If(_lastLayoutPlan IsNot Nothing,
                                  _lastLayoutPlan.LargeIconTopPadPx,
                                  CollectionTokens.LargeIconTopPadDip * dpi)
        Dim iconRect As New SKRect(
            tileRect.MidX - iconSize * 0.5F,
            tileRect.Top + topPad,
            tileRect.MidX + iconSize * 0.5F,
            tileRect.Top + topPad + iconSize)
        Dim textTop As Single = iconRect.Bottom + If(_lastLayoutPlan IsNot Nothing,
                                                     _lastLayoutPlan.LargeIconTextGapPx,
                                                     CollectionTokens.LargeIconTextGapDip * dpi)
        Dim textHeight As Single = If(_lastLayoutPlan IsNot Nothing,
                                      _lastLayoutPlan.LargeIconTextHeightPx,
                                      CollectionTokens.LargeIconTextHeightDip * dpi)
        Dim sidePad As Single = If(_lastLayoutPlan IsNot Nothing,
                                   _lastLayoutPlan.LargeIconTextSidePadPx,
                                   CollectionTokens.LargeIconTextSidePadDip * dpi)
        Dim bottomPad As Single = If(_lastLayoutPlan IsNot Nothing,
                                     _lastLayoutPlan.LargeIconTextBottomPadPx,
                                     CollectionTokens.LargeIconTextBottomPadDip * dpi)

        textRect = New SKRect(
            tileRect.Left + sidePad,
            textTop,
            tileRect.Right - sidePad,
            Math.Min(tileRect.Bottom - bottomPad, textTop + textHeight))
        align = TypographyTextPrimitives.TextAlign.Left

        Return textRect.Width > 1.0F AndAlso textRect.Height > 1.0F
    End Function

    ''' <summary>
    ''' Sums the heights of all preceding rows and subtracts the scroll offset to place the row. The
    ''' rectangle is always filled in. The result is True only when the row overlaps the viewport
    ''' vertically, with touching edges counting as overlap.
    ''' </summary>
    Private Function TryResolveLinearRowRectPx(index As Integer, dpi As Single, ByRef rowRect As SKRect) As Boolean
        rowRect = SKRect.Empty

        Dim top As Single = _lastRowsViewportPx.Top - ResolveScrollOffsetPx()
        For rowIndex As Integer = 0 To index - 1
            top += ResolveItemRowHeightPx(rowIndex, dpi)
        Next

        Dim height As Single = ResolveItemRowHeightPx(index, dpi)
        rowRect = New SKRect(_lastRowsViewportPx.Left, top, _lastRowsViewportPx.Right, top + height)

        Return rowRect.Bottom >= _lastRowsViewportPx.Top AndAlso rowRect.Top <= _lastRowsViewportPx.Bottom
    End Function

    ''' <summary>
    ''' Replays the LargeIcon grid layout. Each group header takes one row height, and each run of
    ''' items between headers forms its own grid block that starts on a fresh row. Example with 3
    ''' columns and items 0 to 4 in one block: target index 4 has local index 4, which is row 1,
    ''' column 1. That block advances y by ceil(5/3), which is 2 tile heights. The index of a group
    ''' header is never found in a block, so it returns False.
    ''' </summary>
    Private Function TryResolveLargeIconTileRectPx(index As Integer, dpi As Single, ByRef tileRect As SKRect) As Boolean
        tileRect = SKRect.Empty

        Dim tileSize As SKSize = ResolveLargeIconTileSize(dpi)
        Dim cols As Integer = ResolveLargeIconColumnCount(tileSize.Width)
        If cols <= 0 Then
            cols = 1
        End If

        Dim gridLeft As Single = ResolveLargeIconGridLeftPx(cols, tileSize.Width)
        Dim y As Single = _lastRowsViewportPx.Top - ResolveScrollOffsetPx()
        Dim itemIndex As Integer = 0

        While itemIndex < _items.Count
            Dim current As DRAVOLIOListViewItem = _items(itemIndex)
            If current IsNot Nothing AndAlso current.IsGroupHeader Then
                y += ResolveItemRowHeightPx(itemIndex, dpi)
                itemIndex += 1
                Continue While
            End If

            Dim start As Integer = itemIndex
            Dim count As Integer = 0

            While itemIndex < _items.Count
                Dim probe As DRAVOLIOListViewItem = _items(itemIndex)
                If probe IsNot Nothing AndAlso probe.IsGroupHeader Then
                    Exit While
                End If

                count += 1
                itemIndex += 1
            End While

            If count <= 0 Then
                Continue While
            End If

            If index >= start AndAlso index < start + count Then
                Dim local As Integer = index - start
                Dim rowIndex As Integer = local \ cols
                Dim colIndex As Integer = local Mod cols
                Dim left As Single = gridLeft + colIndex * tileSize.Width
                Dim top As Single = y + rowIndex * tileSize.Height
                Dim tilePad As Single = If(_lastLayoutPlan IsNot Nothing,
                                           _lastLayoutPlan.LargeIconTilePadPx,
                                           CollectionTokens.LargeIconTilePadDip * dpi)

                tileRect = New SKRect(
                    left + tilePad,
                    top + tilePad,
                    left + tileSize.Width - tilePad,
                    top + tileSize.Height - tilePad)
                Return tileRect.Bottom >= _lastRowsViewportPx.Top AndAlso tileRect.Top <= _lastRowsViewportPx.Bottom
            End If

            Dim itemRows As Integer = CInt(Math.Ceiling(count / cols))
            y += itemRows * tileSize.Height
        End While

        Return False
    End Function

#End Region

End Class

End Namespace
