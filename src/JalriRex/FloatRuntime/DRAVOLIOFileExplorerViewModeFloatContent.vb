' Shows a four-entry popup menu (Details, List, Tiles, Large icons) for choosing a list view mode,
' draws it with SkiaSharp, and passes the chosen mode to the attached float session. RenderFloat
' stores the bounds and DPI it last drew with, and pointer hit testing reuses those stored values,
' so items can only be hit after at least one render. Pointer and keyboard handlers update the
' hover, pressed and selected indices and then request a repaint through the invalidate callback.
' A choice takes effect only through AcceptIndex, which needs a session attached by AttachSession,
' while Escape closes the session directly.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports JalriRex.Theming
Imports JalriRex.Components
Imports JalriRex.Diagnostics

Namespace JalriRex.FloatRuntime

    ''' <summary>
    ''' Small Float content used to switch file explorer ListView view modes.
    '''
    ''' This content only renders the menu and emits an accepted DRAVOLIOListViewMode to the Float session.
    ''' It keeps its item list as local non-persistent metadata.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFileExplorerViewModeFloatContent
        Implements IMASFloatContent
        Implements IMASFloatInputPolicy
        Implements IMASFloatRenderableContent
        Implements IMASFloatRoutedInputContent

        ''' <summary>
        ''' Pairs a view mode with the label drawn for it; a Nothing label is stored as an empty
        ''' string so DrawText always gets a string.
        ''' </summary>
        Private NotInheritable Class ViewModeItem
            Public Sub New(mode As DRAVOLIOListViewMode, text As String)
                Me.Mode = mode
                Me.Text = If(text, String.Empty)
            End Sub

            Public ReadOnly Property Mode As DRAVOLIOListViewMode
            Public ReadOnly Property Text As String
        End Class

        Private ReadOnly _items As ViewModeItem()
        Private ReadOnly _invalidate As Action
        Private _session As IMASFloatSession
        ''' <summary>
        ''' Written by RenderFloat and read by HitItemIndex, so until the first render every pointer
        ''' position maps to no item.
        ''' </summary>
        Private _boundsPx As SKRect = SKRect.Empty
        ''' <summary>
        ''' Hover and pressed use -1 for "no item"; selected always holds a valid index into _items.
        ''' </summary>
        Private _hoverIndex As Integer = -1
        Private _pressedIndex As Integer = -1
        Private _selectedIndex As Integer = 0
        ''' <summary>
        ''' DPI from the last render, reused by HitItemIndex so hit rectangles match what was drawn.
        ''' </summary>
        Private _dpi As Single = 1.0F

        Public Sub New(currentMode As DRAVOLIOListViewMode, invalidate As Action)
            _invalidate = invalidate
            _items = New ViewModeItem() {
                New ViewModeItem(DRAVOLIOListViewMode.Details, "Details"),
                New ViewModeItem(DRAVOLIOListViewMode.List, "List"),
                New ViewModeItem(DRAVOLIOListViewMode.Tiles, "Tiles"),
                New ViewModeItem(DRAVOLIOListViewMode.LargeIcon, "Large icons")
            }

            ' If currentMode is not among the four items, the loop finds no match and the
            ' selection stays at 0 (Details).
            For i As Integer = 0 To _items.Length - 1
                If _items(i).Mode = currentMode Then
                    _selectedIndex = i
                    Exit For
                End If
            Next
        End Sub

        Public ReadOnly Property Name As String Implements IMASFloatContent.Name
            Get
                Return "DRAVOLIOFileExplorerViewModeFloatContent"
            End Get
        End Property

        ''' <summary>
        ''' A Nothing session is rejected here; DetachSession is the only way to clear it, and after
        ''' that, accepting and Escape do nothing.
        ''' </summary>
        Public Sub AttachSession(session As IMASFloatSession) Implements IMASFloatContent.AttachSession
            If session Is Nothing Then Throw New ArgumentNullException(NameOf(session))
            _session = session
        End Sub

        Public Sub DetachSession() Implements IMASFloatContent.DetachSession
            _session = Nothing
        End Sub

        Public ReadOnly Property AcceptsPointerInput As Boolean Implements IMASFloatInputPolicy.AcceptsPointerInput
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property AcceptsKeyboardInput As Boolean Implements IMASFloatInputPolicy.AcceptsKeyboardInput
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property AcceptsTextInput As Boolean Implements IMASFloatInputPolicy.AcceptsTextInput
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property CloseOnOutsidePointer As Boolean Implements IMASFloatInputPolicy.CloseOnOutsidePointer
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property SwallowOutsidePointer As Boolean Implements IMASFloatInputPolicy.SwallowOutsidePointer
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property CloseOnEscape As Boolean Implements IMASFloatInputPolicy.CloseOnEscape
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Returns without drawing or updating the stored bounds when the canvas or theme is
        ''' missing or the bounds are 1 px or smaller, so hit testing keeps using the previous
        ''' layout.
        ''' </summary>
        Public Sub RenderFloat(canvas As SKCanvas, ctx As ThemeContext, boundsPx As SKRect) Implements IMASFloatRenderableContent.RenderFloat
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

            _boundsPx = boundsPx

            Dim dpi As Single = SafeDpi(ctx.Dpi)
            _dpi = dpi
            Dim radius As Single = 10.0F * dpi
            Dim padding As Single = 6.0F * dpi

            Using shadow As New SKPaint() With {
                .IsAntialias = True,
                .Color = New SKColor(0, 0, 0, 42)
            }
                ' The shadow is the same rounded rectangle moved down 2 logical px and drawn
                ' first, so the fill covers everything except a thin band at the bottom.
                Dim shadowRect As SKRect = boundsPx
                shadowRect.Offset(0.0F, 2.0F * dpi)
                canvas.DrawRoundRect(shadowRect, radius, radius, shadow)
            End Using

            Using fill As New SKPaint() With {
                .IsAntialias = True,
                .Color = New SKColor(250, 250, 252, 248)
            }
                canvas.DrawRoundRect(boundsPx, radius, radius, fill)
            End Using

            ' Stroke width never drops below 1 device px, so the border stays visible below 1x
            ' DPI.
            Using stroke As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, dpi),
                .Color = New SKColor(0, 0, 0, 36)
            }
                canvas.DrawRoundRect(boundsPx, radius, radius, stroke)
            End Using

            For i As Integer = 0 To _items.Length - 1
                DrawItem(canvas, dpi, i, GetItemRectPx(i, dpi, padding))
            Next
        End Sub

        Private Sub DrawItem(canvas As SKCanvas, dpi As Single, index As Integer, rectPx As SKRect)
            If canvas Is Nothing OrElse index < 0 OrElse index >= _items.Length Then Return
            If rectPx.Width <= 1.0F OrElse rectPx.Height <= 1.0F Then Return

            ' Several states can apply to one item at once. The fill colour uses pressed first,
            ' then selected, then hover, so a pressed item always shows the strongest tint.
            Dim selected As Boolean = index = _selectedIndex
            Dim hot As Boolean = index = _hoverIndex
            Dim pressed As Boolean = index = _pressedIndex

            If selected OrElse hot OrElse pressed Then
                Dim fill As SKColor = If(pressed, New SKColor(40, 120, 220, 64), If(selected, New SKColor(40, 120, 220, 42), New SKColor(0, 0, 0, 18)))
                Using p As New SKPaint() With {.IsAntialias = True, .Color = fill}
                    canvas.DrawRoundRect(rectPx, 7.0F * dpi, 7.0F * dpi, p)
                End Using
            End If

            ' The check mark sits 12 logical px in from the left edge and the label starts at 34,
            ' leaving a gutter so labels line up whether or not they are checked.
            Dim checkX As Single = rectPx.Left + 12.0F * dpi
            Dim textX As Single = rectPx.Left + 34.0F * dpi
            Dim centerY As Single = rectPx.MidY

            If selected Then
                Using check As New SKPaint() With {
                    .IsAntialias = True,
                    .Color = New SKColor(40, 120, 220, 230),
                    .StrokeWidth = Math.Max(2.0F, 2.0F * dpi),
                    .Style = SKPaintStyle.Stroke,
                    .StrokeCap = SKStrokeCap.Round
                }
                    ' Two stroked segments form the check: a short one down to the right, then a
                    ' longer one up to the right, meeting at (checkX - 1, centerY + 4) in logical
                    ' px.
                    canvas.DrawLine(New SKPoint(checkX - 4.0F * dpi, centerY), New SKPoint(checkX - 1.0F * dpi, centerY + 4.0F * dpi), check)
                    canvas.DrawLine(New SKPoint(checkX - 1.0F * dpi, centerY + 4.0F * dpi), New SKPoint(checkX + 6.0F * dpi, centerY - 5.0F * dpi), check)
                End Using
            End If

            Using textPaint As New SKPaint() With {
                .IsAntialias = True,
                .Color = New SKColor(20, 22, 26, 235),
                .TextSize = 13.0F * dpi,
                .Typeface = SKTypeface.Default
            }
                ' Baseline is placed 5 logical px below the row centre, which roughly centres 13
                ' px text vertically.
                canvas.DrawText(_items(index).Text, textX, centerY + 5.0F * dpi, textPaint)
            End Using
        End Sub

        ''' <summary>
        ''' Tests against the bounds passed in, not the stored _boundsPx, so the whole popup surface
        ''' counts as a hit even between or below items.
        ''' </summary>
        Friend Function HitTestFloat(ctx As ThemeContext, boundsPx As SKRect, ptPx As SKPoint) As Boolean Implements IMASFloatRoutedInputContent.HitTestFloat
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return False
            Return boundsPx.Contains(ptPx.X, ptPx.Y)
        End Function

        Friend Sub PointerMoveFloat(ctx As ThemeContext, ptPx As SKPoint) Implements IMASFloatRoutedInputContent.PointerMoveFloat
            Dim newHover As Integer = HitItemIndex(ptPx)
            If _hoverIndex <> newHover Then
                _hoverIndex = newHover
                RequestInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Non-left buttons are reported as handled without changing state, so they do not pass
        ''' through the menu.
        ''' </summary>
        Friend Function PointerDownFloat(ctx As ThemeContext, ptPx As SKPoint, button As Windows.Forms.MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerDownFloat
            If button <> Windows.Forms.MouseButtons.Left Then Return True
            _pressedIndex = HitItemIndex(ptPx)
            RequestInvalidate()
            Return True
        End Function

        ''' <summary>
        ''' A mode is accepted only when the left button is released over the same item it was
        ''' pressed on; dragging off clears the press without accepting.
        ''' </summary>
        Friend Function PointerUpFloat(ctx As ThemeContext, ptPx As SKPoint, button As Windows.Forms.MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerUpFloat
            If button <> Windows.Forms.MouseButtons.Left Then Return True
            Dim index As Integer = HitItemIndex(ptPx)
            Dim pressed As Integer = _pressedIndex
            _pressedIndex = -1
            RequestInvalidate()
            If index >= 0 AndAlso index = pressed Then
                AcceptIndex(index)
            End If
            Return True
        End Function

        ''' <summary>
        ''' The wheel is consumed and ignored, since the menu does not scroll.
        ''' </summary>
        Friend Function PointerWheelFloat(ctx As ThemeContext, ptPx As SKPoint, delta As Integer) As Boolean Implements IMASFloatRoutedInputContent.PointerWheelFloat
            Return True
        End Function

        ''' <summary>
        ''' Up and Down only move the highlighted selection; Enter or Space accepts it. Any other
        ''' key returns False and stays unhandled.
        ''' </summary>
        Friend Function KeyDownFloat(ctx As ThemeContext, keyCode As Windows.Forms.Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyDownFloat
            Select Case keyCode
                Case Windows.Forms.Keys.Up
                    MoveSelection(-1)
                    Return True
                Case Windows.Forms.Keys.Down
                    MoveSelection(1)
                    Return True
                Case Windows.Forms.Keys.Enter, Windows.Forms.Keys.Space
                    AcceptIndex(_selectedIndex)
                    Return True
                Case Windows.Forms.Keys.Escape
                    If _session IsNot Nothing Then
                        _session.Close(DRAVOLIOFloatCloseReason.EscapeKey)
                    End If
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Friend Function KeyUpFloat(ctx As ThemeContext, keyCode As Windows.Forms.Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyUpFloat
            Return False
        End Function

        Friend Function TextInputFloat(ctx As ThemeContext, text As String) As Boolean Implements IMASFloatRoutedInputContent.TextInputFloat
            Return False
        End Function

        Friend Function Win32ImeMessageFloat(ctx As ThemeContext, hwnd As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean Implements IMASFloatRoutedInputContent.Win32ImeMessageFloat
            Return False
        End Function

        ''' <summary>
        ''' Out-of-range indices and a missing session are ignored before the selection changes, so
        ''' a detached menu keeps its previous selection.
        ''' </summary>
        Private Sub AcceptIndex(index As Integer)
            If index < 0 OrElse index >= _items.Length OrElse _session Is Nothing Then Return
            _selectedIndex = index
            _session.Accept(_items(index).Mode)
        End Sub

        ''' <summary>
        ''' Moving wraps: with four items, Up from 0 gives 3 and Down from 3 gives 0. An
        ''' out-of-range result snaps to the opposite end rather than wrapping by modulo.
        ''' </summary>
        Private Sub MoveSelection(delta As Integer)
            If _items Is Nothing OrElse _items.Length = 0 Then Return

            Dim index As Integer = _selectedIndex + delta
            If index < 0 Then
                index = _items.Length - 1
            ElseIf index >= _items.Length Then
                index = 0
            End If

            If _selectedIndex <> index Then
                _selectedIndex = index
                RequestInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Checks items in order against rectangles rebuilt from the stored bounds and DPI,
        ''' returning the first hit or -1 for padding and outside points.
        ''' </summary>
        Private Function HitItemIndex(ptPx As SKPoint) As Integer
            If _boundsPx.Width <= 1.0F OrElse _boundsPx.Height <= 1.0F Then Return -1

            Dim dpi As Single = _dpi
            Dim padding As Single = 6.0F * dpi
            For i As Integer = 0 To _items.Length - 1
                If GetItemRectPx(i, dpi, padding).Contains(ptPx.X, ptPx.Y) Then Return i
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Items are stacked 34 logical px tall inside a uniform padding. At DPI 1 with bounds top
        ''' 0 and padding 6, item 0 spans 6–40 and item 3 spans 108–142.
        ''' </summary>
        Private Function GetItemRectPx(index As Integer, dpi As Single, padding As Single) As SKRect
            dpi = SafeDpi(dpi)
            Dim itemHeight As Single = 34.0F * dpi
            Dim top As Single = _boundsPx.Top + padding + index * itemHeight
            Return New SKRect(_boundsPx.Left + padding, top, _boundsPx.Right - padding, top + itemHeight)
        End Function

        ''' <summary>
        ''' Replaces zero, negative, NaN or infinite DPI with 1 so layout sizes stay finite and
        ''' positive.
        ''' </summary>
        Private Shared Function SafeDpi(value As Single) As Single
            If value <= 0.0F OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 1.0F
            Return value
        End Function

        ''' <summary>
        ''' Exceptions from the repaint callback are passed to the silencer instead of escaping, so
        ''' an input handler still returns its result.
        ''' </summary>
        Private Sub RequestInvalidate()
            Try
                If _invalidate IsNot Nothing Then _invalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "RequestInvalidate")
            End Try
        End Sub

    End Class

End Namespace
