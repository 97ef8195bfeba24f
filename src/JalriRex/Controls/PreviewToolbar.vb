' Draws a row of six icon buttons across the top of a preview area with SkiaSharp and maps pointer
' positions back to the action of the button under them. Render rebuilds the list of button
' rectangles on every call: it draws a rounded background first, then each button that fits.
' HitTest reads only that list, so it reflects the most recent Render. After Clear or Dispose,
' HitTest returns None; after Dispose, Render also draws nothing.
Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.Diagnostics
Imports JalriRex.General
Imports JalriRex.Rendering
Imports JalriRex.Theming

Namespace JalriRex.Controls

    Friend NotInheritable Class PreviewToolbar
        Implements IDisposable

        ''' <summary>
        ''' Rectangles and actions of the buttons drawn by the last Render, in the same canvas
        ''' coordinates that HitTest receives.
        ''' </summary>
        Private ReadOnly _buttons As New List(Of PreviewToolbarButton)()
        Private ReadOnly _glyphRenderer As New GlyphButtonRenderer()
        Private _disposed As Boolean

        Public Sub Clear()
            _buttons.Clear()
        End Sub

        Public Function HitTest(pt As SKPoint) As PreviewAction
            If _buttons.Count = 0 Then Return PreviewAction.None

            ' Buttons are spaced by a positive gap and never overlap, so the first match is the
            ' only one.
            For Each button In _buttons
                If button.Rect.Contains(pt.X, pt.Y) Then
                    Return button.Action
                End If
            Next

            Return PreviewAction.None
        End Function

        Public Sub Render(
            canvas As SKCanvas,
            ctx As ThemeContext,
            theme As IPreviewCardTheme,
            bounds As SKRect,
            dpi As Single,
            contract As DRAVOLIOResolvedComponentContract,
            hoverAction As PreviewAction,
            pressedAction As PreviewAction
        )
            ' The list is cleared before the guard clauses, so an early return leaves no stale hit
            ' targets behind.
            _buttons.Clear()
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse theme Is Nothing OrElse ctx.Theme Is Nothing Then Return

            dpi = PixelSnap.SafeDpi(dpi)
            If bounds.Width <= 22 * dpi OrElse bounds.Height <= 22 * dpi Then Return

            ' Button size is 28% of the height, clamped to 16–22 px per dpi unit. At dpi 1 and
            ' height 100, 28 is clamped to 22 and the gap is max(3, 4.84) = 4.84. At height 40,
            ' 11.2 is raised to 16.
            Dim buttonSize As Single = Math.Max(16 * dpi, Math.Min(22 * dpi, bounds.Height * 0.28F))
            Dim gap As Single = Math.Max(3 * dpi, buttonSize * 0.22F)

            Dim actions() As PreviewAction = {
                PreviewAction.RotateLeft,
                PreviewAction.RotateRight,
                PreviewAction.ZoomIn,
                PreviewAction.ZoomOut,
                PreviewAction.Reset,
                PreviewAction.Expand
            }

            ' With size 22 and gap 4.84, the total is 6*22 + 5*4.84 = 156.2. The row is centred,
            ' but x never starts left of one gap inside the bounds.
            Dim totalWidth As Single = actions.Length * buttonSize + (actions.Length - 1) * gap
            Dim x As Single = bounds.Left + (bounds.Width - totalWidth) * 0.5F
            If x < bounds.Left + gap Then x = bounds.Left + gap

            Dim y As Single = bounds.Top + gap

            ' The background reaches one gap beyond the buttons horizontally and 0.6 gap
            ' vertically. Only its right edge is clipped to the bounds.
            Dim backgroundRect As New SKRect(
                x - gap,
                y - gap * 0.6F,
                x + totalWidth + gap,
                y + buttonSize + gap * 0.6F)

            If backgroundRect.Right > bounds.Right - gap Then
                backgroundRect.Right = bounds.Right - gap
            End If

            DrawBackground(canvas, theme, backgroundRect, dpi, contract)

            For Each action In actions
                Dim r As New SKRect(x, y, x + buttonSize, y + buttonSize)
                ' A button past the right margin is neither drawn nor registered, so HitTest
                ' cannot return it. x still advances, so every later button is skipped too.
                If r.Right <= bounds.Right - gap Then
                    DrawGlyphButton(canvas, ctx, r, action, dpi, action = hoverAction, action = pressedAction)
                    _buttons.Add(New PreviewToolbarButton With {.Rect = r, .Action = action})
                End If
                x += buttonSize + gap
            Next
        End Sub

        Private Shared Sub DrawBackground(canvas As SKCanvas, theme As IPreviewCardTheme, r As SKRect, dpi As Single, contract As DRAVOLIOResolvedComponentContract)
            If canvas Is Nothing OrElse theme Is Nothing Then Return
            ' Unlike a missing canvas or theme, a missing contract throws, and Render passes it
            ' through unchecked.
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If r.Width <= 1F OrElse r.Height <= 1F Then Return
            If theme.Toolbar.Background.Alpha = 0 Then Return

            contract.AssertConsumable()

            dpi = PixelSnap.SafeDpi(dpi)

            ' The rect is snapped before the radius is resolved, so the radius matches the shape
            ' actually drawn.
            Dim snapped = PixelSnap.SnapRectHalf(r)
            Dim radiusPx As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, snapped, dpi)

            Using bg As New SKPaint With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill, .Color = theme.Toolbar.Background}
                canvas.DrawRoundRect(snapped, radiusPx, radiusPx, bg)
            End Using
        End Sub

        Private Sub DrawGlyphButton(
            canvas As SKCanvas,
            ctx As ThemeContext,
            boundsPx As SKRect,
            action As PreviewAction,
            dpi As Single,
            isHover As Boolean,
            isPressed As Boolean
        )
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            If boundsPx.Width <= 1F OrElse boundsPx.Height <= 1F Then Return

            Dim iconKind = ResolveIconKind(action)
            ' An action without an icon draws nothing here, but Render has still registered its
            ' rectangle.
            If iconKind = Icons.DRAVOLIOIconKind.None Then Return

            Dim state = ResolveGlyphButtonState(isHover, isPressed)
            _glyphRenderer.Draw(canvas, ctx, PixelSnap.SnapRectHalf(boundsPx), state, 1F, GlyphButtonIntent.Toolbar, iconKind, Icons.DRAVOLIOIconStyle.Outline)
        End Sub

        Private Shared Function ResolveGlyphButtonState(isHover As Boolean, isPressed As Boolean) As GlyphButtonVisualState
            ' Pressed takes precedence when the pointer both hovers and presses the same button.
            If isPressed Then Return GlyphButtonVisualState.Pressed
            If isHover Then Return GlyphButtonVisualState.Hover
            Return GlyphButtonVisualState.Normal
        End Function

        Private Shared Function ResolveIconKind(action As PreviewAction) As Icons.DRAVOLIOIconKind
            Select Case action
                Case PreviewAction.RotateLeft
                    Return Icons.DRAVOLIOIconKind.RotateLeft
                Case PreviewAction.RotateRight
                    Return Icons.DRAVOLIOIconKind.RotateRight
                Case PreviewAction.ZoomIn
                    Return Icons.DRAVOLIOIconKind.ZoomIn
                Case PreviewAction.ZoomOut
                    Return Icons.DRAVOLIOIconKind.ZoomOut
                Case PreviewAction.Reset
                    Return Icons.DRAVOLIOIconKind.ResetView
                Case PreviewAction.Expand
                    Return Icons.DRAVOLIOIconKind.Expand
                Case Else
                    Return Icons.DRAVOLIOIconKind.None
            End Select
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The flag is set first, so repeat calls return at once, and Render and
            ' DrawGlyphButton stop drawing. Any exception from the renderer's Dispose goes to
            ' Swallow instead of leaving this method.
            If _disposed Then Return
            _disposed = True

            _buttons.Clear()

            Try
                _glyphRenderer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub

    End Class

End Namespace
