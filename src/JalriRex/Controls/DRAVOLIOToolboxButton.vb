' A WinForms control that stands in on a form for a Skia-drawn button hosted in a
' DRAVOLIOSkiaRootHost. At run time it lazily creates an inner DRAVOLIOButton and adds it to the
' host's ControlsLayer. It copies its own bounds, enabled and visible state onto that button
' whenever they change, asks the host to redraw, and re-raises the inner button's clicks as its
' own Click. Property values are kept in fields until the inner button exists, and are then read
' from and written through to it. In designer-hosted mode the inner button is never created, and
' the control paints a placeholder itself.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports JalriRex.Components
Imports JalriRex.Host
Imports JalriRex.Theming

Namespace JalriRex.Controls
    <ToolboxItem(True)>
    <DesignerCategory("Code")>
    Public NotInheritable Class DRAVOLIOToolboxButton
        Inherits Control

        ''' <summary>
        ''' WndProc answers WM_NCHITTEST with HTTRANSPARENT at run time, so this native window does
        ''' not claim mouse input.
        ''' </summary>
        Private Const WM_NCHITTEST As Integer = &H84
        Private Const HTTRANSPARENT As Integer = -1

        ''' <summary>
        ''' Created only by EnsureInnerButton, stays Nothing while designer-hosted, and is disposed
        ''' and cleared in Dispose.
        ''' </summary>
        Private _button As DRAVOLIOButton
        Private _rootHost As DRAVOLIOSkiaRootHost
        ''' <summary>
        ''' True only while _button has been added to _rootHost.ControlsLayer; this prevents a
        ''' second Add and guards the Remove.
        ''' </summary>
        Private _attached As Boolean
        Private _disposed As Boolean

        ''' <summary>
        ''' These four fields hold values before the inner button exists; EnsureInnerButton copies
        ''' them into the new button, after which the getters read the inner button instead.
        ''' </summary>
        Private _intent As ButtonIntent = ButtonIntent.Default
        Private _personality As ButtonPersonality = ButtonPersonality.DRAVOLIO
        Private _isDefaultButton As Boolean = False
        Private _isSelected As Boolean = False

        ''' <summary>
        ''' Shadows Control.Click and is raised only by InnerButton_Click, so handlers hear the
        ''' inner button's clicks with this control as sender.
        ''' </summary>
        Public Shadows Event Click As EventHandler

        Public Sub New()
            ' SupportsTransparentBackColor must be on before the BackColor assignment below, since
            ' WinForms rejects Color.Transparent otherwise.
            SetStyle(ControlStyles.UserPaint, True)
            SetStyle(ControlStyles.AllPaintingInWmPaint, True)
            SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
            SetStyle(ControlStyles.ResizeRedraw, True)
            SetStyle(ControlStyles.SupportsTransparentBackColor, True)

            BackColor = Color.Transparent
            Size = New Size(120, 36)

            ' Keep WinForms Text at its canonical default value.
            ' The logical button text is synchronized below.
            MyBase.Text = "DRAVOLIO Button"
        End Sub

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public ReadOnly Property InnerButton As DRAVOLIOButton
            Get
                ' Returns Nothing while designer-hosted.
                Return EnsureInnerButton()
            End Get
        End Property

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property RootHost As DRAVOLIOSkiaRootHost
            Get
                Return _rootHost
            End Get
            Set(value As DRAVOLIOSkiaRootHost)
                ' Reassigning the same host does nothing; otherwise the button is removed from the
                ' old host before the field changes, so the Remove targets the old ControlsLayer.
                If ReferenceEquals(_rootHost, value) Then
                    Return
                End If

                DetachFromRootHost()
                _rootHost = value

                ' Never materialize the inner button in designer-hosted mode.
                ' The instantiated designer instance must remain code-state clean.
                If Not IsDesignerHosted() Then
                    EnsureInnerButton()
                    AttachToRootHost()
                    SyncToInnerButton()
                    RequestRootInvalidate()
                End If
            End Set
        End Property

        <Category("ZenleNor")>
        <Description("The button text.")>
        Public Overrides Property Text As String
            Get
                ' Once the inner button exists, its text is treated as authoritative.
                If _button IsNot Nothing Then
                    Return _button.Text
                End If

                Return MyBase.Text
            End Get
            Set(value As String)
                ' Nothing becomes an empty string; the setter stops only when both the base text
                ' and any inner button already match ordinally, so setting "OK" twice does nothing
                ' the second time.
                Dim normalizedText As String = If(value, String.Empty)

                If String.Equals(MyBase.Text, normalizedText, StringComparison.Ordinal) AndAlso
                   (_button Is Nothing OrElse String.Equals(_button.Text, normalizedText, StringComparison.Ordinal)) Then
                    Return
                End If

                ' Logical text is authoritative, but also keep the WinForms
                ' Text property synchronized for accessibility and compatibility.
                MyBase.Text = normalizedText

                If _button IsNot Nothing Then
                    _button.Text = normalizedText
                End If

                Invalidate()
                RequestRootInvalidate()
            End Set
        End Property

        <Category("ZenleNor")>
        <Description("The visual intent of the button.")>
        Public Property Intent As ButtonIntent
            Get
                If _button IsNot Nothing Then
                    Return _button.Intent
                End If

                Return _intent
            End Get
            Set(value As ButtonIntent)
                ' Like the other style setters, this returns early only when both the cached field
                ' and the inner button already hold the value; the field is updated either way, so
                ' it stays current.
                If _intent = value AndAlso
                   (_button Is Nothing OrElse _button.Intent = value) Then
                    Return
                End If

                _intent = value

                If _button IsNot Nothing Then
                    _button.Intent = value
                End If

                Invalidate()
                RequestRootInvalidate()
            End Set
        End Property

        <Category("ZenleNor")>
        <Description("The visual personality of the button.")>
        Public Property Personality As ButtonPersonality
            Get
                If _button IsNot Nothing Then
                    Return _button.Personality
                End If

                Return _personality
            End Get
            Set(value As ButtonPersonality)
                If _personality = value AndAlso
                   (_button Is Nothing OrElse _button.Personality = value) Then
                    Return
                End If

                _personality = value

                If _button IsNot Nothing Then
                    _button.Personality = value
                End If

                Invalidate()
                RequestRootInvalidate()
            End Set
        End Property

        <Category("ZenleNor")>
        <Description("Marks this button as the default action button.")>
        Public Property IsDefaultButton As Boolean
            Get
                If _button IsNot Nothing Then
                    Return _button.IsDefaultButton
                End If

                Return _isDefaultButton
            End Get
            Set(value As Boolean)
                ' IsDefaultButton follows the same cache-then-forward pattern as Intent.
                If _isDefaultButton = value AndAlso
                   (_button Is Nothing OrElse _button.IsDefaultButton = value) Then
                    Return
                End If

                _isDefaultButton = value

                If _button IsNot Nothing Then
                    _button.IsDefaultButton = value
                End If

                Invalidate()
                RequestRootInvalidate()
            End Set
        End Property

        <Category("ZenleNor")>
        <Description("Marks this button as selected.")>
        Public Property IsSelected As Boolean
            Get
                If _button IsNot Nothing Then
                    Return _button.IsSelected
                End If

                Return _isSelected
            End Get
            Set(value As Boolean)
                If _isSelected = value AndAlso
                   (_button Is Nothing OrElse _button.IsSelected = value) Then
                    Return
                End If

                _isSelected = value

                If _button IsNot Nothing Then
                    _button.IsSelected = value
                End If

                Invalidate()
                RequestRootInvalidate()
            End Set
        End Property

        Public Sub PerformClick()
            ' While designer-hosted this yields Nothing and the call does nothing; at run time it
            ' creates the inner button even without a host, and its click comes back through
            ' Click.
            Dim button = EnsureInnerButton()

            If button IsNot Nothing Then
                button.PerformClick()
            End If
        End Sub

        ''' <summary>
        ''' Only AsPrimary touches IsDefaultButton; the other helpers leave it alone, so
        ''' AsPrimary().AsDanger() is still the default button.
        ''' </summary>
        Public Function AsPrimary() As DRAVOLIOToolboxButton
            Intent = ButtonIntent.Primary
            IsDefaultButton = True
            Return Me
        End Function

        Public Function AsDefault() As DRAVOLIOToolboxButton
            Intent = ButtonIntent.Default
            Return Me
        End Function

        Public Function AsSubtle() As DRAVOLIOToolboxButton
            Intent = ButtonIntent.Subtle
            Return Me
        End Function

        Public Function AsDanger() As DRAVOLIOToolboxButton
            Intent = ButtonIntent.Danger
            Return Me
        End Function

        Private Function EnsureInnerButton() As DRAVOLIOButton
            If _button IsNot Nothing Then
                Return _button
            End If

            ' In designer mode, never create or reuse the inner button.
            ' This avoids leaking DRAVOLIOButton into the original design document.
            If IsDesignerHosted() Then
                Return Nothing
            End If

            ' This snapshots the cached fields plus the current Enabled and Visible; bounds are
            ' not set here but by SyncToInnerButton.
            _button = New DRAVOLIOButton() With {
                .Text = MyBase.Text,
                .Intent = _intent,
                .Personality = _personality,
                .IsDefaultButton = _isDefaultButton,
                .IsSelected = _isSelected,
                .Enabled = Enabled,
                .Visible = Visible
            }

            ' Dispose unhooks this handler before disposing the button.
            AddHandler _button.Click, AddressOf InnerButton_Click

            Return _button
        End Function

        Private Sub AttachToRootHost()
            ' This does nothing when already attached or when there is no host, and also while
            ' designer-hosted, because EnsureInnerButton then returns Nothing.
            If _attached OrElse _rootHost Is Nothing Then
                Return
            End If

            Dim button = EnsureInnerButton()

            If button Is Nothing Then
                Return
            End If

            _rootHost.ControlsLayer.Add(button)
            _attached = True
        End Sub

        Private Sub DetachFromRootHost()
            If Not _attached Then
                Return
            End If

            ' _attached is cleared even when the host or button is already gone, so a later attach
            ' can add again.
            If _rootHost IsNot Nothing AndAlso _button IsNot Nothing Then
                _rootHost.ControlsLayer.Remove(_button)
            End If

            _attached = False
        End Sub

        Protected Overrides Sub OnCreateControl()
            MyBase.OnCreateControl()

            ' This repeats the RootHost setter's sequence once the control is created; the
            ' _attached guard keeps the button from being added twice, and with no host it still
            ' creates and syncs the button.
            If Not IsDesignerHosted() Then
                EnsureInnerButton()
                AttachToRootHost()
                SyncToInnerButton()
                RequestRootInvalidate()
            End If
        End Sub

        Protected Overrides Sub OnParentChanged(e As EventArgs)
            MyBase.OnParentChanged(e)
            ' Parent, location and size changes all move the control's rectangle, so each one
            ' pushes new bounds and asks for a redraw.
            SyncToInnerButton()
            RequestRootInvalidate()
        End Sub

        Protected Overrides Sub OnLocationChanged(e As EventArgs)
            MyBase.OnLocationChanged(e)
            SyncToInnerButton()
            RequestRootInvalidate()
        End Sub

        Protected Overrides Sub OnSizeChanged(e As EventArgs)
            MyBase.OnSizeChanged(e)
            SyncToInnerButton()
            RequestRootInvalidate()
        End Sub

        Protected Overrides Sub OnEnabledChanged(e As EventArgs)
            MyBase.OnEnabledChanged(e)

            ' Only forwarded when the button already exists; a button created later copies Enabled
            ' in EnsureInnerButton.
            If _button IsNot Nothing Then
                _button.Enabled = Enabled
            End If

            RequestRootInvalidate()
        End Sub

        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            MyBase.OnVisibleChanged(e)

            If _button IsNot Nothing Then
                _button.Visible = Visible
            End If

            RequestRootInvalidate()
        End Sub

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)

            If _button IsNot Nothing Then
                _button.Text = MyBase.Text
            End If

            Invalidate()
            RequestRootInvalidate()
        End Sub

        Private Sub SyncToInnerButton()
            If IsDesignerHosted() Then
                Return
            End If

            If _button Is Nothing Then
                Return
            End If

            ' The bounds come from Left, Top, Right and Bottom, which are in the parent's client
            ' coordinates; for example, Location (10,20) with Size 120x36 gives the rect
            ' (10,20,130,56).
            _button.BoundsLogical =
                New SkiaSharp.SKRect(Left, Top, Right, Bottom)
            _button.Enabled = Enabled
            _button.Visible = Visible
        End Sub

        Private Sub RequestRootInvalidate()
            If _rootHost IsNot Nothing Then
                _rootHost.RequestInvalidate()
            End If
        End Sub

        Private Function IsDesignerHosted() As Boolean
            ' Design time is detected three ways: the LicenseManager usage mode, this control's
            ' DesignMode, and a walk up the parents for any site in design mode, which catches
            ' children whose own Site is Nothing.
            If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then
                Return True
            End If

            If DesignMode Then
                Return True
            End If

            Dim current As Control = Me

            While current IsNot Nothing
                If current.Site IsNot Nothing AndAlso
                   current.Site.DesignMode Then
                    Return True
                End If

                current = current.Parent
            End While

            Return False
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)

            ' At run time nothing is painted here; the host draws the inner button and this
            ' control's background is transparent.
            If Not IsDesignerHosted() Then
                Return
            End If

            ' Designer-only placeholder painting.
            Using b As New SolidBrush(Color.FromArgb(245, 248, 252))
                e.Graphics.FillRectangle(b, ClientRectangle)
            End Using

            Using p As New Pen(Color.FromArgb(120, 80, 120, 220))
                e.Graphics.DrawRectangle(
                p,
                0,
                0,
                Math.Max(0, Width - 1),
                Math.Max(0, Height - 1)
            )
            End Using

            TextRenderer.DrawText(
            e.Graphics,
            If(MyBase.Text, "DRAVOLIO Button"),
            Font,
            ClientRectangle,
            Color.FromArgb(190, 40, 40, 40),
            TextFormatFlags.HorizontalCenter Or
            TextFormatFlags.VerticalCenter Or
            TextFormatFlags.EndEllipsis
        )
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            ' Hit testing stays normal while designer-hosted, so the control can still be selected
            ' and dragged there.
            If Not IsDesignerHosted() AndAlso m.Msg = WM_NCHITTEST Then
                m.Result = New IntPtr(HTTRANSPARENT)
                Return
            End If

            MyBase.WndProc(m)
        End Sub

        Private Sub InnerButton_Click(sender As Object, e As EventArgs)
            RaiseEvent Click(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' A repeated Dispose only forwards to the base class.
            If _disposed Then
                MyBase.Dispose(disposing)
                Return
            End If

            _disposed = True

            If disposing Then
                ' The button is removed from the host's layer before it is disposed, so the layer
                ' no longer holds a disposed button.
                DetachFromRootHost()

                If _button IsNot Nothing Then
                    RemoveHandler _button.Click, AddressOf InnerButton_Click
                    _button.Dispose()
                    _button = Nothing
                End If
            End If

            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
