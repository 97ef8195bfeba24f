' Implements a radio button control whose checked state is kept mutually exclusive among instances
' that share a host and a trimmed group name. Each instance adds a weak reference to a shared
' registry when attached and removes it on detach or dispose. Checking a button snapshots that
' registry and unchecks each checked peer in the same group without starting another exclusion
' pass. Mouse and keyboard input update the hover, pressed and focus flags and can check the
' button. Render caches the last pixel bounds, and hit testing feeds them back into
' RadioButtonLayoutHelper, which computes the bullet, label and clickable rectangles used by both
' hit testing and painting.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports JalriRex.Architecture
Imports JalriRex.Controls
Imports JalriRex.Diagnostics
Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.Components
    Public NotInheritable Class DRAVOLIORadioButton
        Inherits ControlsBase

        ' === Architecture-approved component ===
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIORadioButton))

        ''' <summary>
        ''' Guards every read and write of _registry. The registry is shared by all instances, and
        ''' every access in this class happens inside a SyncLock on this object.
        ''' </summary>
        Private Shared ReadOnly _groupSync As New Object()
        ''' <summary>
        ''' Holds weak references, so a registered button that is never detached or disposed can
        ''' still be collected. Dead entries are pruned on every register, unregister and snapshot.
        ''' </summary>
        Private Shared ReadOnly _registry As New List(Of WeakReference(Of DRAVOLIORadioButton))()

        Private ReadOnly _painter As New RadioButtonPainter()

        Private _text As String = String.Empty
        Private _groupName As String = String.Empty

        Private _checked As Boolean
        Private _isHover As Boolean
        Private _isPressed As Boolean
        Private _hasFocus As Boolean
        ''' <summary>
        ''' Pixel bounds from the most recent Render. They stay empty until the first paint and are
        ''' reset on detach, so hit testing rejects every point until the control has been drawn.
        ''' </summary>
        Private _lastRenderBoundsPx As SKRect = SKRect.Empty

        Public Event CheckedChanged As EventHandler

        Public Sub New()
        End Sub

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                ' Nothing is stored as an empty string, so setting Nothing while the text is
                ' already empty raises no TextChanged and causes no repaint.
                Dim normalized As String = If(value, String.Empty)
                If _text = normalized Then Return
                _text = normalized
                RaiseTextChanged()
                InvalidateVisual()
            End Set
        End Property

        Public Property GroupName As String
            Get
                Return _groupName
            End Get
            Set(value As String)
                Dim normalized As String = If(value, String.Empty)
                ' This compares the raw value ordinally, so changing "A" to "A " gets past this
                ' check even though both names normalize to the same group in IsSameGroupAs.
                If String.Equals(_groupName, normalized, StringComparison.Ordinal) Then Return

                _groupName = normalized
                ' A checked button moved into another group takes that group over and unchecks
                ' whichever peer was checked there.
                If _checked Then
                    UncheckPeersInSameGroup()
                End If

                InvalidateVisual()
            End Set
        End Property

        Public Property [Checked] As Boolean
            Get
                Return _checked
            End Get
            Set(value As Boolean)
                If _checked = value Then Return

                _checked = value
                ' Only checking enforces exclusivity. Unchecking leaves the whole group with no
                ' selection rather than selecting another button.
                If _checked Then
                    UncheckPeersInSameGroup()
                End If

                ' Peers have already been unchecked, and have raised their own events, before this
                ' fires, so handlers see the group in its final state.
                RaiseEvent CheckedChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End Set
        End Property

        Public Sub SelectThis()
            ' Unlike the Checked setter, this refuses disabled buttons. It also does nothing for
            ' an already checked button, so no event is raised.
            If Not Enabled OrElse _checked Then Return
            [Checked] = True
        End Sub

        Public Shared Function Create() As DRAVOLIORadioButton
            Return New DRAVOLIORadioButton()
        End Function

        Public Shared Function [Default]() As DRAVOLIORadioButton
            Return DRAVOLIORadioButton.Create()
        End Function

        ''' <summary>
        ''' The fluent members return Me so calls chain, for example Create, then WithText, then
        ''' WithGroup, then CheckedState.
        ''' </summary>
        Public Function SetBounds(bounds As SKRect) As DRAVOLIORadioButton
            BoundsLogical = bounds
            Return Me
        End Function

        Public Function WithBounds(bounds As SKRect) As DRAVOLIORadioButton
            Return SetBounds(bounds)
        End Function

        ''' <summary>
        ''' Negative sizes are clamped to zero, so (10, 10, -5, 20) yields a rectangle from 10,10 to
        ''' 10,30 rather than an inverted one.
        ''' </summary>
        Public Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIORadioButton
            BoundsLogical = New SKRect(
                x,
                y,
                x + Math.Max(0.0F, width),
                y + Math.Max(0.0F, height))

            Return Me
        End Function

        Public Function WithText(text As String) As DRAVOLIORadioButton
            Me.Text = If(text, String.Empty)
            Return Me
        End Function

        Public Function WithGroup(name As String) As DRAVOLIORadioButton
            GroupName = If(name, String.Empty)
            Return Me
        End Function

        Public Function CheckedState(Optional value As Boolean = True) As DRAVOLIORadioButton
            [Checked] = value
            Return Me
        End Function

        Public Function Unchecked() As DRAVOLIORadioButton
            [Checked] = False
            Return Me
        End Function

        Public Function SelectRadio() As DRAVOLIORadioButton
            SelectThis()
            Return Me
        End Function

        Public Function OnCheckedChanged(handler As EventHandler) As DRAVOLIORadioButton
            If handler IsNot Nothing Then
                AddHandler CheckedChanged, handler
            End If
            Return Me
        End Function

        Public Function OnCheckedChanged(action As Action(Of DRAVOLIORadioButton, Boolean)) As DRAVOLIORadioButton
            If action IsNot Nothing Then
                ' The wrapper reads Checked when the event fires, so the action receives the new
                ' value. Because the lambda is not kept anywhere, RemoveHandler cannot detach it
                ' later.
                AddHandler CheckedChanged, Sub(sender, e) action(Me, [Checked])
            End If
            Return Me
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Enabled AndAlso Visible
        End Function

        Protected Overrides Function OnKeyDown(ctx As ThemeContext, keyCode As Keys) As Boolean
            Select Case keyCode
                ' Return and Space only ever check the button; they never toggle it off. On an
                ' already checked button they just repaint and still return True.
                Case Keys.Return, Keys.Space
                    If Not _checked Then
                        [Checked] = True
                    Else
                        InvalidateVisual()
                    End If
                    Return True
            End Select

            Return False
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As ThemeContext, pixelBounds As SKRect)
            ' Stored before painting so later mouse events can rebuild the layout from exactly
            ' this pixel rectangle.
            _lastRenderBoundsPx = pixelBounds
            _painter.Draw(
                canvas,
                ctx,
                pixelBounds,
                _text,
                If(ctx IsNot Nothing, ctx.Dpi, 1.0F),
                _isHover,
                _isPressed,
                _hasFocus,
                Enabled,
                _checked,
                _contract)
        End Sub

        Protected Overrides Function OnMouseDown(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Only the button code &H100000 is handled; any other button code returns False as
            ' unhandled.
            If button <> &H100000 Then Return False
            If Not PreciseHitTest(ctx, ptPx) Then Return False

            ' Pressing only arms the button. The check itself happens on release in OnMouseUp.
            _isPressed = True
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> &H100000 Then Return False

            Dim wasPressed As Boolean = _isPressed
            _isPressed = False

            Dim inside As Boolean = PreciseHitTest(ctx, ptPx)
            ' A click completes only when the press was armed and the release also lands on the
            ' interactive area.
            If wasPressed AndAlso inside Then
                If Not _checked Then
                    [Checked] = True
                Else
                    InvalidateVisual()
                End If

                Return True
            End If

            ' Pressed but released outside: the press is cancelled without checking. The event is
            ' still reported as handled, and the pressed look is repainted away.
            If wasPressed Then
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        Protected Overrides Sub OnMouseMove(ctx As ThemeContext, ptPx As SKPoint)
            Dim inside As Boolean = PreciseHitTest(ctx, ptPx)

            If _isHover = inside Then Return
            _isHover = inside
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseLeave(ctx As ThemeContext)
            ' Only repaints when a hover or pressed look was actually showing.
            Dim changed As Boolean = _isHover OrElse _isPressed
            _isHover = False
            _isPressed = False

            If changed Then
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Sub OnGotKeyboardFocus()
            If _hasFocus Then Return
            _hasFocus = True
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnLostKeyboardFocus()
            If Not _hasFocus Then Return
            _hasFocus = False
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnEnabledChanged()
            ' Disabling clears the transient hover and pressed flags, so re-enabling does not
            ' start from a stale pressed look. Focus and checked state are kept.
            If Not Enabled Then
                _isHover = False
                _isPressed = False
            End If

            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnAttached()
            ' Registers first, then resolves the group. A button checked before it was attached
            ' claims its group now and unchecks peers that are already registered.
            RegisterSelf()
            If _checked Then
                UncheckPeersInSameGroup()
            End If
        End Sub

        Protected Overrides Sub OnDetached()
            _isHover = False
            _isPressed = False
            _hasFocus = False
            ' Clearing the cached bounds makes hit tests fail until the control is rendered again
            ' after a re-attach.
            _lastRenderBoundsPx = SKRect.Empty
            UnregisterSelf()
            MyBase.OnDetached()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If Not disposing Then
                Return
            End If

            UnregisterSelf()
            _lastRenderBoundsPx = SKRect.Empty

            ' A failure while disposing the painter is swallowed so the rest of the control's
            ' disposal still completes.
            Try
                _painter.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub

        Private Function PreciseHitTest(ctx As ThemeContext, ptPx As SKPoint) As Boolean
            If Not Enabled OrElse Not Visible Then Return False

            ' Copied into a local so both size checks and the layout use one consistent value.
            Dim renderBounds As SKRect = _lastRenderBoundsPx
            If renderBounds.Width <= 0 OrElse renderBounds.Height <= 0 Then
                Return False
            End If

            ' The layout is rebuilt from the cached bounds and the current text, so a label change
            ' made since the last render already moves the hit area.
            Dim layout As RadioButtonLayoutHelper.LayoutInfo =
            RadioButtonLayoutHelper.BuildLayout(ctx, renderBounds, _text)

            If layout.InteractiveRect.Width <= 0 OrElse layout.InteractiveRect.Height <= 0 Then
                Return False
            End If

            ' Example at dpi 1, with bounds 0,0 to 200,24 and a label 50 px wide: if snapping
            ' keeps the bullet's right edge at 18, the interactive rect spans x 0 to 80, so a
            ' click at x 120 misses even though it lies inside the control.
            Return layout.InteractiveRect.Contains(ptPx)
        End Function

        Private Sub UncheckPeersInSameGroup()
            ' Works on a copy taken under the lock. Peer CheckedChanged handlers therefore run
            ' without _groupSync held and can register or unregister buttons without disturbing
            ' this loop.
            Dim peers As DRAVOLIORadioButton() = SnapshotPeers()
            For index = 0 To peers.Length - 1
                Dim peer As DRAVOLIORadioButton = peers(index)
                If peer Is Nothing Then Continue For
                If ReferenceEquals(peer, Me) Then Continue For
                If Not peer.IsSameGroupAs(Me) Then Continue For
                If Not peer._checked Then Continue For

                ' Goes through SetCheckedFromGroup rather than Checked, so the peer does not start
                ' its own exclusion pass.
                peer.SetCheckedFromGroup(False)
            Next
        End Sub

        Private Function IsSameGroupAs(other As DRAVOLIORadioButton) As Boolean
            If other Is Nothing Then Return False
            ' Buttons on different hosts never interact, even with equal group names. Two buttons
            ' on one host with no group name share the empty group and exclude each other.
            If Not ReferenceEquals(Me.Host, other.Host) Then Return False
            Return String.Equals(NormalizeGroupName(_groupName), NormalizeGroupName(other._groupName), StringComparison.Ordinal)
        End Function

        Private Sub SetCheckedFromGroup(value As Boolean)
            If _checked = value Then Return
            _checked = value
            RaiseEvent CheckedChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Sub

        Private Shared Function NormalizeGroupName(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        Private Shared Sub RegisterSelfInstance(rb As DRAVOLIORadioButton)
            If rb Is Nothing Then Return

            SyncLock _groupSync
                CleanupDeadEntries_NoLock()

                ' This duplicate check keeps repeated attach calls from adding the same button
                ' twice.
                For Each wr In _registry
                    If wr Is Nothing Then Continue For

                    Dim existing As DRAVOLIORadioButton = Nothing
                    If wr.TryGetTarget(existing) Then
                        If ReferenceEquals(existing, rb) Then
                            Return
                        End If
                    End If
                Next

                _registry.Add(New WeakReference(Of DRAVOLIORadioButton)(rb))
            End SyncLock
        End Sub

        Private Shared Sub UnregisterSelfInstance(rb As DRAVOLIORadioButton)
            If rb Is Nothing Then Return

            SyncLock _groupSync
                ' Walks backward so RemoveAt never shifts entries that have not been visited yet.
                ' Dead entries are pruned along the way.
                For index = _registry.Count - 1 To 0 Step -1
                    Dim wr As WeakReference(Of DRAVOLIORadioButton) = _registry(index)
                    If wr Is Nothing Then
                        _registry.RemoveAt(index)
                        Continue For
                    End If

                    Dim target As DRAVOLIORadioButton = Nothing
                    If Not wr.TryGetTarget(target) Then
                        _registry.RemoveAt(index)
                    ElseIf ReferenceEquals(target, rb) Then
                        _registry.RemoveAt(index)
                    End If
                Next
            End SyncLock
        End Sub

        Private Function SnapshotPeers() As DRAVOLIORadioButton()
            Dim peers As New List(Of DRAVOLIORadioButton)()

            SyncLock _groupSync
                CleanupDeadEntries_NoLock()

                For Each wr In _registry
                    If wr Is Nothing Then Continue For

                    Dim target As DRAVOLIORadioButton = Nothing
                    If wr.TryGetTarget(target) AndAlso target IsNot Nothing Then
                        peers.Add(target)
                    End If
                Next
            End SyncLock

            Return peers.ToArray()
        End Function

        ''' <summary>
        ''' The caller must already hold _groupSync, because this method takes no lock of its own.
        ''' It walks backward for the same RemoveAt reason as UnregisterSelfInstance.
        ''' </summary>
        Private Shared Sub CleanupDeadEntries_NoLock()
            For index = _registry.Count - 1 To 0 Step -1
                Dim wr As WeakReference(Of DRAVOLIORadioButton) = _registry(index)
                If wr Is Nothing Then
                    _registry.RemoveAt(index)
                    Continue For
                End If

                Dim target As DRAVOLIORadioButton = Nothing
                If Not wr.TryGetTarget(target) OrElse target Is Nothing Then
                    _registry.RemoveAt(index)
                End If
            Next
        End Sub

        Private Sub RegisterSelf()
            RegisterSelfInstance(Me)
        End Sub

        Private Sub UnregisterSelf()
            UnregisterSelfInstance(Me)
        End Sub
    End Class

    ''' <summary>
    ''' Computes the radio button's bullet, label and interactive rectangles in pixels, from fixed
    ''' logical sizes scaled by DPI.
    ''' </summary>
    Friend NotInheritable Class RadioButtonLayoutHelper
        Private Sub New()
        End Sub

        Friend Structure LayoutInfo
            Public Host As SKRect
            Public BulletRect As SKRect
            Public TextRect As SKRect
            Public InteractiveRect As SKRect
        End Structure

        ''' <summary>
        ''' Example at dpi 1, with bounds 0,0 to 200,24 and text 50 px wide: the 18 px bullet is
        ''' centered on MidY 12, giving 0,3 to 18,21 before snapping. If snapping keeps the right
        ''' edge at 18, the text starts at 26, and both the label rect and the interactive rect end
        ''' at 80. With empty text, the interactive rect stops at 18.
        ''' </summary>
        Friend Shared Function BuildLayout(ctx As ThemeContext, boundsPx As SKRect, text As String) As LayoutInfo
            Dim dpi As Single = 1.0F
            If ctx IsNot Nothing Then
                dpi = General.PixelSnap.SafeDpi(ctx.Dpi)
            End If

            Dim info As New LayoutInfo With {
            .Host = boundsPx,
            .BulletRect = SKRect.Empty,
            .TextRect = SKRect.Empty,
            .InteractiveRect = SKRect.Empty
        }

            ' Empty or inverted bounds return all-empty rectangles, which hit testing and the
            ' painter treat as nothing to hit or draw.
            If boundsPx.Width <= 0 OrElse boundsPx.Height <= 0 Then
                Return info
            End If

            Dim bulletSizePx As Single = 18.0F * dpi
            Dim gapPx As Single = 8.0F * dpi
            Dim outerPaddingPx As Single = 4.0F * dpi
            Dim textExtraGapPx As Single = Math.Max(4.0F * dpi, outerPaddingPx)

            Dim bulletTop As Single = boundsPx.MidY - (bulletSizePx * 0.5F)
            Dim bulletBounds As New SKRect(
            boundsPx.Left,
            bulletTop,
            boundsPx.Left + bulletSizePx,
            bulletTop + bulletSizePx)

            bulletBounds = General.PixelSnap.SnapRectHalf(bulletBounds)

            Dim textStartLeft As Single = bulletBounds.Right + gapPx
            Dim textWidthPx As Single = MeasureTextWidthPx(ctx, text, dpi)

            Dim textInteractiveRight As Single
            ' Whitespace-only text counts as no label for the hit area, even though
            ' MeasureTextWidthPx still measures it.
            If String.IsNullOrWhiteSpace(text) Then
                textInteractiveRight = textStartLeft
            Else
                textInteractiveRight = textStartLeft + textWidthPx
            End If

            ' The label rect extends past the text by outerPaddingPx but never past the control's
            ' right edge.
            textInteractiveRight = Math.Min(textInteractiveRight + outerPaddingPx, boundsPx.Right)

            Dim textBounds As New SKRect(
            textStartLeft,
            boundsPx.Top,
            Math.Max(textStartLeft, textInteractiveRight),
            boundsPx.Bottom)

            Dim interactiveRight As Single
            ' Without a label, only the bullet is clickable. With one, the area reaches past the
            ' text by textExtraGapPx, which currently equals outerPaddingPx because both are 4 px
            ' per dpi.
            If String.IsNullOrWhiteSpace(text) Then
                interactiveRight = bulletBounds.Right
            Else
                interactiveRight = textStartLeft + textWidthPx + textExtraGapPx
            End If

            interactiveRight = Math.Min(interactiveRight, boundsPx.Right)

            Dim interactiveRect As New SKRect(
            boundsPx.Left,
            boundsPx.Top,
            Math.Max(boundsPx.Left, interactiveRight),
            boundsPx.Bottom)

            info.BulletRect = bulletBounds
            info.TextRect = textBounds
            info.InteractiveRect = interactiveRect
            Return info
        End Function

        Private Shared Function MeasureTextWidthPx(ctx As ThemeContext, text As String, dpi As Single) As Single
            If String.IsNullOrEmpty(text) Then Return 0.0F

            Using paint As New SKPaint()
                paint.IsAntialias = True
                paint.IsDither = True
                paint.LcdRenderText = True
                paint.SubpixelText = True
                ' Measurement uses a fixed size of 13 px per dpi, independent of the theme's
                ' typography settings.
                paint.TextSize = ResolveBodyTextSizePx(dpi)
                Return paint.MeasureText(text)
            End Using
        End Function

        Private Shared Function ResolveBodyTextSizePx(dpi As Single) As Single
            Return 13.0F * dpi
        End Function
    End Class
End Namespace
