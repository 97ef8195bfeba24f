' Binds one top bar component at a time to the host form. Attach hands the bar the float runtime,
' a theme context provider and the window, subscribes to its invalidate requests and registers it
' with the root input coordinator. Detach undoes each of these steps and clears the fields.
' RenderAttachedTopBar maps the bar's logical rect to pixels and draws it, passing the seconds
' elapsed since attach. Once Dispose has run, Attach and rendering do nothing, and every host
' callback is wrapped so its exceptions stay inside this class.
Option Explicit On
Option Strict On
Option Infer Off

Imports System
Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Components
Imports ZenleNor.FloatRuntime
Imports ZenleNor.Theming
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Host
    Friend NotInheritable Class DRAVOLIOSkiaHostTopBarCoordinator
        Implements IDisposable

        Private ReadOnly _form As Form
        Private ReadOnly _input As DRAVOLIOSkiaRootInputCoordinator
        Private ReadOnly _getThemeContext As Func(Of JalriRexContext)
        Private ReadOnly _getFloatRuntime As Func(Of DRAVOLIOFloatRuntime)
        Private ReadOnly _invalidate As Action

        Private _attachedTopBar As DRAVOLIOTopBarComponent
        Private _getTopBarLogicalRect As Func(Of SKRect)
        ''' <summary>
        ''' Reset on every Attach; the time value passed to Render counts from here.
        ''' </summary>
        Private _attachedUtc As DateTime = DateTime.UtcNow
        Private _disposed As Boolean

        Friend Sub New(ByVal form As Form,
                       ByVal input As DRAVOLIOSkiaRootInputCoordinator,
                       ByVal getThemeContext As Func(Of JalriRexContext),
                       ByVal getFloatRuntime As Func(Of DRAVOLIOFloatRuntime),
                       ByVal invalidate As Action)
            If form Is Nothing Then Throw New ArgumentNullException(NameOf(form))
            If input Is Nothing Then Throw New ArgumentNullException(NameOf(input))

            _form = form
            _input = input
            ' Null callbacks become ones that return Nothing or do nothing, so later Invoke calls
            ' need no null checks.
            _getThemeContext = If(getThemeContext, Function() Nothing)
            _getFloatRuntime = If(getFloatRuntime, Function() Nothing)
            _invalidate = If(invalidate, Sub()
                                         End Sub)
        End Sub

        Friend ReadOnly Property Current As DRAVOLIOTopBarComponent
            Get
                Return _attachedTopBar
            End Get
        End Property

        Friend Sub Attach(ByVal topBar As DRAVOLIOTopBarComponent,
                          ByVal getTopBarLogicalRect As Func(Of SKRect),
                          Optional ByVal attachWindow As Boolean = True)
            If _disposed Then Exit Sub
            If topBar Is Nothing Then Throw New ArgumentNullException(NameOf(topBar))
            If getTopBarLogicalRect Is Nothing Then Throw New ArgumentNullException(NameOf(getTopBarLogicalRect))

            ' Attaching a different bar detaches the old one first. Re-attaching the same bar only
            ' removes its handler, so the AddHandler below does not subscribe it twice and raise
            ' two invalidates per request.
            If _attachedTopBar IsNot Nothing Then
                If Not ReferenceEquals(_attachedTopBar, topBar) Then
                    Detach()
                Else
                    Try
                        RemoveHandler _attachedTopBar.RequestInvalidate, AddressOf AttachedTopBar_RequestInvalidate
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing, "Attach")
                    End Try
                End If
            End If

            _attachedTopBar = topBar
            _getTopBarLogicalRect = getTopBarLogicalRect
            _attachedUtc = DateTime.UtcNow

            ' The float runtime is read once here; a later value from the getter reaches the bar
            ' only on the next Attach.
            _attachedTopBar.FloatRuntime = _getFloatRuntime.Invoke()
            ' The lambda calls _getThemeContext each time the bar asks, so it sees the current
            ' context without re-attaching.
            _attachedTopBar.SetThemeContextProvider(Function() _getThemeContext.Invoke())

            ' With attachWindow False the bar is not given the form, though Detach still calls
            ' DetachWindow on it.
            If attachWindow Then
                Try
                    _attachedTopBar.AttachWindow(_form)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing, "Attach")
                End Try
            End If

            Try
                AddHandler _attachedTopBar.RequestInvalidate, AddressOf AttachedTopBar_RequestInvalidate
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing, "Attach")
            End Try

            ' The input coordinator gets the same logical-rect getter, so input and rendering read
            ' one rect.
            _input.AttachTopBar(_attachedTopBar, getTopBarLogicalRect)
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Each step has its own Try so one failing step does not skip the later ones. It does not
        ''' check _disposed, which lets Dispose call it after setting the flag.
        ''' </summary>
        Friend Sub Detach()
            If _attachedTopBar Is Nothing Then Exit Sub

            ' Local copy so the cleanup works on the bar that was attached even though the field
            ' is cleared at the end.
            Dim topBar As DRAVOLIOTopBarComponent = _attachedTopBar

            Try
                RemoveHandler topBar.RequestInvalidate, AddressOf AttachedTopBar_RequestInvalidate
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing, "Detach")
            End Try

            Try
                _input.DetachTopBar(topBar)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing, "Detach")
            End Try

            Try
                topBar.SetThemeContextProvider(Nothing)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing, "Detach")
            End Try

            Try
                topBar.FloatRuntime = Nothing
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing, "Detach")
            End Try

            Try
                topBar.DetachWindow()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing, "Detach")
            End Try

            _attachedTopBar = Nothing
            _getTopBarLogicalRect = Nothing
            RequestInvalidate()
        End Sub

        Friend Sub RenderAttachedTopBar(ByVal canvas As SKCanvas,
                                        ByVal ctx As JalriRexContext,
                                        ByVal logicalToPx As Func(Of SKRect, SKRect))
            ' Any missing piece skips drawing for this frame without an error.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse
               _attachedTopBar Is Nothing OrElse _getTopBarLogicalRect Is Nothing OrElse logicalToPx Is Nothing Then
                Exit Sub
            End If

            Try
                Dim topBarLogical As SKRect = _getTopBarLogicalRect()
                ' An empty or zero-size rect, logical or after mapping, also skips drawing.
                If topBarLogical.IsEmpty OrElse topBarLogical.Width <= 0 OrElse topBarLogical.Height <= 0 Then Exit Sub

                Dim topBarRectPx As SKRect = logicalToPx(topBarLogical)
                If topBarRectPx.IsEmpty OrElse topBarRectPx.Width <= 0 OrElse topBarRectPx.Height <= 0 Then Exit Sub

                ' Example: attached 2.5 seconds ago gives 2.5F. A clock that moved backwards
                ' leaves 0, and anything past 86400 seconds stays at 86400.
                Dim positionToPrimeUtcSeconds As Single = 0.0F
                Dim elapsed As TimeSpan = DateTime.UtcNow.Subtract(_attachedUtc)
                If elapsed.TotalSeconds > 0 Then
                    positionToPrimeUtcSeconds = CSng(Math.Min(86400.0, elapsed.TotalSeconds))
                End If

                _attachedTopBar.Render(canvas, ctx, topBarRectPx, positionToPrimeUtcSeconds)
            Catch ex As Exception
                ' Render errors are contained here so they do not escape the host's drawing code.
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "RootHost.AttachedTopBar.Render", "RenderAttachedTopBar")
            End Try
        End Sub

        Private Sub AttachedTopBar_RequestInvalidate(ByVal sender As Object, ByVal e As EventArgs)
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Shared by the bar's event, Attach and Detach; exceptions from the host invalidate
        ''' callback are contained.
        ''' </summary>
        Private Sub RequestInvalidate()
            Try
                _invalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing, "RequestInvalidate")
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            ' The flag is set before Detach, so any Attach made during or after disposal exits at
            ' once.
            _disposed = True

            Try
                Detach()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing, "Dispose")
            End Try
        End Sub

    End Class
End Namespace
