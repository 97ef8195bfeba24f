' A fluent control that wraps a SelectorItem, which does the drawing, hit-testing and selection
' state. The wrapper passes bounds, title, items, padding and row-height settings to it, forwards
' mouse input, and repaints through InvalidateVisual when input is handled. It re-raises the inner
' SelectionChanged event with the control as sender. On first attachment of any instance, it
' registers the default SVG icon catalog once. Disposal unhooks the inner event before disposing
' the SelectorItem.
Imports JalriRex.Architecture
Imports JalriRex.Components
Imports JalriRex.Diagnostics
Imports JalriRex.Icons
Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.Controls
    Public NotInheritable Class SelectorItemControl
        Inherits ControlsBase

        ''' <summary>
        ''' Evaluated once during shared type initialization, so an exception here surfaces as a
        ''' TypeInitializationException on first use of the class.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(SelectorItemControl))
        Private ReadOnly _selectorItem As SelectorItem
        ''' <summary>
        ''' Shared across all instances, so the icon catalog is registered at most once per process
        ''' rather than once per control.
        ''' </summary>
        Private Shared _iconsRegistered As Boolean

        Public Event SelectionChanged As EventHandler

        Public Sub New()
            Name = "DRAVOLIOSelectorItem"

            ' The SelectorItem gets this control's InvalidateVisual as a callback, so it can
            ' request repaints on its own as well as through the wrapper methods.
            _selectorItem = New SelectorItem(AddressOf InvalidateVisual)

            ' Subscribed for the control's lifetime and removed again in Dispose.
            AddHandler _selectorItem.SelectionChanged, AddressOf SelectorItem_SelectionChanged
        End Sub

        Public Shared Function Create() As SelectorItemControl
            Return New SelectorItemControl()
        End Function

        Public Shared Function [Default]() As SelectorItemControl
            Return New SelectorItemControl()
        End Function

        Public ReadOnly Property SelectorItem As SelectorItem
            Get
                Return _selectorItem
            End Get
        End Property

        Public ReadOnly Property SelectedIndex As Integer
            Get
                Return _selectorItem.SelectedIndex
            End Get
        End Property

        Public ReadOnly Property SelectedId As String
            Get
                Dim index As Integer = _selectorItem.SelectedIndex
                ' Guards both ends of the range: with 3 items, an index of -1 or 3 yields an empty
                ' string instead of throwing.
                If index < 0 OrElse index >= _selectorItem.Items.Count Then Return String.Empty

                Dim item = _selectorItem.Items(index)
                If item Is Nothing Then Return String.Empty
                Return item.Id
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing both when nothing is selected and when the selected slot itself holds
        ''' Nothing.
        ''' </summary>
        Public ReadOnly Property SelectedItem As SelectorItem.NavItem
            Get
                Dim index As Integer = _selectorItem.SelectedIndex
                If index < 0 OrElse index >= _selectorItem.Items.Count Then Return Nothing
                Return _selectorItem.Items(index)
            End Get
        End Property

        Public Function SetBounds(bounds As SKRect) As SelectorItemControl
            BoundsLogical = bounds
            Return Me
        End Function

        ''' <summary>
        ''' Converts width and height to right and bottom edges: (10, 20, 100, 30) becomes
        ''' SKRect(10, 20, 110, 50).
        ''' </summary>
        Public Function SetBounds(x As Single, y As Single, width As Single, height As Single) As SelectorItemControl
            BoundsLogical = New SKRect(x, y, x + width, y + height)
            Return Me
        End Function

        Public Function WithBounds(bounds As SKRect) As SelectorItemControl
            Return SetBounds(bounds)
        End Function

        Public Function WithBounds(x As Single, y As Single, width As Single, height As Single) As SelectorItemControl
            Return SetBounds(x, y, width, height)
        End Function

        Public Function WithTitle(title As String) As SelectorItemControl
            ' A null title is stored as an empty string.
            _selectorItem.TitleText = If(title, String.Empty)
            InvalidateVisual()
            Return Me
        End Function

        Public Function WithItems(items As IEnumerable(Of SelectorItem.NavItem)) As SelectorItemControl
            _selectorItem.SetItems(items)
            InvalidateVisual()
            Return Me
        End Function

        Public Function AddItem(item As SelectorItem.NavItem) As SelectorItemControl
            If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
            ' Appends straight to the Items collection instead of going through SetItems, so the
            ' current SelectedIndex is left unchanged.
            _selectorItem.Items.Add(item)
            InvalidateVisual()
            Return Me
        End Function

        Public Function AddItem(id As String, label As String, count As Integer, glyph As SelectorItem.GlyphKind, accent As SKColor) As SelectorItemControl
            Return AddItem(New SelectorItem.NavItem(id, label, count, glyph, accent))
        End Function

        Public Function ClearItems() As SelectorItemControl
            _selectorItem.SetItems(Nothing)
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Does not call InvalidateVisual itself; the repaint comes through
        ''' SelectorItem_SelectionChanged when the SelectorItem raises its event.
        ''' </summary>
        Public Function WithSelectedIndex(index As Integer) As SelectorItemControl
            _selectorItem.SelectedIndex = index
            Return Me
        End Function

        Public Function WithSelectedId(id As String) As SelectorItemControl
            ' A null id is treated as empty, so it can match an item whose Id is empty.
            Dim wanted As String = If(id, String.Empty)
            For i As Integer = 0 To _selectorItem.Items.Count - 1
                Dim item = _selectorItem.Items(i)
                ' Ordinal, case-insensitive, and the first match wins: with ids "Inbox" and
                ' "inbox", a request for "INBOX" selects index 0.
                If item IsNot Nothing AndAlso String.Equals(item.Id, wanted, StringComparison.OrdinalIgnoreCase) Then
                    _selectorItem.SelectedIndex = i
                    Return Me
                End If
            Next

            ' No match clears the selection instead of keeping the previous one.
            _selectorItem.SelectedIndex = -1
            Return Me
        End Function

        Public Function ClearSelection() As SelectorItemControl
            _selectorItem.SelectedIndex = -1
            Return Me
        End Function

        Public Function WithOuterPadding(value As Single) As SelectorItemControl
            _selectorItem.OuterPadding = value
            InvalidateVisual()
            Return Me
        End Function

        Public Function WithContentPaddingX(value As Single) As SelectorItemControl
            _selectorItem.ContentPadX = value
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Only the preferred height is required; the minimum and maximum fall back to 36 and 50
        ''' dp.
        ''' </summary>
        Public Function WithRowHeight(preferredDp As Single, Optional minDp As Single = 36.0F, Optional maxDp As Single = 50.0F) As SelectorItemControl
            _selectorItem.ChipPreferredRowDp = preferredDp
            _selectorItem.ChipMinRowDp = minDp
            _selectorItem.ChipMaxRowDp = maxDp
            InvalidateVisual()
            Return Me
        End Function

        Public Function Show() As SelectorItemControl
            Visible = True
            Return Me
        End Function

        Public Function Hide() As SelectorItemControl
            Visible = False
            Return Me
        End Function

        Public Function Enable() As SelectorItemControl
            Enabled = True
            Return Me
        End Function

        Public Function Disable() As SelectorItemControl
            Enabled = False
            Return Me
        End Function

        Public Function WithVisible(value As Boolean) As SelectorItemControl
            Visible = value
            Return Me
        End Function

        Public Function WithEnabled(value As Boolean) As SelectorItemControl
            Enabled = value
            Return Me
        End Function

        Public Function OnSelectionChanged(handler As EventHandler) As SelectorItemControl
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler SelectionChanged, handler
            Return Me
        End Function

        Public Function OnSelectionChanged(handler As Action(Of SelectorItemControl)) As SelectorItemControl
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            ' The wrapping lambda is not returned, so a handler added this way cannot be removed
            ' later.
            AddHandler SelectionChanged, Sub(sender, e) handler(Me)
            Return Me
        End Function

        Public Function OnSelectedIdChanged(handler As Action(Of String)) As SelectorItemControl
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            ' SelectedId is read when the event fires, so the handler receives the id that is
            ' current after the change, or an empty string if nothing is selected.
            AddHandler SelectionChanged, Sub(sender, e) handler(SelectedId)
            Return Me
        End Function

        Protected Overrides Sub OnAttached()
            MyBase.OnAttached()

            If Not _iconsRegistered Then
                ' The flag is set before the registration call, so if registration fails, the
                ' error is swallowed and later attachments do not retry it.
                _iconsRegistered = True
                Try
                    DRAVOLIOSvgProjectIconProvider.RegisterDefaultCatalog()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(OnAttached),
                        "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Selectors\SelectorItem\SelectorItemControl.vb",
                        335)
                End Try
            End If
        End Sub

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As ThemeContext, pixelBounds As SKRect)
            _selectorItem.Render(canvas, ctx, pixelBounds)
        End Sub

        Protected Overrides Sub OnMouseMove(ctx As ThemeContext, ptPx As SKPoint)
            ' The inner item's Boolean result decides whether a repaint is needed, so plain hover
            ' movement with no visual change costs no redraw.
            If _selectorItem.OnMouseMove(ctx, ptPx) Then InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Only mouse-down passes a button, after NormalizeButton; mouse-up is forwarded
            ' without one.
            Dim handled As Boolean = _selectorItem.OnMouseDown(ctx, ptPx, NormalizeButton(button))
            If handled Then InvalidateVisual()
            Return handled
        End Function

        Protected Overrides Function OnMouseUp(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            Dim handled As Boolean = _selectorItem.OnMouseUp(ctx, ptPx)
            If handled Then InvalidateVisual()
            Return handled
        End Function

        Protected Overrides Sub OnMouseWheel(ctx As ThemeContext, delta As Integer, ptPx As SKPoint)
            If _selectorItem.OnMouseWheel(ctx, ptPx, delta) Then InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseLeave(ctx As ThemeContext)
            ' Always repaints on leave, because the hover state is cleared regardless of what the
            ' inner item reports.
            _selectorItem.OnMouseLeave()
            InvalidateVisual()
        End Sub

        Private Sub SelectorItem_SelectionChanged(sender As Object, e As EventArgs)
            ' Re-raised with Me as sender, so subscribers see this control rather than the inner
            ' SelectorItem.
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Bit &amp;H100000 maps to 0 and &amp;H200000 maps to 1, checked in that order, so
        ''' &amp;H300000 gives 0; any value without either bit, such as 2, passes through unchanged.
        ''' </summary>
        Private Shared Function NormalizeButton(button As Integer) As Integer
            If (button And &H100000) <> 0 Then
                Return 0
            ElseIf (button And &H200000) <> 0 Then
                Return 1
            Else
                Return button
            End If
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Each cleanup step has its own Try, so a failure while unhooking does not prevent
            ' disposing the SelectorItem, and neither failure prevents the base Dispose.
            If disposing Then
                Try
                    RemoveHandler _selectorItem.SelectionChanged, AddressOf SelectorItem_SelectionChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose),
                        "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Selectors\SelectorItem\SelectorItemControl.vb",
                        438)
                End Try

                Try
                    _selectorItem.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose),
                        "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Selectors\SelectorItem\SelectorItemControl.vb",
                        444)
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
