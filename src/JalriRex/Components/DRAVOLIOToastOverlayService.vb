' Shows toasts by lazily creating one toast content object, registering it with the overlay
' service as a passive overlay, and closing it when it empties, is cleared, or this service is
' disposed. ShowToast creates the content on first use, copies the current settings onto it and
' forwards the toast. UpdateViewport resends the bounds only when an edge moves by more than half
' a pixel. The bounds come from the viewport provider, scaled by the theme context's DPI. Action
' and close events from the content are raised again from this class, each followed by
' StateChanged.
Imports SkiaSharp
Imports JalriRex.Controls
Imports JalriRex.Overlay
Imports JalriRex.General
Imports JalriRex.Theming

Namespace JalriRex.Components
''' <summary>
''' Thin adapter that feeds the shared multi-toast overlay content through the overlay infrastructure.
''' </summary>
Public NotInheritable Class DRAVOLIOToastOverlayService : Implements IDisposable

    ''' <summary>
    ''' Every passive-overlay call here uses this one key, so showing, resizing and closing all
    ''' address the same overlay.
    ''' </summary>
    Private Const OverlayKey As String = "JalriRex.ToastOverlay"

    Private ReadOnly _overlay As OverlayService
    Private ReadOnly _contextProvider As Func(Of ThemeContext)
    Private ReadOnly _viewportProvider As Func(Of SKRect)

    Private _content As DRAVOLIOToastOverlayContent
    Private _disposed As Boolean
    ''' <summary>
    ''' Pixel bounds last sent to the overlay, which UpdateViewport compares against to skip resizes
    ''' that change nothing. It is set again whenever new content is shown.
    ''' </summary>
    Private _lastViewportPx As SKRect = SKRect.Empty

    Public Event ToastActionInvoked As EventHandler(Of DRAVOLIOToastEventArgs)
    Public Event ToastClosed As EventHandler(Of DRAVOLIOToastEventArgs)
    Public Event StateChanged As EventHandler

    Public Sub New(overlay As OverlayService,
                   contextProvider As Func(Of ThemeContext),
                   viewportProvider As Func(Of SKRect))
        If overlay Is Nothing Then Throw New ArgumentNullException(NameOf(overlay))
        If contextProvider Is Nothing Then Throw New ArgumentNullException(NameOf(contextProvider))
        If viewportProvider Is Nothing Then Throw New ArgumentNullException(NameOf(viewportProvider))
        _overlay = overlay
        _contextProvider = contextProvider
        _viewportProvider = viewportProvider
    End Sub

    ''' <summary>
    ''' These settings reach the content only through ApplySettings in EnsureContent, so changing
    ''' them takes effect on the next ShowToast rather than immediately.
    ''' </summary>
    Public Property Placement As DRAVOLIOToastPlacement = DRAVOLIOToastPlacement.BottomRight
    Public Property MaxVisible As Integer = 4
    Public Property MaxQueue As Integer = 16
    Public Property QueueWhenFull As Boolean = True

    Public ReadOnly Property HasAnyToast As Boolean
        Get
            Return _content IsNot Nothing AndAlso _content.HasAnyToast
        End Get
    End Property

    Public Function ShowToast(message As String,
                              Optional title As String = "",
                              Optional tone As ToastTone = ToastTone.Info,
                              Optional durationMs As Integer = 4200,
                              Optional dismissible As Boolean = True,
                              Optional actionText As String = "",
                              Optional actionCallback As Action = Nothing,
                              Optional showLifetimeBar As Boolean = True) As Integer
        ' Null strings become empty strings so the options never carry Nothing text. Numeric and
        ' flag values pass through unchanged.
        Dim options As New DRAVOLIOToastOptions() With {
            .Title = If(title, String.Empty),
            .Message = If(message, String.Empty),
            .Tone = tone,
            .DurationMs = durationMs,
            .Dismissible = dismissible,
            .ActionText = If(actionText, String.Empty),
            .ActionCallback = actionCallback,
            .ShowLifetimeBar = showLifetimeBar
        }
        Return ShowToast(options)
    End Function

    Public Function ShowToast(options As DRAVOLIOToastOptions) As Integer
        ThrowIfDisposed()
        If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))

        ' For existing content this only reapplies settings. Creating new content throws if the
        ' viewport is invalid.
        EnsureContent()
        Dim id = _content.ShowToast(options)
        ' Right after creation this usually returns early, because _lastViewportPx already
        ' matches. For existing content it picks up any resize since the last call.
        UpdateViewport()
        RaiseEvent StateChanged(Me, EventArgs.Empty)
        Return id
    End Function

    Public Sub Dismiss(toastId As Integer)
        ThrowIfDisposed()
        ' With no content this is a silent no-op and StateChanged is not raised.
        If _content Is Nothing Then Return
        _content.Dismiss(toastId)
        RaiseEvent StateChanged(Me, EventArgs.Empty)
    End Sub

    Public Sub ClearAll()
        ThrowIfDisposed()
        If _content Is Nothing Then Return
        _content.ClearAll()
        ' The content is closed at once rather than waiting for BecameEmpty. If that event already
        ' closed it, CloseContent returns because _content is Nothing.
        CloseContent()
        RaiseEvent StateChanged(Me, EventArgs.Empty)
    End Sub

    Public Sub UpdateViewport()
        ThrowIfDisposed()
        If _content Is Nothing Then Return

        Dim viewport = ResolveViewportPx()
        ' An invalid viewport leaves the overlay at its previous bounds. For example, a right edge
        ' moving from 800 to 800.4 is skipped, while one moving to 800.6 is sent.
        If Not IsValidRect(viewport) OrElse SameRect(_lastViewportPx, viewport) Then Return

        _lastViewportPx = viewport
        _overlay.SetPassiveOverlayBounds(OverlayKey, viewport)
        RaiseEvent StateChanged(Me, EventArgs.Empty)
    End Sub

    Private Shared Function SameRect(a As SKRect, b As SKRect) As Boolean
        ' Each edge is compared with a half-pixel tolerance, so subpixel jitter from DPI scaling
        ' does not cause resizes.
        Return Math.Abs(a.Left - b.Left) <= 0.5F AndAlso
               Math.Abs(a.Top - b.Top) <= 0.5F AndAlso
               Math.Abs(a.Right - b.Right) <= 0.5F AndAlso
               Math.Abs(a.Bottom - b.Bottom) <= 0.5F
    End Function

    Private Sub EnsureContent()
        If _content IsNot Nothing Then
            ApplySettings(_content)
            Return
        End If

        ' Only first creation demands a valid viewport. Once content exists, invalid viewports are
        ' simply ignored.
        Dim viewport = ResolveViewportPx()
        If Not IsValidRect(viewport) Then
            Throw New InvalidOperationException("Toast overlay viewport is empty or invalid.")
        End If

        _content = New DRAVOLIOToastOverlayContent()
        ApplySettings(_content)
        ' Handlers are attached once per content instance and removed in CloseContent before that
        ' instance is disposed.
        WireContent(_content)

        _lastViewportPx = viewport
        _overlay.ShowPassiveOverlay(OverlayKey, _content, viewport)
    End Sub

    Private Sub ApplySettings(content As DRAVOLIOToastOverlayContent)
        If content Is Nothing Then Return
        content.Placement = Placement
        content.MaxVisible = MaxVisible
        content.MaxQueue = MaxQueue
        content.QueueWhenFull = QueueWhenFull
    End Sub

    Private Function ResolveViewportPx() As SKRect
        Dim viewport = SKRect.Empty
        Try
            ' A throwing provider is treated like an empty viewport, so callers see it as invalid
            ' instead of an exception.
            viewport = _viewportProvider()
        Catch
            viewport = SKRect.Empty
        End Try

        If Not IsValidRect(viewport) Then Return SKRect.Empty

        Dim dpi As Single = 1.0F
        Try
            Dim ctx = _contextProvider()
            ' The provider gives unscaled coordinates. For example, 0,0,400,300 at DPI 1.5 becomes
            ' 0,0,600,450. A missing or throwing context leaves the scale at 1.
            If ctx IsNot Nothing Then dpi = PixelSnap.SafeDpi(ctx.Dpi)
        Catch
            dpi = 1.0F
        End Try

        Return New SKRect(
            viewport.Left * dpi,
            viewport.Top * dpi,
            viewport.Right * dpi,
            viewport.Bottom * dpi)
    End Function

    Private Sub WireContent(content As DRAVOLIOToastOverlayContent)
        If content Is Nothing Then Return
        AddHandler content.ToastActionInvoked, AddressOf OnToastActionInvoked
        AddHandler content.ToastClosed, AddressOf OnToastClosed
        AddHandler content.BecameEmpty, AddressOf OnContentBecameEmpty
    End Sub

    Private Sub UnwireContent(content As DRAVOLIOToastOverlayContent)
        If content Is Nothing Then Return

        ' Each removal sits in its own Try so that a failure in one does not skip the others.
        Try
            RemoveHandler content.ToastActionInvoked, AddressOf OnToastActionInvoked
        Catch ex As Exception
        End Try

        Try
            RemoveHandler content.ToastClosed, AddressOf OnToastClosed
        Catch ex As Exception
        End Try

        Try
            RemoveHandler content.BecameEmpty, AddressOf OnContentBecameEmpty
        Catch ex As Exception
        End Try
    End Sub

    Private Sub OnToastActionInvoked(sender As Object, e As DRAVOLIOToastEventArgs)
        ' Events arriving after Dispose are dropped, so subscribers hear nothing from a disposed
        ' service.
        If _disposed Then Return
        RaiseEvent ToastActionInvoked(Me, e)
        RaiseEvent StateChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub OnToastClosed(sender As Object, e As DRAVOLIOToastEventArgs)
        If _disposed Then Return
        RaiseEvent ToastClosed(Me, e)
        RaiseEvent StateChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub OnContentBecameEmpty(sender As Object, e As EventArgs)
        If _disposed Then Return
        ' The content emptied on its own, for example after its last toast closed, so the overlay
        ' is removed and the next ShowToast builds fresh content.
        CloseContent()
        RaiseEvent StateChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub CloseContent()
        If _content Is Nothing Then Return
        ' _content is cleared first, so any call made during the close steps sees no content and
        ' returns. Overlay close and content disposal each swallow failures, so one failing does
        ' not stop the other.
        Dim current = _content
        _content = Nothing
        UnwireContent(current)

        Try
            _overlay.ClosePassiveOverlay(OverlayKey)
        Catch ex As Exception
        End Try

        Try
            current.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Function IsValidRect(rect As SKRect) As Boolean
        ' Rejects empty rectangles, zero or negative width or height, and any NaN edge.
        Return Not rect.IsEmpty AndAlso rect.Width > 0 AndAlso rect.Height > 0 AndAlso
               Not Single.IsNaN(rect.Left) AndAlso
               Not Single.IsNaN(rect.Top) AndAlso
               Not Single.IsNaN(rect.Right) AndAlso
               Not Single.IsNaN(rect.Bottom)
    End Function

    Private Sub ThrowIfDisposed()
        If _disposed Then Throw New ObjectDisposedException("DRAVOLIOToastOverlayService")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A second Dispose does nothing. Afterwards, every public method except HasAnyToast throws
        ' ObjectDisposedException through ThrowIfDisposed.
        If _disposed Then Return
        _disposed = True
        CloseContent()
    End Sub

End Class
End Namespace
