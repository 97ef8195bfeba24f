' Presents message boxes as interactive overlays through an OverlayService and tracks whether one
' is open. Show turns a request into a MessageBoxOverlayContent, resolves the viewport, and hands
' the content to the overlay with a fade-scale transition. When the content reports a result
' through its completion callback, OnContentCompleted clears the open state, raises StateChanged
' and then Completed, and finally invokes the caller's onClosed action. The ShowInfo through
' ShowConfirmDelete helpers build requests with MessageBoxRequestFactory and funnel into Show.
' After Dispose, public calls other than IsOpen and Dispose throw ObjectDisposedException.
Imports JalriRex.Components
Imports JalriRex.Overlay
Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.Controls
    ''' <summary>
    ''' Message box service implementation backed by <see cref="OverlayService"/>.
    ''' </summary>
    Public NotInheritable Class MessageBoxOverlayService
        Implements IMessageBoxHost
        Implements IDisposable

        ''' <summary>
        ''' The overlay receives the content object; Show hands the context provider to each new
        ''' content rather than reading it here.
        ''' </summary>
        Private ReadOnly _overlay As OverlayService
        Private ReadOnly _contextProvider As Func(Of ThemeContext)
        ''' <summary>
        ''' Queried on every Show and UpdateViewport, so the bounds always reflect the current host
        ''' size.
        ''' </summary>
        Private ReadOnly _viewportProvider As Func(Of SKRect)

        ''' <summary>
        ''' Once set it is never cleared; it short-circuits IsOpen, OnContentCompleted and repeated
        ''' Dispose calls.
        ''' </summary>
        Private _disposed As Boolean
        ''' <summary>
        ''' Set only after the overlay accepts the content; cleared only by OnContentCompleted and
        ''' Dispose.
        ''' </summary>
        Private _isOpen As Boolean
        Private _currentContent As MessageBoxOverlayContent

        Public Event Completed As EventHandler(Of MessageBoxCompletedEventArgs)
        ''' <summary>
        ''' Raised when a box is shown, when Close runs while open, and when content completes.
        ''' </summary>
        Public Event StateChanged As EventHandler

        Public Sub New(
            overlay As OverlayService,
            contextProvider As Func(Of ThemeContext),
            viewportProvider As Func(Of SKRect))

            If overlay Is Nothing Then
                Throw New ArgumentNullException(NameOf(overlay))
            End If

            If contextProvider Is Nothing Then
                Throw New ArgumentNullException(NameOf(contextProvider))
            End If

            If viewportProvider Is Nothing Then
                Throw New ArgumentNullException(NameOf(viewportProvider))
            End If

            _overlay = overlay
            _contextProvider = contextProvider
            _viewportProvider = viewportProvider
        End Sub

        Public ReadOnly Property IsOpen As Boolean Implements IMessageBoxHost.IsOpen
            Get
                ' Reports False after disposal even if the flag was never cleared.
                Return Not _disposed AndAlso _isOpen
            End Get
        End Property

        Public Sub Show(
            request As MessageBoxRequest,
            Optional onClosed As Action(Of MessageBoxResult) = Nothing) Implements IMessageBoxHost.Show

            ThrowIfDisposed()

            ' A null request falls back to a default request instead of failing.
            Dim normalizedRequest As MessageBoxRequest =
                If(request, New MessageBoxRequest())

            ' Resolved before the content is built, so a failing or too-small viewport throws
            ' before the overlay is touched.
            Dim viewport As SKRect = ResolveViewportOrThrow()
            Dim content As New MessageBoxOverlayContent(
                normalizedRequest,
                _contextProvider,
                normalizedRequest.MetricsOverride,
                Sub(result)
                    ' Each Show captures its own onClosed, so a result reaches the caller that
                    ' opened that box.
                    OnContentCompleted(result, onClosed)
                End Sub)

            ' State and the event follow the overlay call, so if ShowInteractiveOverlay throws,
            ' IsOpen and listeners stay unchanged.
            _overlay.ShowInteractiveOverlay(content, viewport, OverlayTransitionOptions.FadeScale())
            _currentContent = content
            _isOpen = True
            RaiseEvent StateChanged(Me, EventArgs.Empty)
        End Sub

        Public Sub ShowAt(
            request As MessageBoxRequest,
            xLogical As Single,
            yLogical As Single,
            Optional onClosed As Action(Of MessageBoxResult) = Nothing) Implements IMessageBoxHost.ShowAt

            Show(request, onClosed)
        End Sub

        Public Sub Close(Optional result As MessageBoxResult = MessageBoxResult.None) Implements IMessageBoxHost.Close
            ThrowIfDisposed()

            ' Closing when nothing is open is a silent no-op rather than an error.
            If Not _isOpen Then
                Return
            End If

            ' Exceptions from the overlay are swallowed so StateChanged is still raised.
            Try
                _overlay.CloseInteractiveOverlay()
            Catch ex As Exception
                ' Keep close flow safe even if overlay close throws unexpectedly.
            End Try

            RaiseEvent StateChanged(Me, EventArgs.Empty)
        End Sub

        Public Sub CloseCurrent() Implements IMessageBoxHost.CloseCurrent
            ' Uses MessageBoxResult.Close as the result argument.
            Close(MessageBoxResult.Close)
        End Sub

        Public Sub UpdateViewport() Implements IMessageBoxHost.UpdateViewport
            ThrowIfDisposed()

            If Not _isOpen Then
                Return
            End If

            Dim viewport As SKRect
            ' Unlike Show, a provider failure here returns quietly and leaves the previous bounds
            ' in place.
            Try
                viewport = _viewportProvider()
            Catch
                Return
            End Try

            ' A viewport failing the size test, such as one 0.5 wide, is skipped instead of
            ' shrinking the open box.
            If IsValidViewport(viewport) Then
                Try
                    _overlay.SetInteractiveOverlayBounds(viewport)
                Catch ex As Exception
                    ' Ignore stale viewport updates.
                End Try
            End If
        End Sub

        Public Sub ShowInfo(
            message As String,
            Optional title As String = "Information",
            Optional detail As String = "",
            Optional onClosed As Action(Of MessageBoxResult) = Nothing) Implements IMessageBoxHost.ShowInfo

            Show(MessageBoxRequestFactory.Info(message, title, detail), onClosed)
        End Sub

        Public Sub ShowSuccess(
            message As String,
            Optional title As String = "Success",
            Optional detail As String = "",
            Optional onClosed As Action(Of MessageBoxResult) = Nothing) Implements IMessageBoxHost.ShowSuccess

            Show(MessageBoxRequestFactory.Success(message, title, detail), onClosed)
        End Sub

        Public Sub ShowWarning(
            message As String,
            Optional title As String = "Warning",
            Optional detail As String = "",
            Optional onClosed As Action(Of MessageBoxResult) = Nothing) Implements IMessageBoxHost.ShowWarning

            Show(MessageBoxRequestFactory.Warning(message, title, detail), onClosed)
        End Sub

        Public Sub ShowError(
            message As String,
            Optional title As String = "Error",
            Optional detail As String = "",
            Optional onClosed As Action(Of MessageBoxResult) = Nothing) Implements IMessageBoxHost.ShowError

            Show(MessageBoxRequestFactory.Error(message, title, detail), onClosed)
        End Sub

        Public Sub ShowQuestion(
            title As String,
            message As String,
            Optional detail As String = "",
            Optional onClosed As Action(Of MessageBoxResult) = Nothing) Implements IMessageBoxHost.ShowQuestion

            ' Title comes before message here, the reverse of ShowInfo and its siblings.
            Show(MessageBoxRequestFactory.Question(title, message, detail), onClosed)
        End Sub

        Public Sub ShowQuestionYesNoCancel(
            title As String,
            message As String,
            Optional detail As String = "",
            Optional onClosed As Action(Of MessageBoxResult) = Nothing) Implements IMessageBoxHost.ShowQuestionYesNoCancel

            Show(MessageBoxRequestFactory.QuestionYesNoCancel(title, message, detail), onClosed)
        End Sub

        Public Sub ShowConfirmDelete(
            itemName As String,
            Optional onClosed As Action(Of MessageBoxResult) = Nothing) Implements IMessageBoxHost.ShowConfirmDelete

            Show(MessageBoxRequestFactory.ConfirmDelete(itemName), onClosed)
        End Sub

        Private Sub OnContentCompleted(result As MessageBoxResult, onClosed As Action(Of MessageBoxResult))
            ' After Dispose a late completion raises no events and does not call onClosed.
            If _disposed Then
                Return
            End If

            ' State is cleared before the events, so handlers see IsOpen as False and may open
            ' another box from inside them.
            _isOpen = False
            _currentContent = Nothing

            RaiseEvent StateChanged(Me, EventArgs.Empty)
            ' Completed follows StateChanged, and the per-call onClosed runs last.
            RaiseEvent Completed(Me, New MessageBoxCompletedEventArgs(result))

            If onClosed IsNot Nothing Then
                Try
                    ' A throwing onClosed is swallowed so the host state already updated stays
                    ' consistent.
                    onClosed(result)
                Catch ex As Exception
                    ' Consumer callback errors must not break host state.
                End Try
            End If
        End Sub

        Private Function ResolveViewportOrThrow() As SKRect
            Dim viewport As SKRect
            Try
                viewport = _viewportProvider()
            Catch ex As Exception
                ' Wraps the provider's exception as the inner exception, so callers handle one
                ' exception type for both failure cases.
                Throw New InvalidOperationException("The MessageBox viewport provider failed.", ex)
            End Try

            If Not IsValidViewport(viewport) Then
                Throw New InvalidOperationException("MessageBox overlay viewport is invalid.")
            End If

            Return viewport
        End Function

        Private Shared Function IsValidViewport(bounds As SKRect) As Boolean
            ' Both sides must exceed one unit: a 800 by 600 rect passes, while a 1 by 600 rect
            ' fails because 1.0 is not greater than 1.0.
            Return Not bounds.IsEmpty AndAlso bounds.Width > 1.0F AndAlso bounds.Height > 1.0F
        End Function

        Private Sub ThrowIfDisposed()
            If _disposed Then
                Throw New ObjectDisposedException(NameOf(MessageBoxOverlayService))
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            ' Set before closing the overlay so that any completion callback raised during the
            ' close is ignored by OnContentCompleted.
            _disposed = True

            If _isOpen Then
                Try
                    ' Close errors are ignored so disposal always finishes and resets the state
                    ' below.
                    _overlay.CloseInteractiveOverlay()
                Catch ex As Exception
                    ' Ignore close errors while disposing.
                End Try
            End If

            _isOpen = False
            _currentContent = Nothing
        End Sub
    End Class
End Namespace
